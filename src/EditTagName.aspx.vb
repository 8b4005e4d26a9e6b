' Lets a user create a contact group, or edit an existing one's display order and, in admin mode
' (query value Admin=1), also its role name, depth, role bit mask, permission targets, linked
' field names and security-mod groups. On first load Page_Load copies the TN query value into
' ViewState, checks permissions, and fills the controls. btnSave_Click repeats the permission
' check through HasSavePermission, adds or updates the tag, and in admin mode runs
' ProcessTagSecurity, ProcessTagFieldNames and ProcessSecurityMod in that order, each only if the
' steps before it succeeded. The field grid and the security-group list record their state at load
' time (hPrevCheckStatus), so saving only adds or deletes the rows whose state changed.
' getMaskTagName and getUnMaskTagName translate between a tag name and its masked role name
' through vwCtcMaskRoleTagName.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports IGWebAppSecure

Public Class EditTagName
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'NOTE: The following procedure is required by the Web Form Designer
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' ViewState keeps TN for btnSave_Click on postback; a missing or empty TN selects
            ' create mode below.
            Me.ViewState("TN") = Request.QueryString("TN")
            Me.ViewState("DO") = modData.NZInt(Request.QueryString("DO"), 0)

            ' Len of Nothing is 0, so a missing TN query value also leads to the create branch.
            If Len(Me.ViewState("TN")) > 0 Then
                'Check viewing permission for this tagname
                If modData.NZInt(Request.QueryString("Admin"), 0) = 1 Then
                    'Admin mode
                    If Not draraVel.HaveTagPermission(getUnMaskTagName(Me.ViewState("TN")), draraVel.Permission.Security) Then
                        RegisterClientScriptBlock("nopermission", "<script>alert('You do not have sufficient permission to edit this contact group.');self.close();</script>")
                        Exit Sub
                    End If
                Else
                    'Normal mode
                    If draraVel.HaveTagPermission(getUnMaskTagName(Me.ViewState("TN")), draraVel.Permission.Security) Then
                        ' A normal-mode user who holds Security permission is sent to the details
                        ' page in admin mode. The redirect ends the response, so nothing below
                        ' runs.
                        MakeWindowLarger()
                        Exit Sub
                    ElseIf Not draraVel.HaveTagPermission(getUnMaskTagName(Me.ViewState("TN")), draraVel.Permission.Edit) Then
                        'No permission
                        RegisterClientScriptBlock("nopermission", "<script>alert('You do not have sufficient permission to edit this contact group.');self.close();</script>")
                        Exit Sub
                    End If
                End If


                ' ''prepare tagname
                lblLabel.Text = getMaskTagName(Me.ViewState("TN"))
                ' lblTagName must be set before LoadPermission and LoadFields run below, because
                ' both unmask its text to find the tag.
                lblTagName.Text = getMaskTagName(Me.ViewState("TN"))
                txtDispOrder.Text = getDispOrder(Me.ViewState("TN"))
                ' An existing group cannot be renamed: the name box and its required validator are
                ' hidden, so saving does not ask for a name.
                txtTagName.Visible = False
                rfvTagName.Visible = False

                If modData.NZInt(Request.QueryString("Admin"), 0) = 1 Then
                    txtDepth.Text = getGroupDepthAccess(Me.ViewState("TN"))

                    ' The role and bit-mask cells are hidden when the tag has no role name in
                    ' tblCtcGroupRoles.
                    If Len(getRoleName(Me.ViewState("TN"))) > 0 Then
                        txtRoles.Text = getRoleName(Me.ViewState("TN"))
                    Else
                        tdRoleLabel.Attributes("style") = "display:none;"
                        tdRoleField.Attributes("style") = "display:none;"
                        tdRoleExtra.Attributes("style") = "display:none;"
                        tdBitMaskLabel.Attributes("style") = "display:none;"
                        tdBitMaskField.Attributes("style") = "display:none;"
                        tdBitMaskExtra.Attributes("style") = "display:none;"
                    End If

                    ' ''prepare permission
                    LoadPermission()

                    ' ''prepare field names
                    LoadFields()
                    LoadTargetModSecGroup()
                    LoadSecurityModSecGroup()

                    ' The checkbox list must be filled before AssignBitMask, which walks its
                    ' items.
                    modData.PG_TryPopulateList(chkbitmask)
                    AssignBitMask()
                End If

            Else

                ' ''creating new contact group
                'Check insert permission
                If Not draraVel.HaveTemplatePermission("Default", draraVel.Permission.Edit, draraVel.PermissionType.TagName) Then
                    ' Creating a group requires Edit permission on the "Default" template for tag
                    ' names.
                    RegisterClientScriptBlock("nopermission", "<script>alert('You do not have sufficient permission to create a new field.');self.close();</script>")
                    Exit Sub
                End If

                ' ''prepare tagname
                lblTagName.Visible = False

            End If

        End If

    End Sub

    ''' <summary>
    ''' Repeats the load-time rules at save time. In create mode it checks template Edit permission.
    ''' Security permission on the tag always allows the save. Admin mode without Security refuses
    ''' it. Otherwise Edit permission decides.
    ''' </summary>
    Private Function HasSavePermission() As Boolean
        If Len(Me.ViewState("TN")) = 0 Then
            Return draraVel.HaveTemplatePermission("Default", draraVel.Permission.Edit, draraVel.PermissionType.TagName)
        End If
        Dim sTagName As String = getUnMaskTagName(Me.ViewState("TN"))
        If draraVel.HaveTagPermission(sTagName, draraVel.Permission.Security) Then Return True
        If modData.NZInt(Request.QueryString("Admin"), 0) = 1 Then Return False
        Return draraVel.HaveTagPermission(sTagName, draraVel.Permission.Edit)
    End Function

    ''' <summary>
    ''' Adds the values of the checked items, so the sum equals a bitwise OR only while each item's
    ''' value is a distinct bit. For example, items 1, 2 and 4 with 1 and 4 checked give 5.
    ''' </summary>
    Private Function GetBitMask() As Integer
        Dim li As ListItem
        Dim iBitMask As Integer = 0
        For Each li In chkbitmask.Items
            If li.Selected Then
                iBitMask += modData.NZInt(li.Value, 0)
            End If
        Next
        Return iBitMask
    End Function
    Private Sub AssignBitMask()
        ' ''reversal exercise of Get BitMask
        Dim li As ListItem
        ' An empty stored mask falls back to 0, which clears every item.
        Dim iBitMask As Integer = modData.NZInt(getGroupRoleBitMask(Me.ViewState("TN")), 0)
        For Each li In chkbitmask.Items
            ' An item is selected when all of its bits are set in the stored mask. With a mask of
            ' 5, item 4 gives 5 And 4 = 4 and is selected, while item 2 gives 0 and is not.
            li.Selected = (iBitMask And CLng(li.Value)) = CDbl(li.Value)
        Next
    End Sub

    ''' <summary>
    ''' Builds the details-page URL by swapping the page name inside the raw URL, then adds Admin=1
    ''' and a 17-digit timestamp so that each URL differs.
    ''' </summary>
    Private Function MakeWindowLarger() As String
        Dim sTimeStamp As String = Format(Now(), "yyyyMMddHHmmssfff")
        Dim thisPath As String = Replace(BizCubeMain.modPageHelper.EncodeJsStringNoOuterQuote(Request.RawUrl), "/EditTagName.aspx", "/EditTagNameDetails.aspx")
        ' In create mode the raw URL carries no TN, so the typed name and order start a new query
        ' string.
        If Len(Me.ViewState("TN")) = 0 Then
            thisPath = thisPath & "?TN=" & System.Web.HttpUtility.UrlEncode(txtTagName.Text) & "&DO=" & modData.NZInt(txtDispOrder.Text, 0)
        End If
        Response.Redirect(thisPath & "&Admin=1&" & sTimeStamp, True)

        Return False
    End Function

    ''' <summary>
    ''' Builds the same URL as MakeWindowLarger, but returns it as a script that navigates the
    ''' browser rather than redirecting. btnSave_Click uses it after creating a group.
    ''' </summary>
    Private Function GetLargerWindowScript() As String
        Dim sTimeStamp As String = Format(Now(), "yyyyMMddHHmmssfff")
        Dim thisPath As String = Replace(BizCubeMain.modPageHelper.EncodeJsStringNoOuterQuote(Request.RawUrl), "/EditTagName.aspx", "/EditTagNameDetails.aspx")
        If Len(Me.ViewState("TN")) = 0 Then
            ' The URL-encoded name is also escaped for the single-quoted JavaScript string built
            ' below.
            thisPath = thisPath & "?TN=" & BizCubeMain.modPageHelper.EncodeJsStringNoOuterQuote(System.Web.HttpUtility.UrlEncode(txtTagName.Text)) & "&DO=" & modData.NZInt(txtDispOrder.Text, 0)
        End If
        Return "window.location.href='" & thisPath & "&Admin=1&" & sTimeStamp & "';"
    End Function

    Private Sub LoadPermission()
        Dim tblPermission As New DataTable
        ' Unmasks the label text to get the stored tag name whose permission rows are read.
        draraVel.GetTagPermissions(getUnMaskTagName(lblTagName.Text), tblPermission, lblError.Text)
        If tblPermission.Rows.Count > 0 Then
            Dim foundPermission() As DataRow

            ' Only the first row with each permission code is used. Codes 1, 2 and 4 fill the
            ' security, edit and view target boxes, in that order.
            foundPermission = tblPermission.Select("Permission = " & 1)
            If foundPermission.Length > 0 Then
                txtSecurityTarget.Text = foundPermission(0)("Target")
            End If

            foundPermission = tblPermission.Select("Permission = " & 2)
            If foundPermission.Length > 0 Then
                txtEditTarget.Text = foundPermission(0)("Target")
            End If

            foundPermission = tblPermission.Select("Permission = " & 4)
            If foundPermission.Length > 0 Then
                txtViewTarget.Text = foundPermission(0)("Target")
            End If

        End If
        tblPermission = Nothing
    End Sub

    Private Sub LoadFields()
        ' Lists the fields the user may edit, limited by the session's recipient filter, and flags
        ' with Selected = 1 those already linked to this tag. Sorting by slash position descending
        ' keeps fields with the same prefix together and puts fields without a backslash (position
        ' 0) last. FullFieldName keeps the unshortened name, because FieldName is cut down below.
        Dim sqlFields As String = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName, CASE WHEN LEN(ISNULL(TFN.TagName,'')) > 0 THEN 1 ELSE 0 END AS Selected FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & draraVel.Permission.Edit & " AND " & Session("recipientstring") & " LEFT OUTER JOIN tblCtcTagFieldNames TFN ON TFN.FieldName = FN.FieldName AND TFN.TagName = " & modData.SQLQuotes(getUnMaskTagName(lblTagName.Text), modData.DBType.DBStringN) & " ORDER BY CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"
        Dim tblFields As New DataTable
        If modData.ExecSQLDR(sqlFields, tblFields, 240, False, "") > 0 Then

            Dim CurrentFieldNamePrefix As String = ""
            Dim nSlashPos As Integer
            Dim rowFields As DataRow

            Dim loopedIndex As Integer = 0
            ' Do...Loop While runs the body at least once, which is why it sits inside the
            ' row-count check.
            Do
                ' The With target is fixed when the block starts, so after a header is inserted at
                ' this index, the edits below still apply to the original row.
                With tblFields.Rows(loopedIndex)
                    nSlashPos = modData.NZInt(.Item("SlashPos"), 0)

                    ' A backslash at position 1 leaves no prefix, so such a field is treated as
                    ' uncategorised.
                    If nSlashPos > 1 Then
                        If CurrentFieldNamePrefix <> Left(modData.NZStr(.Item("FieldName"), ""), nSlashPos - 1) Then
                            CurrentFieldNamePrefix = Left(modData.NZStr(.Item("FieldName"), ""), nSlashPos - 1)

                            ' Inserts a header row before the first field of each new prefix.
                            ' SlashPos -1 marks it as a header. The index is then advanced past
                            ' the header to stay on the current field.
                            rowFields = tblFields.NewRow
                            rowFields("FieldName") = CurrentFieldNamePrefix
                            rowFields("FieldType") = 0
                            rowFields("SlashPos") = -1
                            rowFields("Selected") = 0
                            tblFields.Rows.InsertAt(rowFields, loopedIndex)
                            rowFields = Nothing
                            loopedIndex += 1
                        End If

                        .BeginEdit()
                        ' Keeps only the text after the backslash. For example, "Home\Phone" has
                        ' its slash at position 5 and becomes "Phone" under a "Home" header.
                        .Item("FieldName") = Mid(modData.NZStr(.Item("FieldName"), ""), nSlashPos + 1)
                        .EndEdit()
                        ' AcceptChanges leaves the renamed row in an unchanged state.
                        .AcceptChanges()
                    Else
                        ' A non-empty prefix here means the first unprefixed field has been
                        ' reached after prefixed ones, so an "Uncategorised" header is inserted
                        ' once.
                        If CurrentFieldNamePrefix <> "" Then
                            CurrentFieldNamePrefix = ""

                            rowFields = tblFields.NewRow
                            rowFields("FieldName") = "Uncategorised"
                            rowFields("FieldType") = 0
                            rowFields("SlashPos") = -1
                            rowFields("Selected") = 0
                            tblFields.Rows.InsertAt(rowFields, loopedIndex)
                            rowFields = Nothing
                            loopedIndex += 1
                        End If
                    End If
                End With

                loopedIndex += 1
            Loop While loopedIndex < tblFields.Rows.Count

        End If
        ' The grid is bound even when the query returned no rows.
        dgFieldNames.DataSource = tblFields
        dgFieldNames.DataBind()
        tblFields = Nothing
    End Sub

    Private Sub LoadTargetModSecGroup()
        ' Reads the Default template's permissions for type Person, with each permission's
        ' description taken from the lookup table. The same table feeds both the dropdown and the
        ' repeater.
        Dim sqlPermission As String = "SELECT Description, Permission FROM tblCtcTemplateSecurity TS INNER JOIN tblCtcLookup L ON TS.Permission = L.LookupKey AND L.LookupCat = 'Permission' WHERE TemplateID = 'Default' AND Type = 'Person' ORDER BY Permission"
        Dim tblPermission As New DataTable
        modData.ExecSQLDR(sqlPermission, tblPermission, 240, False, "")

        ddlTargetMod.DataSource = tblPermission
        ddlTargetMod.DataBind()
        ddlTargetMod.Attributes.Add("onchange", "ResetTM(this);")
        ' hTM keeps the dropdown's initial selection, and changing the dropdown calls the
        ' client-side ResetTM function.
        hTM.Value = ddlTargetMod.SelectedValue

        rptTargetMod.DataSource = tblPermission
        rptTargetMod.DataBind()
    End Sub
    Private Sub LoadSecurityModSecGroup()
        cblSecGroups.ConnectionString = modData.ConnStr
        ' Selected is 1 for each security group that already has a security-mod row for this tag.
        cblSecGroups.SQLString = "SELECT SG.SecGroupID, SG.SecGroupName, CASE WHEN TNSM.TagName IS NULL THEN 0 ELSE 1 END AS Selected FROM vwCtcSecGroups SG LEFT OUTER JOIN tblCtcTagNamesSecurityMod TNSM ON SG.SecGroupID = TNSM.SecGroupID AND TNSM.TagName = " & modData.SQLQuotes(Me.ViewState("TN"), modData.DBType.DBStringN) & " ORDER BY SecGroupName"
        cblSecGroups.Populate(False, "", "")
        ' Saves the selected item indexes, joined with "|", so ProcessSecurityMod can compare them
        ' with the indexes selected at save time.
        hPrevCheckStatus.Value = cblSecGroups.SelectedIndexes("|")

    End Sub

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Any runtime error jumps to the log call, and then no result script is registered.
        On Error GoTo ErrHandler
        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        If Not HasSavePermission() Then
            RegisterClientScriptBlock("nopermission", "<script>alert('You do not have sufficient permission to edit this contact group.');self.close();</script>")
            Exit Sub
        End If

        Dim bOK As Boolean
        Dim pbJS As String
        ' VB treats Nothing as equal to an empty string, so a missing TN also counts as create
        ' mode.
        If Me.ViewState("TN") = "" Then
            'New Mode
            pbJS = "alert('Contact Group Added Successfully');if (window.opener != null) {window.opener.__doPostBack('','RELOADDG');}self.close();"
            bOK = (draraVel.AddNewTags2(txtTagName.Text, modData.NZInt(txtDispOrder.Text, 0), "Default", lblError.Text) > 0)
            ' If the creator holds Security permission on the new group, a confirm box offers to
            ' go on to the details page.
            If draraVel.HaveTagPermission(txtTagName.Text, draraVel.Permission.Security) Then
                pbJS = "if (window.opener != null) {window.opener.__doPostBack('','RELOADDG');}if (confirm('Contact Group Added Successfully\nDo you wish to continue to edit this contact group?')) {" & GetLargerWindowScript() & "} else {self.close();}"
            End If
        Else
            'Edit Mode
            pbJS = "alert('Contact Group Updated Successfully');if (window.opener != null) {window.opener.__doPostBack('','RELOADDG');}self.close();"

            bOK = (draraVel.UpdateTags(Me.ViewState("TN"), modData.NZInt(txtDispOrder.Text, 0), Nothing, lblError.Text) > 0)

            If modData.NZInt(Request.QueryString("Admin"), 0) = 1 Then
                ' Role name, depth and bit mask are written here, and their result does not change
                ' bOK.
                setRolesBitMask(Me.ViewState("TN"), txtRoles.Text, txtDepth.Text, GetBitMask())
            End If

            ' Each later step runs only if all earlier steps succeeded.
            If modData.NZInt(Request.QueryString("Admin"), 0) = 1 And bOK Then
                bOK = ProcessTagSecurity()
                If bOK Then
                    bOK = bOK And ProcessTagFieldNames()
                End If

                If bOK Then
                    bOK = bOK And ProcessSecurityMod()
                End If
            End If
        End If

        If bOK Then
            ' After a successful save, a group-role row for this tag triggers a refresh. If that
            ' refresh returns error text, an alert replaces the success script and the window
            ' stays open.
            Dim intGroupID As Integer = modData.NZInt(modData.ExecSQLScalar("SELECT GroupID FROM tblCtcGroupRoles WHERE TagName=" & modData.SQLQuotes(Me.ViewState("TN"), modData.DBType.DBStringN), 240, False, ""), 0)

            If intGroupID > 0 Then
                'Call script/core module to update RGDA for each role (each family of dgc and each role of the particular group)
                Dim GroupRoleStr2 As String = ""

                iCtcGroups.RefreshGroupRoleGDA(intGroupID, GroupRoleStr2)

                If Len(GroupRoleStr2) > 0 Then
                    pbJS = "alert('Configuration saved but there was an error refreshing RGDA: " & System.Web.HttpUtility.HtmlEncode(GroupRoleStr2) & "');"
                End If
            End If

            ' A result script is registered only when every step succeeded.
            RegisterClientScriptBlock("pb", "<script>" & pbJS & "</script>")
        End If

        Exit Sub
ErrHandler:
        draraVel.ModuleLog("EditTagName.aspx.vb btnSave_Click Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
    End Sub


#Region "IG2 User Customize (for Office Mode)"
    ''' <summary>
    ''' For each grid row, compares the checked state recorded at load (0 or 1) with the current
    ''' checkbox. Going from 0 to checked links the field, and going from 1 to unchecked removes it.
    ''' Unchanged rows are skipped. Results are combined with And, so one failure returns False but
    ''' the loop still processes the remaining rows.
    ''' </summary>
    Private Function ProcessTagFieldNames() As Boolean
        On Error GoTo ErrHandler
        Dim bOK As Boolean = True

        Dim cbxField As CheckBox
        Dim cbxFieldHidden As HtmlInputHidden
        Dim dgiField As DataGridItem
        For Each dgiField In dgFieldNames.Items
            cbxField = dgiField.FindControl("cbxField")
            cbxFieldHidden = dgiField.FindControl("hPrevCheckStatus")

            If cbxFieldHidden.Value = 0 And cbxField.Checked Then
                'Add New
                bOK = bOK And (draraVel.AddTagField(getUnMaskTagName(lblTagName.Text), dgFieldNames.DataKeys(dgiField.ItemIndex), lblError.Text) > 0)
            ElseIf cbxFieldHidden.Value = 1 And Not cbxField.Checked Then
                'Delete Field
                bOK = bOK And (draraVel.DeleteTagField(getUnMaskTagName(lblTagName.Text), dgFieldNames.DataKeys(dgiField.ItemIndex), lblError.Text) > 0)
            End If
        Next

        ' Returning here keeps normal flow from falling into the error handler below.
        Return bOK

ErrHandler:
        draraVel.ModuleLog("EditTagName.aspx.vb ProcessTagFieldNames Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
        Return False
    End Function

    ''' <summary>
    ''' Passes the security target text to the edit-target control's AppendTarget, then passes the
    ''' edit target text to the view-target control's AppendTarget. The order matters, because the
    ''' second call reads the edit control's text after the first call. Returns True unless a
    ''' runtime error occurs.
    ''' </summary>
    Private Function ProcessTagSecurity() As Boolean
        On Error GoTo ErrHandler
        Dim bOK As Boolean = True

        bOK = bOK

        If bOK Then
            txtEditTarget.AppendTarget(txtSecurityTarget.Text)
            bOK = bOK
        End If

        If bOK Then
            txtViewTarget.AppendTarget(txtEditTarget.Text)
            Return bOK
        End If

        Return bOK

ErrHandler:
        draraVel.ModuleLog("ProcessSecurityMod Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
        Return False
    End Function

    Private Function ProcessSecurityMod() As Boolean
        On Error GoTo ErrHandler
        Dim bOK As Boolean = True

        'Add new Security Mods for Tags 
        Dim sBefore As String = "|" & hPrevCheckStatus.Value & "|"
        ' Wrapping both index lists in pipes makes each search match whole indexes only. For
        ' example, a before-list of "1|12" becomes "|1|12|", so a search for "|2|" does not match
        ' 12.
        Dim sAfter As String = "|" & cblSecGroups.SelectedIndexes("|") & "|"
        Dim i As Integer

        ' If nothing is selected now but something was selected at load, one call removes all of
        ' the tag's security mods.
        If cblSecGroups.SelectedCount = 0 And Len(hPrevCheckStatus.Value) > 0 Then
            bOK = (draraVel.DeleteTagSecurityMod(Me.ViewState("TN"), lblError.Text, True) > 0)
        Else
            ' If both lists are empty, both become "||" and nothing changes. Indexes point into
            ' the item list sorted by SecGroupName, so the order must be the same at load and at
            ' save.
            If sBefore <> sAfter Then
                For i = 0 To cblSecGroups.Items.Count - 1
                    If InStr(sBefore, "|" & i & "|") = 0 And InStr(sAfter, "|" & i & "|") > 0 Then
                        bOK = bOK And draraVel.AddTagSecurityMod(Me.ViewState("TN"), cblSecGroups.Items(i).Value, lblError.Text, False)
                    ElseIf InStr(sBefore, "|" & i & "|") > 0 And InStr(sAfter, "|" & i & "|") = 0 Then
                        bOK = bOK And draraVel.DeleteTagSecurityMod(Me.ViewState("TN"), cblSecGroups.Items(i).Value, lblError.Text, False)
                    End If
                Next
            End If
        End If


        'Lastly, Refresh Login Security
        draraVel.RegenLoginSecurity(0, "")


        ' Login security is regenerated whether or not any security mod changed.
        Return bOK

ErrHandler:
        draraVel.ModuleLog("ProcessSecurityMod Err " & Err.Number & ": " & Err.Description, modLogging.SeverityLvl.ErrorNotify, False, False)
        Return False
    End Function
#End Region

    ''' <summary>
    ''' If the view has no row, the tag name itself is returned, so an unmasked tag maps to itself.
    ''' </summary>
    Private Function getMaskTagName(ByVal TagName As String) As String
        Dim sqlQuery As String = "SELECT MaskRole FROM vwCtcMaskRoleTagName WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQuery, 240, False, ""), TagName)
    End Function
    ''' <summary>
    ''' Reverse lookup of getMaskTagName. If the view has no row, the masked name is returned
    ''' unchanged.
    ''' </summary>
    Private Function getUnMaskTagName(ByVal MaskTagName As String) As String
        Dim sqlQuery As String = "SELECT TagName FROM vwCtcMaskRoleTagName WHERE MaskRole=" & modData.SQLQuotes(MaskTagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQuery, 240, False, ""), MaskTagName)
    End Function
    ''' <summary>
    ''' Returns an empty string when the tag has no group-role row, which Page_Load uses to hide the
    ''' role cells.
    ''' </summary>
    Private Function getRoleName(ByVal TagName As String) As String
        Dim sqlQueryExistingPhoto As String = "SELECT RoleName FROM tblCtcGroupRoles WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQueryExistingPhoto, 240, False, ""), "")
    End Function
    Private Function getGroupRoleBitMask(ByVal TagName As String) As String
        Dim sqlQueryExistingPhoto As String = "SELECT GroupRoleBitMask FROM tblCtcGroupRoles WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQueryExistingPhoto, 240, False, ""), "")
    End Function
    Private Function getGroupDepthAccess(ByVal TagName As String) As String
        Dim sqlQueryExistingPhoto As String = "SELECT GroupDepthAccess FROM tblCtcGroupRoles WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQueryExistingPhoto, 240, False, ""), "")
    End Function
    Private Function getDispOrder(ByVal TagName As String) As String
        Dim sqlQueryDispOrder As String = "SELECT DispOrder FROM tblCtcTagnames WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZStr(modData.ExecSQLScalar(sqlQueryDispOrder, 240, False, ""), "")
    End Function

    ''' <summary>
    ''' The bit mask is written as a quoted string. The scalar result becomes a Boolean with False
    ''' as the fallback, and btnSave_Click ignores it.
    ''' </summary>
    Private Function setRolesBitMask(ByVal TagName As String, ByVal RoleName As String, ByVal GroupDepthAccess As String, Optional ByVal BitMask As Integer = 0) As Boolean
        Dim sqlQueryExistingPhoto As String = "UPDATE tblCtcGroupRoles SET RoleName=" _
                            & modData.SQLQuotes(RoleName, modData.DBType.DBStringN) _
                            & ",GroupDepthAccess = " & modData.SQLQuotes(GroupDepthAccess, modData.DBType.DBStringN) _
                            & ",GroupRoleBitMask=" & modData.SQLQuotes(BitMask, modData.DBType.DBStringN) _
                            & " WHERE TagName=" & modData.SQLQuotes(TagName, modData.DBType.DBStringN)
        Return modData.NZBool(modData.ExecSQLScalar(sqlQueryExistingPhoto, 240, False, ""), False)
    End Function
End Class

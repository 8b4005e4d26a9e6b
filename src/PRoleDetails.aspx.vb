Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls

Partial Public Class PRoleDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Holds the tag rows bound to dgTag. A new page instance is built on every request, so the tag
    ''' handlers reload this field from ViewState("dttag") before they use it.
    ''' </summary>
    Dim dtTag As New DataTable
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Runs in two stages. On the first request it checks access, caches query-string values and
    ''' makes sure a personal role exists. On every request it then reads the hidden hRefresh value
    ''' to decide what to reload: 3 (or the first load) reloads roles, fields and tags; 1 reloads
    ''' fields; 2 reloads fields and tags; anything else only keeps the field controls' visibility
    ''' consistent.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared first so only this request's messages show. The draraVel calls below receive
        ' lblError.Text and can add error text to it.
        lblError.Text = ""

        If Not IsPostBack Then
            ' Checks View permission for the current login against the PID in the query string. On
            ' denial, Exit Sub also skips the load block further down, so no role data is bound
            ' before the window closes.
            If Not draraVel.CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID), NZInt(Request.QueryString("PID")), draraVel.Permission.View) Then
                ClientScript.RegisterClientScriptBlock(Me.GetType, "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If
            ' Edit permission is stored once here so postbacks reuse it. EnableRoleControls reads
            ' it to enable or hide every editing control.
            ViewState("CanEdit") = draraVel.CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID), NZInt(Request.QueryString("PID")), draraVel.Permission.Edit)

            ' Tel is later copied into the first empty phone box by LoadRoles. A non-empty CIID
            ' makes btnSave_Click link a contact-info record to this role.
            ViewState("Tel") = Request.QueryString("Tel")
            ViewState("CIID") = Request.QueryString("CIID")

            ' Each client-side change sets the hidden hHaveChanged flag. btnSave_Click resets it
            ' to 0 after saving.
            txtAddress.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlCountry.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' Mobile also sets hMobileChange. DoUpdateRole copies the mobile number to the login
            ' record only while this flag is 1.
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")
            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            btnSave.Attributes.Add("onClick", "closing=0;")

            ' Puts a table under the "dttag" key even if the early exit below runs before LoadTag
            ' does.
            ViewState("dttag") = dtTag

            ' Looks up the person's personal role. If the ID is not positive, a blank role is
            ' created with only the person ID, and the error text from the failed lookup is
            ' discarded first.
            ViewState("RID") = draraVel.GetPersonalRoleID(NZInt(Request.QueryString("PID")), lblError.Text)
            If ViewState("RID") <= 0 Then
                'At this point, ViewState("LID") is possibly not yet assigned a LoginID, which should be fetched when LoadRoles is called in the next step
                lblError.Text = ""
                ViewState("RID") = draraVel.CreateRoleContact2(NZInt(Request.QueryString("PID")), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text)
                ' If creation also fails, the sub exits before any data is loaded, leaving the
                ' error text in lblError.
                If ViewState("RID") <= 0 Then
                    'It doesn't make sense for no role data to be available, unless an error is encountered when creating one
                    Exit Sub
                End If
            End If

            ' The add-field dialog receives the role ID so new fields attach to this role.
            rbnAddField.URL = "NewField.aspx?RoleID=" & ViewState("RID")

            ' The country list must be filled, with a blank "-- Select --" entry, before LoadRoles
            ' calls AssignDDLValue to select the saved country.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
        End If

        ' Each branch resets hRefresh to 0 so the next ordinary postback does not repeat the
        ' reload. Order matters on a full load: EnableRoleControls runs after LoadField and so
        ' overrides the field save/revert visibility that dgField's footer just set.
        If ((Not IsPostBack) Or hRefresh.Value = 3) Then
            hRefresh.Value = 0

            LoadRoles(NZInt(Request.QueryString("PID")), NZInt(ViewState("RID")))
            LoadField(NZInt(ViewState("RID")))
            LoadTag(NZInt(ViewState("RID")))

            EnableRoleControls()
        ElseIf hRefresh.Value = 1 Then
            hRefresh.Value = 0

            LoadField(NZInt(ViewState("RID")))
        ElseIf hRefresh.Value = 2 Then
            hRefresh.Value = 0

            LoadField(NZInt(ViewState("RID")))
            LoadTag(NZInt(ViewState("RID")))
        Else
            ' On postbacks that do not rebind dgField, the date pickers' visibility is worked out
            ' again from the other controls in each row.
            MaintainFields()
        End If

        ' Makes the page emit the client postback script for btnSave, with the button's ID as the
        ' event argument.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' In each grid row, the date picker is shown only when the text box, the value dropdown and
    ''' the read-only label are all hidden. For example, a row with a visible label keeps its picker
    ''' hidden.
    ''' </summary>
    Private Sub MaintainFields()
        For Each itm As DataGridItem In dgField.Items
            With CType(itm.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                .Visible = Not itm.FindControl("txtTxt").Visible And Not itm.FindControl("ddllv").Visible And Not itm.FindControl("lblData").Visible
            End With
        Next
    End Sub

    ''' <summary>
    ''' Applies ViewState("CanEdit") to every contact box, the attachment control and the save,
    ''' revert, tag and add-field buttons. This method must not run before Page_Load has stored that
    ''' value.
    ''' </summary>
    Private Sub EnableRoleControls()
        txtAddress.Enabled = ViewState("CanEdit")
        txtCity.Enabled = ViewState("CanEdit")
        txtState.Enabled = ViewState("CanEdit")
        ddlCountry.Enabled = ViewState("CanEdit")
        txtPostalCode.Enabled = ViewState("CanEdit")
        txtTel1.Enabled = ViewState("CanEdit")
        txtTel2.Enabled = ViewState("CanEdit")
        txtFax.Enabled = ViewState("CanEdit")
        txtMobile.Enabled = ViewState("CanEdit")
        txtEmail1.Enabled = ViewState("CanEdit")
        txtEmail2.Enabled = ViewState("CanEdit")
        txtWebsite1.Enabled = ViewState("CanEdit")
        txtWebsite2.Enabled = ViewState("CanEdit")

        ' The attachment control switches between Manage and ViewOnly access, and its caption
        ' follows the same flag.
        qafFiles.AttachmentAccess = IIf(ViewState("CanEdit"), iKnowledgeBase.QuickAttachFile.AttAccess.Manage, iKnowledgeBase.QuickAttachFile.AttAccess.ViewOnly)
        qafFiles.Text = IIf(ViewState("CanEdit"), "Manage", "View")

        btnRevert.Visible = ViewState("CanEdit")
        btnSave.Visible = ViewState("CanEdit")

        btnsaveroles.Visible = ViewState("CanEdit")

        ' These two buttons are also set by dgField's footer from per-field edit rights. Whichever
        ' runs last decides their visibility.
        btnFieldSave.Visible = ViewState("CanEdit")
        btnFieldRevert.Visible = ViewState("CanEdit")
        rbnAddField.Visible = ViewState("CanEdit")
    End Sub


    ''' <summary>
    ''' Fills the contact boxes by passing their Text properties directly to GetRoleDetails. It also
    ''' captures the login ID, the country and the attachment info ID, then builds the change-log
    ''' text and the quick SMS link.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        'Load role data into form controls
        Dim sDefCountry As String = ""
        Dim sChgLogSQL As String
        Dim sLID As String = ""
        Dim sOther1 As String = "", sOther2 As String = "", sOther3 As String = "", sOther4 As String = ""
        Dim sQAF As String = ""

        'Fetch role details
        Call draraVel.GetRoleDetails(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sLID, Nothing, Nothing, Nothing, txtAddress.Text, txtCity.Text, txtState.Text, sDefCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, sOther1, sOther2, sOther3, sOther4, sQAF, Nothing)
        ' The attachment control is only pointed at an info record when a positive ID came back.
        If NZInt(sQAF, 0) > 0 Then qafFiles.InfoID = NZInt(sQAF, 0)

        'Fetch role details changelog info
        sChgLogSQL = "DECLARE @LastUpd datetime, @LastUpdBy int, @LastUpdName nvarchar(200); SET @LastUpd='1 Jan 1950'; " & _
            "SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoles WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; " & _
            "SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoleTags WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; " & _
                "SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoleData WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; " & _
                "SELECT @LastUpdName=DispName FROM tblSecLogins WHERE LoginID=@LastUpdBy; SELECT N'Modified by ' + ISNULL(@LastUpdName,N'n/a') + N' dtd ' + CONVERT(nvarchar(20), @LastUpd, 113);"
        ' The SQL batch starts @LastUpd at 1 Jan 1950 and checks the role, role-tag and role-data
        ' tables in turn. Each SELECT overwrites the date and user only when its newest row is
        ' later than the current value, so the result is the latest change across all three
        ' tables. For example, if the role changed on day 5, a tag on day 9 and data on day 7, the
        ' tag's date and user win. If no login matches, the name shows as "n/a".
        hChangeLog.Value = NZStr(ExecSQLScalar(sChgLogSQL), "")


        'Set corresponding viewstates
        ViewState("LID") = NZInt(sLID, 0)

        'Populate dropdown list
        Call draraVel.AssignDDLValue(sDefCountry, ddlCountry, True, "", 0, True)

        ibnQuickSMS.URL = "QuickSMS.aspx?RID=" & iRoleID
        ' The SMS shortcut only appears when the role has a non-blank mobile number.
        ibnQuickSMS.Visible = (Len(Trim(txtMobile.Text)) > 0)
        ibnQuickSMS.ImageUrl = Session("SkinPath") & "/images/draraVel/phone.gif"

        'Populate the contact info with the value of the phone number that has just been searched for
        If (ViewState("Tel") <> "") Then
            ' The searched number goes into the first empty box in this order: Tel1, Tel2, Mobile,
            ' Fax. If Tel1 and Tel2 are filled but Mobile is empty, it lands in Mobile.
            ' hHaveChanged is set to 1 even when all four were filled and nothing was copied.
            If txtTel1.Text = "" Then
                txtTel1.Text = ViewState("Tel")
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = ViewState("Tel")
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = ViewState("Tel")
            ElseIf txtFax.Text = "" Then
                txtFax.Text = ViewState("Tel")
            End If
            hHaveChanged.Value = 1
        End If
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Populate the DataGrid.
    ''' </summary>
    ''' <param name="iRoleID"></param>
    ''' -----------------------------------------------------------------------------
    Private Sub LoadField(ByVal iRoleID As Integer)
        ' Fields appear only if a security row with Permission 4 matches the current login's
        ' recipient condition, because of the inner join. CanEdit is non-empty only where a
        ' Permission 2 row matches. Sorting by backslash position descending keeps names with the
        ' same prefix length together and puts names without a backslash last.
        Dim sSQL As String, iSlashPos As Integer, lastRootName As String
        Dim dtAll As DataTable, dr As DataRow

        sSQL = "SELECT CHARINDEX('\',RD.FieldName) AS SlashPos, RD.FieldName, RD.FieldData, FN.FieldType, ISNULL(FNSE.FieldName,'') AS CanEdit, RD.FieldName AS FullFieldName " & _
                "FROM tblCtcRoleData RD INNER JOIN tblCtcFieldNames FN ON RD.FieldName = FN.FieldName " & _
                    "INNER JOIN tblCtcFieldNamesSecurity FNSV ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = 4 AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "FNSV.Target") & " " & _
                    "LEFT OUTER JOIN tblCtcFieldNamesSecurity FNSE ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = 2 AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "FNSE.Target") & " " & _
                "WHERE RoleID = " & iRoleID & " " & _
                "ORDER BY CHARINDEX('\',RD.FieldName) DESC, RD.FieldName"
        dtAll = New DataTable
        ' The loop inserts category header rows into the same table it walks, so idx is advanced
        ' past each inserted header.
        If ExecSQLDR(sSQL, dtAll) > 0 Then
            lastRootName = String.Empty
            With dtAll
                Dim idx As Integer = 0
                While idx < .Rows.Count
                    ' The With block holds the original row object, so after a header is inserted
                    ' at idx, the edits below still reach that row, which now sits at idx+1.
                    With .Rows(idx)
                        iSlashPos = NZInt(.Item("SlashPos"), 0)
                        ' A position of 1 means the name starts with a backslash, so it is treated
                        ' as uncategorised. For "Bank\Account" the position is 5: a "Bank" header
                        ' is added when the previous category differed, and the row's name becomes
                        ' "Account".
                        If iSlashPos > 1 Then
                            If lastRootName <> Left(NZStr(.Item("FieldName"), ""), iSlashPos - 1) Then
                                lastRootName = Left(NZStr(.Item("FieldName"), ""), iSlashPos - 1)
                                dr = dtAll.NewRow()
                                dr.Item("FieldName") = lastRootName
                                ' Header rows are marked with SlashPos -1, FieldType 0 and an
                                ' empty FullFieldName. FullFieldName on real rows keeps the
                                ' unstripped name used for value-list lookups.
                                dr.Item("SlashPos") = -1
                                dr.Item("FieldType") = 0
                                dr.Item("CanEdit") = ""
                                dr.Item("FullFieldName") = ""
                                dtAll.Rows.InsertAt(dr, idx)
                                dr = Nothing
                                idx += 1
                            End If
                            .BeginEdit()
                            .Item("FieldName") = Mid(NZStr(.Item("FieldName"), ""), iSlashPos + 1)
                            .EndEdit()
                            .AcceptChanges()
                        Else
                            ' "Uncategorised" is added only when some categorised rows came first.
                            ' If no field has a category, no header appears.
                            If lastRootName <> String.Empty Then
                                lastRootName = String.Empty
                                dr = dtAll.NewRow()
                                dr.Item("FieldName") = "Uncategorised"
                                dr.Item("SlashPos") = -1
                                dr.Item("FieldType") = 0
                                dr.Item("CanEdit") = ""
                                dr.Item("FullFieldName") = ""
                                dtAll.Rows.InsertAt(dr, idx)
                                dr = Nothing
                                idx += 1
                            End If
                        End If
                    End With
                    idx += 1
                End While
            End With
        End If

        dgField.DataSource = dtAll
        dgField.DataBind()
        ' The grid is hidden when the role has no visible fields, including when the query
        ' returned nothing.
        dgField.Visible = (dtAll.Rows.Count <> 0)
    End Sub

    Private Sub LoadTag(ByVal iRoleID As Integer)
        dtTag = Nothing
        ' When the TagNameMask lookup key is true, the masked name from vwCtcMaskRoleTagName is
        ' displayed and sorted on instead of the real one. FullTagName always keeps the real tag
        ' name. CanEdit comes from the database function called with level 2.
        Dim maskTagNameDisplay As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"))
        Dim sSQL As String
        If maskTagNameDisplay Then
            sSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName " & _
                "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName " & _
                "WHERE RoleID = " & iRoleID & " " & _
                "ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            sSQL = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName " & _
                "FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName " & _
                "WHERE RoleID = " & iRoleID & " " & _
                "ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If
        ExecSQLDR(sSQL, dtTag)
        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = (dtTag.Rows.Count <> 0)

        ' The bound table is cached so the delete and add handlers can rebind dgTag without
        ' querying again.
        ViewState("dttag") = dtTag
    End Sub

    ''' <summary>
    ''' Edit-button visibility is collected across the bind. The header sets FieldCanEdit to False,
    ''' any row with a non-empty CanEdit sets it to True, and the footer applies the result to the
    ''' field save/revert buttons, then drops the key.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            With DirectCast(e.Item.DataItem, DataRowView)
                If Len(NZStr(.Item("CanEdit"), "")) > 0 And Not ViewState("FieldCanEdit") Then
                    ViewState("FieldCanEdit") = True
                End If

                ' FieldType 1 is a date, 2 a number, 3 currency and 6 a dropdown of preset values.
                ' Other types, including the inserted header rows (type 0), show as plain text.
                ' Each case also fills lblData with the same shown value.
                Select Case NZInt(DirectCast(e.Item.DataItem, DataRowView).Item("FieldType"), 0)
                    Case 1
                        With CType(e.Item.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                            If IsDate(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData")) Then
                                .SelectedDate = CDate(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData"))
                                CType(e.Item.FindControl("lblData"), Label).Text = (Format(.SelectedDate, "d MMM yyyy"))
                            End If
                        End With
                    Case 2
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .CssClass = "RightAlignText"
                            ' Non-numeric data falls back to 0 through NZDec.
                            .Text = NZDec(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData"), 0)
                            CType(e.Item.FindControl("lblData"), Label).CssClass = "RightAlignText"
                            CType(e.Item.FindControl("lblData"), Label).Text = .Text
                        End With
                    Case 3
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .CssClass = "RightAlignText"
                            ' The "Currency" format follows the server culture's currency
                            ' settings.
                            .Text = (Format(NZDec(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData"), 0), "Currency"))
                            CType(e.Item.FindControl("lblData"), Label).CssClass = "RightAlignText"
                            CType(e.Item.FindControl("lblData"), Label).Text = .Text
                        End With
                    Case 6
                        Dim ddl As DropDownList = CType(e.Item.FindControl("ddllv"), DropDownList)
                        With ddl
                            ' Values come from a "|"-separated list keyed by the full field name,
                            ' not the stripped display name. Inserting "-- Select --" at index 0
                            ' gives AssignDDLValue a blank choice when the stored value is empty.
                            .DataSource = Split(draraVel.GetFieldValueList(ConnStr, NZStr(DirectCast(e.Item.DataItem, DataRowView).Item("FullFieldName"), "")), "|")
                            .DataBind()
                            .Items.Insert(0, New ListItem("-- Select --", ""))
                            draraVel.AssignDDLValue(NZStr(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData"), ""), ddl, True, "", 1, True)
                            CType(e.Item.FindControl("lblData"), Label).Text = .SelectedItem.Text
                        End With
                    Case Else
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .Text = NZStr(DirectCast(e.Item.DataItem, DataRowView).Item("FieldData"), "")
                            ' Free text that happens to be numeric is right-aligned like the
                            ' number types.
                            If IsNumeric(.Text) Then
                                .CssClass = "RightAlignText"
                                CType(e.Item.FindControl("lblData"), Label).CssClass = "RightAlignText"
                            End If
                            CType(e.Item.FindControl("lblData"), Label).Text = .Text
                        End With
                End Select
            End With
        ElseIf e.Item.ItemType = ListItemType.Header Then
            ViewState("FieldCanEdit") = False
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            btnFieldRevert.Visible = ViewState("FieldCanEdit")
            btnFieldSave.Visible = ViewState("FieldCanEdit")
            ViewState.Remove("FieldCanEdit")
        End If
    End Sub

    Private Sub dgField_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgField.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' The field name comes from the grid's data key for the clicked row. The grid
                ' reloads only when the delete reports at least one affected row.
                If draraVel.DeleteRoleData(NZInt(ViewState("RID"), 0), NZStr(dgField.DataKeys(e.Item.ItemIndex), ""), lblError.Text) > 0 Then
                    'Successfully deleted
                    LoadField(NZInt(ViewState("RID"), 0))
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Saves the contact details, then the editable fields, then links any pending contact-info
    ''' record. This order matters: LoadRoles inside DoUpdateRole may set hHaveChanged again from
    ''' the cached Tel, and the reset to 0 below comes after all of these.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        DoUpdateRole()
        DoUpdateField()

        If ViewState("CIID") <> "" Then
            DoUpdateContactInfo(NZInt(ViewState("RID"), 0))
        End If
        hHaveChanged.Value = 0
        If hScript.Value <> "" Then
            ' The hidden script is emitted JavaScript-string-encoded with quotes, then cleared so
            ' a later postback does not emit it again.
            ClientScript.RegisterClientScriptBlock(Me.GetType, "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            hScript.Value = ""
        End If
    End Sub

    Private Sub DoUpdateContactInfo(ByVal iRoleID As Integer)
        Dim ri As Integer

        ' Links the contact-info record from the query string to this role.
        ri = draraVel.UpdateContactInfo2(CInt(ViewState("CIID")), CStr(iRoleID), Nothing, Nothing, Nothing, Nothing, lblError.Text)
        If ri > 0 Then
            ' On success, sets hRefresh to 1 on the opener window and submits its first form, when
            ' the opener is still open and has that field. CIID and Tel are then dropped so a
            ' later save does not link again and later reloads do not prefill the phone.
            ClientScript.RegisterClientScriptBlock(Me.GetType, "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")
            ViewState.Remove("CIID")
            ViewState.Remove("Tel")
        End If
    End Sub

    Private Sub DoUpdateRole()


        Dim ri As Integer

        ' Every contact value is trimmed before saving, and the attachment info ID is sent as a
        ' string.
        ri = draraVel.UpdateRoleContact2(NZInt(ViewState("RID"), 0), Nothing, Nothing, Nothing, Trim(txtAddress.Text), Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), lblError.Text)
        If ri > 0 Then
            ' The login's mobile is updated only when the number is non-blank, the role is tied to
            ' a login (LID > 0) and the mobile box was changed. The flag is reset only on success,
            ' so a failed update is retried on the next save.
            If (Len(Trim(txtMobile.Text)) > 0) And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                If Not IGWebAppSecure.Main.UpdateUser(ViewState("LID"), txtMobile.Text) Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hMobileChange.Value = "0"
                End If
            End If
            ClientScript.RegisterClientScriptBlock(Me.GetType, "Succ", "<script>alert('Record updated successfully.');</script>")
            ' Reloads the form from the database so the change-log text reflects this save.
            LoadRoles(NZInt(Request.QueryString("PID")), NZInt(ViewState("RID")))
        End If

    End Sub

    Private Sub btnFieldRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFieldRevert.Click
        ' Rebinding from the database discards any unsaved field edits.
        LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub btnFieldSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFieldSave.Click
        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        DoUpdateField()
    End Sub

    ''' <summary>
    ''' Only rows whose read-only label is hidden are saved. iCnt counts rows whose update returned
    ''' 0 or whose value failed validation.
    ''' </summary>
    Private Sub DoUpdateField()
        Dim itm As DataGridItem, iFieldID As Integer, sFieldName As String, sFieldData As String, bEditOK As Boolean
        Dim iCnt As Integer = 0

        For Each itm In dgField.Items
            If Not itm.FindControl("lblData").Visible Then
                bEditOK = True
                sFieldData = ""
                ' Cell 3 holds the field type code, which picks how the input is read and checked.
                iFieldID = NZInt(itm.Cells(3).Text, 0)
                sFieldName = NZStr(dgField.DataKeys(itm.ItemIndex), "")

                Select Case iFieldID
                    Case 1 ' Date type
                        With CType(itm.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                            If .IsEmpty = False Then
                                ' A cleared date picker saves an empty string.
                                sFieldData = Format(.SelectedDate, "d MMM yyyy")
                            End If
                        End With
                    Case 6 ' Data Dropdown
                        With CType(itm.FindControl("ddllv"), DropDownList)
                            sFieldData = .SelectedValue
                        End With
                    Case Else
                        sFieldData = Trim(CType(itm.FindControl("txtTxt"), TextBox).Text)
                        Select Case iFieldID
                            Case 2 ' Data Number
                                bEditOK = (IsNumeric(sFieldData) Or sFieldData = "")
                            Case 3 ' Data Dollar
                                bEditOK = (IsNumeric(sFieldData) Or sFieldData = "")
                                If IsNumeric(sFieldData) Then
                                    ' A valid amount is stored formatted, so 1234.5 becomes
                                    ' "$1,234.50". An empty box stays empty.
                                    sFieldData = Format(NZDec(sFieldData, 0), "$#,##0.00")
                                End If
                            Case 5 ' Data NRIC/FIN
                                bEditOK = draraVel.CheckID(sFieldData)
                                If bEditOK Then
                                    ' After CheckID accepts the value, backslashes, forward
                                    ' slashes, asterisks and whitespace are removed and the rest
                                    ' is uppercased, so "ab 12/3" becomes "AB123".
                                    sFieldData = UCase(Regex.Replace(sFieldData, "[\\\/\*]|\s", ""))
                                End If
                        End Select
                End Select

                If bEditOK Then
                    If draraVel.UpdateRoleData(NZInt(ViewState("RID"), 0), sFieldName, sFieldData, lblError.Text) = 0 Then
                        iCnt += 1
                    End If
                Else
                    iCnt += 1
                    ' Only types 2, 3 and 5 can fail validation, so the fallback label covers type
                    ' 5.
                    lblError.Text &= "Invalid " & sFieldName & " Data Type(" & IIf(iFieldID = 2, "Numeric", IIf(iFieldID = 3, "Currency", "NRIC/FIN")) & " expected).<br>"
                End If
            End If
        Next

        ' iCnt is compared with all grid items, including headers and read-only rows. With 5 items
        ' and 1 failure the grid reloads, while 5 failures out of 5 items leave the user's input
        ' in place.
        If iCnt <> dgField.Items.Count Then LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub dgTag_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' On a successful delete, the cached table loses the row at the grid item's index
                ' and the grid is rebound without querying again. This relies on the table and
                ' grid rows being in the same order.
                If draraVel.DeleteRoleTags2(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text, Nothing) > 0 Then
                    'Successfully deleted
                    dtTag = ViewState("dttag")
                    dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                    dgTag.DataSource = dtTag
                    dgTag.DataBind()
                End If
        End Select
    End Sub

    Private Sub qafFiles_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafFiles.OnInfoIDChange
        ' -1 means no attachment record, so nothing is saved in that case.
        If qafFiles.InfoID <> -1 Then
            If draraVel.UpdateRoleContact2(CInt(ViewState("RID")), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(qafFiles.InfoID), lblError.Text) > 0 Then
                Dim dttemp As New DataTable
                Call iKnowledgeBase.KBAPI.GetNuggetFilesDT(qafFiles.InfoID, dttemp, "")
                Dim sfn As String = "", sDesc As String, r As DataRow
                For Each r In dttemp.Rows
                    ' Builds ", name (details)" entries, and Mid later drops the leading ", ". For
                    ' example, files a.pdf with details "scan" and b.doc give "a.pdf (scan),
                    ' b.doc".
                    sfn += IIf(Len(NZStr(r.Item("Details"), "")) > 0, ", " & r("FileName") & " (" & NZStr(r.Item("Details"), "") & ")", ", " & r("FileName"))
                Next

                ' Names over 40 characters are cut to 37 plus "...", so a 45-character name
                ' becomes 40 characters before " (Personal)" is added.
                Dim sSQL As String = "SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (Personal)' FROM vwCtcPRoles WHERE RoleID = " & ViewState("RID")
                sDesc = NZStr(ExecSQLScalar(sSQL))
                ' The file summary is limited to 1500 characters.
                Call iKnowledgeBase.KBAPI.UpdateNugget(qafFiles.InfoID, "Files for " & sDesc, sDesc, Mid(sfn, 3, 1500), lblError.Text)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the tag chosen in grouproles to the cached table and grid, then saves tags to the
    ''' database. A name already in the table exits early, which also skips clearing grouproles.
    ''' </summary>
    Private Sub btnsaveroles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsaveroles.Click
        If Len(grouproles.Text) > 0 Then
            Dim dr As DataRow, sscript As String = ""
            dtTag = ViewState("dttag")
            For Each dr In dtTag.Rows
                If NZStr(dr.Item("TagName"), "") = grouproles.Text Then Exit Sub
            Next

            dr = dtTag.NewRow
            dr.Item("TagName") = grouproles.Text
            ' The display name and the full tag name come from grouproles separately. FullTagName
            ' is the value the tag grid's data keys are read from when saving.
            dr.Item("FullTagName") = grouproles.Tagnames
            dtTag.Rows.Add(dr)
            dgTag.DataSource = dtTag
            dgTag.DataBind()


            Dim dgi As DataGridItem
            For Each dgi In dgTag.Items
                ' Every row in the grid is sent to AddRoleTags, including tags saved earlier. Any
                ' failure adds a line to the alert text, with quotes escaped for the script.
                If draraVel.AddRoleTags(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(dgi.ItemIndex), ""), Nothing) <= 0 Then
                    sscript &= IIf(sscript = "", "", "\n") & "Error Inserting \'" & draraVel.ScriptQuotes(NZStr(dgi.Cells(0).Text, "")) & "\' contact group."
                End If
            Next

            dgTag.Visible = True
            If sscript <> "" Then
                ClientScript.RegisterClientScriptBlock(Me.GetType, "tagerr", "<script>alert('" & sscript & "');</script>")
                ' After any failure, the tags are reloaded from the database so the grid matches
                ' what was actually stored.
                LoadTag(NZInt(ViewState("RID"), 0))
            End If
            LoadField(NZInt(ViewState("RID"), 0))
        End If
        grouproles.Text = ""
    End Sub

End Class

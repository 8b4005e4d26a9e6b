Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports iControls
Imports System.Collections.Generic
Imports System.Diagnostics
Imports IGWebAppSecure
Imports Telerik.Web.UI

Partial Class PRoleDetails3
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Holds the role's tag table between LoadTag and the tag grid; it is also stored in ViewState
    ''' under "dttag" so btnsaveroles_Click can read the last loaded tags on a later postback.
    ''' </summary>
    Dim dtTag As New DataTable

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' On the first request this checks access, keeps CanEdit, Tel and CIID in ViewState, wires
    ''' client change flags and makes sure a personal role exists. On postbacks it handles the
    ''' "RoleTagRemove" event. In both cases the hRefresh hidden value then decides which sections
    ''' are reloaded from the database.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        lblError.Text = ""
        ' These hold the posted event source and argument, read from the form fields named by
        ' postEventSourceID and postEventArgumentID.
        Dim reqarg As String
        Dim reqarg1 As String

        If Not IsPostBack() Then
            ' When view access is denied, the page alerts, closes the top window and returns
            ' before anything is loaded or stored in ViewState.
            If CanAccessPerson(NZInt(Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString!PID, 0), Permission.View) = False Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Return
            Else
                ' Edit access is computed once here and kept in ViewState. EnableRoleControls and
                ' the tag-removal check read it on every later request.
                ViewState!CanEdit = CanAccessPerson(NZInt(Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString!PID, 0), Permission.Edit)
            End If
            ' An incoming phone number and contact-info ID are kept so LoadRoles can place the
            ' number in an empty phone box and btnSave_Click can link the contact info after
            ' saving.
            ViewState!Tel = Request.QueryString!Tel
            ViewState!CIID = Request.QueryString!CIID

            ' Each handler sets the hidden hHaveChanged field to 1 so the client knows there are
            ' unsaved edits. txtPostalCode gets its handler in txtPostalCode_TextChanged instead.
            txtAddrP1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP3.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP4.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlCountry.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' The mobile box also raises hMobileChange. DoUpdateRole only copies the mobile number
            ' to the login record when that flag is 1.
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")
            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            ' Sets the client variable closing to 0 before the save button posts back.
            btnSave.Attributes.Add("onClick", "closing=0;")

            ' Stores the empty table so the "dttag" ViewState entry exists before LoadTag replaces
            ' it.
            ViewState("dttag") = dtTag
            ' Looks up the person's personal role; any lookup message is written into lblError.
            ViewState!RID = GetPersonalRoleID(NZInt(Request.QueryString!PID, 0), lblError.Text)

            ' A non-positive ID means there is no personal role. The lookup message is cleared and
            ' a role is created; if creation also fails, loading stops with its error shown.
            If ViewState!RID <= 0 Then
                lblError.Text = ""
                ViewState!RID = CreateRoleContact2(NZInt(Request.QueryString!PID, 0), , , , , , , , , , , , , , , , , , lblError.Text)
                If ViewState!RID <= 0 Then Return
            End If

            ' The add-field link carries the role ID so the new field is attached to this role.
            rbnAddField.URL = "NewField.aspx?RoleID=" & ViewState!RID

            ddlCountry.ConnectionString = modData.ConnStr
            ' The "-- Select --" item has an empty value, which txtPostalCode_TextChanged treats
            ' as no country chosen.
            ddlCountry.Populate(True, "-- Select --", "")
        Else

            reqarg = NZStr(Request.Item(postEventSourceID), "")
            reqarg1 = NZStr(Request.Item(postEventArgumentID), "")

            ' Tag removal is honoured only for editors. The argument is the Base64 tag name, the
            ' "•" separator and the typed reason, as parsed by _RemoveRoleCustom.
            If reqarg = "RoleTagRemove" And ViewState!CanEdit = True Then
                Call _RemoveRoleCustom(reqarg1, lblError.Text)
            End If

        End If

        ' hRefresh selects the reload: first load or 3 reloads everything, 1 reloads fields, 2
        ' reloads fields and tags, and any other value keeps posted input and only restores date
        ' pickers. It is reset to 0 first so the next ordinary post takes the last branch.
        If Not IsPostBack() Or hRefresh.Value = 3 Then
            'ensure that the next post (if not from the list) is treated as a normal post
            hRefresh.Value = 0
            LoadRoles(NZInt(Request.QueryString!PID, 0), NZInt(ViewState!RID, 0))
            LoadField(NZInt(ViewState!RID, 0))
            LoadTag(NZInt(ViewState!RID, 0))
            ' Runs after LoadField, so on full loads the field save and revert buttons follow
            ' CanEdit, overriding what dgField_ItemDataBound set from field permissions.
            EnableRoleControls()
        ElseIf hRefresh.Value = 1 Then
            hRefresh.Value = 0
            LoadField(NZInt(ViewState!RID, 0))
        ElseIf hRefresh.Value = 2 Then
            hRefresh.Value = 0
            LoadField(NZInt(ViewState!RID, 0))
            LoadTag(NZInt(ViewState!RID, 0))
        Else
            MaintainFields()
        End If

        ' The return value is discarded. The call is kept for its effect of making the page render
        ' postback script for btnSave.
        ClientScript.GetPostBackEventReference(Me.btnSave, Me.btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' Reverses the encoding made in dgTag_ItemDataBound. The part before "•" is Base64 of the
    ''' tag's UTF-8 bytes and the part after is the removal reason. The tag grid is reloaded only
    ''' when the delete reports a positive count.
    ''' </summary>
    Private Sub _RemoveRoleCustom(ByVal RemoveArgs As String, ByRef ErrMsg As String)
        Dim SplitRemovalString() As String
        Dim UnmaskTagName As String
        Dim RemovalReason As String

        SplitRemovalString = RemoveArgs.Split("•")
        UnmaskTagName = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(SplitRemovalString(0)))
        RemovalReason = Trim(SplitRemovalString(1))

        ' A blank or all-space reason is rejected with both an inline message and an alert, and
        ' nothing is deleted.
        If Len(RemovalReason) <= 0 Then
            lblError.Text &= "Please provide the removal reason to remove person from role.<br/>"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "removalreason", "<script>alert('Please provide the removal reason to remove person from role.');</script>")
        Else
            If DeleteRoleTags2(NZInt(ViewState!RID, 0), UnmaskTagName, lblError.Text, RemovalReason) > 0 Then 'successfully delete
                LoadTag(NZInt(ViewState!RID, 0))
            End If
        End If

    End Sub

    ''' <summary>
    ''' On ordinary postbacks the grid is not rebound, so each row's date picker is shown again only
    ''' when that row's text box, list and read-only label are all hidden. The first "=" assigns and
    ''' the others compare, giving Visible = (txt hidden) And (list hidden) And (label hidden).
    ''' </summary>
    Private Sub MaintainFields()
        For Each dgControl As DataGridItem In dgField.Items
            With CType(dgControl.FindControl("txtDte"), RadDatePicker)
                'redraw the date fields to be visible if postback is not made by btnsave
                .Visible = dgControl.FindControl("txtTxt").Visible = False And dgControl.FindControl("ddllv").Visible = False And dgControl.FindControl("lblData").Visible = False
            End With
        Next
    End Sub

    ''' <summary>
    ''' Every address and contact input, the save and revert buttons and the add-field link follow
    ''' the stored CanEdit flag. Attachments open for writing with "Manage" for editors, or
    ''' browse-only with "View" otherwise.
    ''' </summary>
    Private Sub EnableRoleControls()

        txtAddrP1.Enabled = ViewState!CanEdit
        txtAddrP2.Enabled = ViewState!CanEdit
        txtAddrP3.Enabled = ViewState!CanEdit
        txtAddrP4.Enabled = ViewState!CanEdit
        txtCity.Enabled = ViewState!CanEdit
        txtState.Enabled = ViewState!CanEdit
        ddlCountry.Enabled = ViewState!CanEdit
        txtPostalCode.Enabled = ViewState!CanEdit
        txtTel1.Enabled = ViewState!CanEdit
        txtTel2.Enabled = ViewState!CanEdit
        txtFax.Enabled = ViewState!CanEdit
        txtMobile.Enabled = ViewState!CanEdit
        txtEmail1.Enabled = ViewState!CanEdit
        txtEmail2.Enabled = ViewState!CanEdit
        txtWebsite1.Enabled = ViewState!CanEdit
        txtWebsite2.Enabled = ViewState!CanEdit
        qafFiles.AttachmentAccess = IIf(ViewState!CanEdit = True, iKnowledgeBase.QuickAttachFile.AttAccess.Write, iKnowledgeBase.QuickAttachFile.AttAccess.Browse)
        qafFiles.Text = IIf(ViewState!CanEdit = True, "Manage", "View")

        btnRevert.Visible = ViewState!CanEdit
        btnSave.Visible = ViewState!CanEdit
        btnsaveroles.Visible = ViewState!CanEdit

        btnFieldSave.Visible = ViewState!CanEdit
        btnFieldRevert.Visible = ViewState!CanEdit

        rbnAddField.Visible = ViewState!CanEdit
    End Sub

    ''' <summary>
    ''' Fills the address and contact boxes and several locals through GetRoleDetails2's argument
    ''' list. It then sets the attachment info, change-log text, login ID, country, SMS link and any
    ''' incoming phone number. iPersonID is not used in the body.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        ' LOAD DETAILS FOR THE ROLE:
        Dim contactname As String = ""
        Dim contacttag As String = ""
        Dim contactcreator As String = ""
        Dim contactcreatedate As String = ""
        Dim contactmodifier As String = ""
        Dim contactmodifydate As String = ""
        Dim iInfoID As String = ""

        GetRoleDetails2(iRoleID, , , , , , , , , , , , contacttag, , , , txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, , txtCity.Text, txtState.Text, contactname, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, contactcreator, contactcreatedate, contactmodifier, contactmodifydate, iInfoID)
        ' Only a positive info ID is assigned; otherwise qafFiles keeps the InfoID it already had.
        If NZInt(iInfoID, 0) > 0 Then
            qafFiles.InfoID = NZInt(iInfoID, 0)
        End If

        ' A valid modify date gives "Modified by <modifier> dtd <modify date>"; otherwise the text
        ' is "Created by <creator> dtd <create date>". The name falls back to the creator whenever
        ' contactmodifier is not numeric, checked separately from the date.
        hChangeLog.Value = IIf(IsDate(contactmodifydate), "Modifi", "Creat") & "ed by " & Main.GetDisplayName(IIf(IsNumeric(contactmodifier), NZInt(contactmodifier, 0), NZInt(contactcreator, 0))) & " dtd " & IIf(IsDate(contactmodifydate), contactmodifydate, contactcreatedate)

        ' The tag value is kept as a login ID. DoUpdateRole uses it to push mobile changes to that
        ' login.
        ViewState!LID = NZInt(contacttag, 0)
        ' The value returned in contactname is used to select the country in ddlCountry.
        AssignDDLValue(contactname, ddlCountry, True, "", 0, True)

        ibnQuickSMS.URL = "QuickSMS.aspx?RID=" & iRoleID
        ' The quick SMS link is shown only when a non-blank mobile number is loaded.
        ibnQuickSMS.Visible = Len(Trim(txtMobile.Text)) > 0
        ibnQuickSMS.ImageUrl = Session!SkinPath & "/images/draraVel/phone.gif"
        'load external_tels
        If ViewState!Tel <> "" Then
            If txtTel1.Text = "" Then
                txtTel1.Text = ViewState!Tel
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = ViewState!Tel
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = ViewState!Tel
            ElseIf txtFax.Text = "" Then
                txtFax.Text = ViewState!Tel
            End If

            hHaveChanged.Value = 1
        End If
    End Sub

    ''' <summary>
    ''' Loads the role's field values the current login may view (permission 4). CanEdit is
    ''' non-empty only when a matching edit permission (2) row exists. Fields are sorted by
    ''' backslash position, descending, so fields with a category prefix come before those without.
    ''' The loop then inserts category header rows and strips prefixes.
    ''' </summary>
    Private Sub LoadField(ByVal iRoleID As Integer)
        'Retrieve the Field Name and Field Data from tblCtcRoleData table
        ' Sort by FieldName in the last section of the String (after the final "\")
        ' Sort by the depth of Category i.e. CHARINDEX('\')
        Dim SQLStmt As String = "SELECT CHARINDEX('\',RD.FieldName) AS SlashPos, RD.FieldName, RD.FieldData, FN.FieldType, " _
                                & "ISNULL(FNSE.FieldName,'') AS CanEdit, " _
                                & "RD.FieldName AS FullFieldName " _
                                & "FROM tblCtcRoleData RD " _
                                & "INNER JOIN tblCtcFieldNames FN " _
                                & "ON RD.FieldName = FN.FieldName " _
                                & "INNER JOIN tblCtcFieldNamesSecurity FNSV " _
                                & "ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = " & 4 & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID, "FNSV.Target") _
                                & " LEFT OUTER JOIN tblCtcFieldNamesSecurity FNSE " _
                                & "ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = " & 2 & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID, "FNSE.Target") _
                                & " WHERE RoleID = " & iRoleID _
                                & " ORDER BY CHARINDEX('\',RD.FieldName) DESC, RD.FieldName"
        Dim oData As New DataTable

        ' The Do loop runs at least once, so it is entered only when ExecSQLDR reports a positive
        ' result.
        If ExecSQLDR(SQLStmt, oData, 240, False, "") > 0 Then
            Dim sLastCategory As String = String.Empty  'holder for last category name, held in the main field name without trailing \
            Dim i As Integer = 0
            Dim iSlashPos As Integer
            Dim dr As DataRow

            With oData
                Do
                    ' The With keeps the row object fetched at index i. After a header is inserted
                    ' at i, edits still go to the original row, which has moved to i+1.
                    With .Rows(i)
                        iSlashPos = NZInt(.Item("SlashPos"), 0)

                        ' A backslash at position 1 or absent counts as uncategorised. For
                        ' example, rows "Bank\Acct", "Bank\Branch", "Age" become "Bank"(header),
                        ' "Acct", "Branch", "Uncategorised"(header), "Age".
                        If iSlashPos > 1 Then
                            If sLastCategory <> Left(NZStr(.Item("FieldName"), ""), iSlashPos - 1) Then
                                'insert a category record
                                sLastCategory = Left(NZStr(.Item("FieldName"), ""), iSlashPos - 1)
                                dr = oData.NewRow()
                                dr!FieldName = sLastCategory
                                ' SlashPos -1 with FieldType 0 and blank CanEdit and FullFieldName
                                ' marks a header row with no value.
                                dr!SlashPos = -1    'indicates category name and no value
                                dr!FieldType = 0
                                dr!CanEdit = ""
                                dr!FullFieldName = ""
                                oData.Rows.InsertAt(dr, i)
                                dr = Nothing
                                ' Skips past the inserted header so the loop index again points at
                                ' the row being edited.
                                i += 1
                            End If

                            .BeginEdit()
                            'replace the field name with just the category name
                            .Item("FieldName") = Mid(NZStr(.Item("FieldName"), ""), iSlashPos + 1)
                            .EndEdit()
                            ' AcceptChanges commits the shortened name so the row is bound as
                            ' unchanged. FullFieldName keeps the full path for later lookups.
                            .AcceptChanges()
                        Else
                            ' The "Uncategorised" header is added only once and only after a
                            ' category was seen. If no field has a category, no header is added at
                            ' all.
                            If sLastCategory <> "" Then
                                'we need to add the 'Uncategorised' category
                                sLastCategory = ""
                                dr = oData.NewRow()
                                dr!FieldName = "Uncategorised"
                                dr!SlashPos = -1    'indicates category name and no value
                                dr!FieldType = 0
                                dr!CanEdit = ""
                                dr!FullFieldName = ""
                                oData.Rows.InsertAt(dr, i)
                                dr = Nothing
                                i += 1
                            End If
                        End If

                    End With
                    i += 1
                Loop While i < .Rows.Count
            End With


        End If

        dgField.DataSource = oData
        dgField.DataBind()
        ' The grid is bound even when empty, so old rows are cleared, and it is hidden when
        ' nothing is left.
        dgField.Visible = (oData.Rows.Count <> 0)
    End Sub

    ''' <summary>
    ''' Rebuilds the role's tag list, binds it to dgTag and saves the table in ViewState. The query
    ''' result is expected to supply the new dtTag table.
    ''' </summary>
    Private Sub LoadTag(ByVal iRoleID As Integer)
        dtTag = Nothing
        Dim sqlstmt As String
        Dim IsMaskTagName As Boolean
        Dim errMsg As String = ""

        ' The "TagNameMask" lookup decides which query is used. When it is set, a tag with a mask
        ' shows the mask name, and FullTagName still holds the real tag name.
        IsMaskTagName = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, errMsg), False)
        sqlstmt = Nothing

        If IsMaskTagName = True Then
            ' Sorting by backslash position descending, then DispOrder, then name puts
            ' category-prefixed tags first. CanEdit comes from fnCtc_CanAccessTagname for the
            ' current login with access level 2.
            sqlstmt = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, " _
                & "RT.ModifiedDate, TN.DispOrder, " _
                & "[dbo].[fnCtc_CanAccessTagname](" & NZInt(Main.GetCurrentLoginID, 0) & ",RT.TagName,2)  AS CanEdit, " _
                & "RT.TagName AS FullTagName " _
                & "FROM tblCtcRoleTags RT " _
                & "INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName " _
                & "LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName " _
                & "WHERE RoleID = " & iRoleID _
                & " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            sqlstmt = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, " _
                & "RT.ModifiedDate, TN.DispOrder, " _
                & "[dbo].[fnCtc_CanAccessTagname](" & NZInt(Main.GetCurrentLoginID, 0) & ",RT.TagName,2) AS CanEdit, " _
                & "RT.TagName AS FullTagName " _
                & "FROM tblCtcRoleTags RT " _
                & "INNER JOIN tblCtcTagNames TN " _
                & "ON TN.TagName = RT.TagName " _
                & "WHERE RoleID = " & iRoleID _
                & " ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        errMsg = ""
        ExecSQLDR(sqlstmt, dtTag, 240, False, errMsg)

        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = (dtTag.Rows.Count <> 0)

        ' Saving the table lets btnsaveroles_Click check the displayed names for duplicates
        ' without querying again.
        ViewState("dttag") = dtTag
    End Sub

    ''' <summary>
    ''' Builds each field row's editor and read-only label by type, and sets field save visibility
    ''' from row permissions. The header resets FieldCanEdit, any row with a non-empty CanEdit sets
    ''' it, and the footer applies it to the buttons and removes the key. This relies on the header
    ''' binding first and the footer last.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        ' Called for each record added to the drop down list to be displayed
        ' -e is the record on its way to being bound to the list/grid
        If e.Item.ItemType = ListItemType.AlternatingItem _
            Or e.Item.ItemType = ListItemType.Item Then
            ' This is a Field record as it is an alternating or standard data item

            With e.Item.DataItem
                Dim lblData As Label = CType(e.Item.FindControl("lblData"), System.Web.UI.WebControls.Label)

                If Len(NZStr(.Item("CanEdit"), "")) > 0 And ViewState("FieldCanEdit") = False Then
                    ViewState("FieldCanEdit") = True
                End If

                ' Type codes handled: 1 date, 2 number, 3 currency, 6 list value, anything else
                ' plain text. Header rows use 0 and so go to the plain-text case.
                Select Case NZInt(e.Item.DataItem!FieldType, 0)
                    Case 1 'date
                        With CType(e.Item.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                            If IsDate(e.Item.DataItem!FieldData) Then
                                .SelectedDate = CDate(e.Item.DataItem!FieldData)
                                ' The label uses "d MMM yyyy": the day without a leading zero and
                                ' a three-letter month.
                                lblData.Text = Format(.SelectedDate, "d MMM yyyy")
                            End If
                        End With
                    Case 2 'numerical
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .CssClass = "RightAlignText"
                            .Text = NZDec(e.Item.DataItem!FieldData)
                            lblData.CssClass = "RightAlignText"
                            lblData.Text = .Text
                        End With
                    Case 3 'currency
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .CssClass = "RightAlignText"
                            ' Currency is shown with a dollar sign, grouping and two decimals; for
                            ' example 1234.5 becomes "$1,234.50".
                            .Text = Format(NZDec(e.Item.DataItem!FieldData), "$#,##0.00")
                            lblData.CssClass = "RightAlignText"
                            lblData.Text = .Text
                        End With
                    Case 6 'list value
                        With CType(e.Item.FindControl("ddllv"), DropDownList)
                            ' The allowed values come as one "|"-separated string, so "A|B|C"
                            ' yields three items. A blank "-- Select --" item is then inserted at
                            ' the top.
                            .DataSource = Split(GetFieldValueList(ConnStr, NZStr(e.Item.DataItem("FullFieldName"), "")), "|")
                            .DataBind()
                            .Items.Insert(0, New ListItem("-- Select --", ""))

                            AssignDDLValue(NZStr(e.Item.DataItem!FieldData, ""), CType(e.Item.FindControl("ddllv"), DropDownList), , , , True)

                            ' The label shows whichever item AssignDDLValue selected.
                            lblData.Text = .SelectedItem.Text
                        End With
                    Case Else
                        With CType(e.Item.FindControl("txtTxt"), TextBox)
                            .Text = NZStr(e.Item.DataItem!FieldData)
                            ' Numeric-looking plain text is right-aligned in both the box and the
                            ' label.
                            If IsNumeric(.Text) Then
                                .CssClass = "RightAlignText"
                                lblData.CssClass = "RightAlignText"
                            End If
                            lblData.Text = .Text
                        End With
                End Select
            End With

        ElseIf e.Item.ItemType = ListItemType.Header Then
            ViewState!FieldCanEdit = False
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            btnFieldRevert.Visible = ViewState("FieldCanEdit")
            btnFieldSave.Visible = ViewState("FieldCanEdit")
            ViewState.Remove("FieldCanEdit")
        End If
    End Sub

    ''' <summary>
    ''' Command names are compared in upper case, so any casing of "Delete" removes that field's
    ''' value. The grid is reloaded only when the delete returns a positive code.
    ''' </summary>
    Private Sub dgField_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgField.ItemCommand
        ' Called when the user clicks on a link in the Field List
        ' -calls the page to delete the record
        Dim iReturnCode As Integer = 0


        Select Case UCase(e.CommandName)
            Case "DELETE"
                iReturnCode = DeleteRoleData(NZInt(ViewState!RID, 0), NZStr(dgField.DataKeys(e.Item.ItemIndex), ""), lblError.Text)

                If iReturnCode > 0 Then
                    LoadField(NZInt(ViewState!RID, 0))
                End If

        End Select
    End Sub

    ''' <summary>
    ''' After validation, saves in a fixed order: role details, then field values, then the
    ''' contact-info link when a CIID was passed in. The changed flag is reset even when one of the
    ''' saves reported an error.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Page.Validate()
        If Page.IsValid = False Then Return
        DoUpdateRole()
        DoUpdateField()

        If ViewState!CIID <> "" Then
            DoUpdateContactInfo(NZInt(ViewState!RID, 0))
        End If

        hHaveChanged.Value = 0

        If hScript.Value <> "" Then
            ' The pending hScript content is emitted once and the hidden field cleared so it is
            ' not repeated on the next post.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            hScript.Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Links the passed-in contact info to this role. On success it sets hRefresh to 1 on the
    ''' opener page and submits it so that page reloads. CIID and Tel are then dropped so later
    ''' saves do not repeat the link.
    ''' </summary>
    Private Sub DoUpdateContactInfo(ByVal iRoleID As Integer)
        Dim iReturnCode As Integer

        iReturnCode = UpdateContactInfo2(CInt(ViewState!CIID), iRoleID, Nothing, Nothing, Nothing, Nothing, lblError.Text)
        If iReturnCode > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")
            ViewState.Remove("CIID")
            ViewState.Remove("Tel")
        End If
    End Sub

    ''' <summary>
    ''' Sends the trimmed address and contact values, the attachment info ID and blank name, prefix
    ''' and tag values to UpdateRoleContact3. On success it syncs the mobile number to the login
    ''' when needed, shows a confirmation and reloads the role panel.
    ''' </summary>
    Private Sub DoUpdateRole()
        Dim iReturnCode As Integer
        Dim iRoleID As Integer = NZInt(ViewState!RID, 0)
        Dim sRoleName As String = ""
        Dim sRolePrefix As String = ""
        Dim sTagName As String = ""
        Dim sAddrP1 As String = Trim(txtAddrP1.Text)
        Dim sAddrP2 As String = Trim(txtAddrP2.Text)
        Dim sAddrP3 As String = Trim(txtAddrP3.Text)
        Dim sAddrP4 As String = Trim(txtAddrP4.Text)
        Dim sCity As String = Trim(txtCity.Text)
        Dim sState As String = Trim(txtState.Text)
        Dim sCountry As String = Trim(ddlCountry.SelectedValue)
        Dim sPostalCode As String = Trim(txtPostalCode.Text)
        Dim sTel1 As String = Trim(txtTel1.Text)
        Dim sTel2 As String = Trim(txtTel2.Text)
        Dim sFax As String = Trim(txtFax.Text)
        Dim sMobile As String = Trim(txtMobile.Text)
        Dim sEmail1 As String = Trim(txtEmail1.Text)
        Dim sEmail2 As String = Trim(txtEmail2.Text)
        Dim sWebsite1 As String = Trim(txtWebsite1.Text)
        Dim sWebsite2 As String = Trim(txtWebsite2.Text)
        Dim sInfoID As String = NZStr(qafFiles.InfoID, "")

        iReturnCode = UpdateRoleContact3(iRoleID, sRoleName, sRolePrefix, sTagName, sAddrP1, sAddrP2, sAddrP3, sAddrP4, , sCity, sState, sCountry, sPostalCode, sTel1, sTel2, sFax, sMobile, sEmail1, sEmail2, sWebsite1, sWebsite2, sInfoID, lblError.Text)

        If iReturnCode > 0 Then

            ' The login is updated only when the mobile is non-blank, a login ID was loaded and
            ' the mobile box was edited. A successful update clears the flag so later saves skip
            ' it.
            If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState!LID, 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                If Not Main.UpdateUser(ViewState!LID, txtMobile.Text) Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hMobileChange.Value = "0"
                End If
            End If

            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")

            'reload the panel
            LoadRoles(NZInt(Request.QueryString!PID, 0), NZInt(ViewState!RID, 0))
        End If

    End Sub

    ''' <summary>
    ''' Reloading from the database discards any unsaved edits in the field grid.
    ''' </summary>
    Private Sub btnFieldRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldRevert.Click
        LoadField(NZInt(ViewState!RID, 0))
    End Sub

    Private Sub btnFieldSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldSave.Click
        Page.Validate()
        If Page.IsValid Then
            DoUpdateField()
        End If
    End Sub

    ''' <summary>
    ''' Validates and saves each editable field row, counting rows that fail validation or report a
    ''' zero return code, then reloads the grid unless every row failed.
    ''' </summary>
    Private Sub DoUpdateField()
        ' Updates the role data in the database
        Dim iReturnCode As Integer
        Dim iInvalidDataCount As Integer = 0
        Dim bDataValid As Boolean

        ' Loop through all field data rows for this role
        ' standalone Text is allowed by default
        For Each dgControl As DataGridItem In dgField.Items
            ' Make sure we do not input data for Category names only AKA "Uncategorised"
            If Not dgControl.FindControl("lblData").Visible Then
                Dim sData As String = ""
                bDataValid = True

                Dim iFldType As Integer
                Dim sFldName As String
                ' The field type is read from the text of the row's fourth cell, and the field
                ' name from the grid's data key.
                iFldType = NZInt(dgControl.Cells(3).Text, 0)
                sFldName = NZStr(dgField.DataKeys(dgControl.ItemIndex), "")

                Select Case iFldType
                    Case 1  'Date

                        With CType(dgControl.FindControl("txtDte"), RadDatePicker)
                            If Not .IsEmpty Then
                                sData = Format(.SelectedDate, "d MMM yyyy")
                            End If
                        End With

                    Case 6  'Text - list value
                        sData = CType(dgControl.FindControl("ddllv"), DropDownList).SelectedValue
                    Case Else ' text (numerical and alphanumeric uppercase, no special chars element)
                        sData = Trim(CType(dgControl.FindControl("txtTxt"), TextBox).Text)
                        Select Case iFldType
                            Case 2  'Number
                                ' A blank value is accepted for numbers and currency, so the
                                ' stored value can be cleared.
                                bDataValid = IsNumeric(sData) Or sData = ""
                            Case 3   'Currency
                                bDataValid = IsNumeric(sData) Or sData = ""
                                If IsNumeric(sData) Then
                                    ' Currency is stored in display form; for example "1234.5" is
                                    ' saved as "$1,234.50".
                                    sData = Format(NZDec(sData, 0), "$#,##0.00")
                                End If
                            Case 5  'NRIC/FIN
                                ' NRIC/FIN values must pass CheckID. Accepted values lose
                                ' backslashes, forward slashes, asterisks and whitespace and are
                                ' upper-cased; for example "ab 12/3*" becomes "AB123".
                                bDataValid = CheckID(sData)
                                If bDataValid Then
                                    ' make uppercase and remove embedded slashes, stars and spaces
                                    sData = UCase(Regex.Replace(sData, "[\\\/\*]|\s", ""))
                                End If
                        End Select
                End Select

                If bDataValid Then
                    iReturnCode = UpdateRoleData(NZInt(ViewState!RID, 0), sFldName, sData, lblError.Text)

                    If iReturnCode = 0 Then
                        ' Update Failed so add to the failed field counter
                        iInvalidDataCount += 1
                    End If
                Else
                    iInvalidDataCount += 1
                    ' The expected type named is Numeric for 2, Currency for 3 and NRIC/FIN
                    ' otherwise. Only type 5 can fail in the other case.
                    lblError.Text &= "Invalid " & sFldName & " Data Type(" & _
                        IIf(iFldType = 2, "Numeric", _
                        IIf(iFldType = 3, "Currency", "NRIC/FIN")) _
                        & " expected).<br>"
                End If
            End If

        Next

        ' Items.Count includes header and read-only rows, which are never counted. So when such
        ' rows exist the reload always happens and replaces typed input with stored values.
        If iInvalidDataCount <> dgField.Items.Count Then
            LoadField(NZInt(ViewState!RID, 0))
        End If
    End Sub

    ''' <summary>
    ''' Each remove link calls the client function RemoveRoleTag with the row's data key encoded as
    ''' Base64 of its UTF-8 bytes. Quotes or other characters in a tag name therefore cannot break
    ''' the script string, and _RemoveRoleCustom decodes it back.
    ''' </summary>
    Private Sub dgTag_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgTag.ItemDataBound

        If e.Item.ItemType = ListItemType.AlternatingItem _
            Or e.Item.ItemType = ListItemType.Item Then
            Dim btnDelete As ConfirmationLinkButton = CType(e.Item.FindControl("btnDelete"), ConfirmationLinkButton)
            btnDelete.ClientSideFuncCall = "RemoveRoleTag('" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""))) & "')"
        End If
    End Sub

    ''' <summary>
    ''' Runs when the attachment info changes. A value of -1 is ignored. Otherwise the info ID is
    ''' saved on the role and the knowledge-base entry is renamed after the role, with its files
    ''' listed in the body.
    ''' </summary>
    Private Sub qafFiles_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafFiles.OnInfoIDChange
        If qafFiles.InfoID = -1 Then Exit Sub

        Dim sSQL As String = ""
        Dim iReturnCode As Integer
        Dim oData As New DataTable
        Dim sFileStr As String = ""
        Dim dr As DataRow
        Dim sRoleName As String

        iReturnCode = UpdateRoleContact2(CInt(ViewState!RID), , , , , , , , , , , , , , , , , CStr(qafFiles.InfoID), lblError.Text)
        If iReturnCode > 0 Then

            With oData
                iKnowledgeBase.KBAPI.GetNuggetFilesDT(qafFiles.InfoID, oData, "")
                For Each dr In .Rows
                    ' Builds ", name (details)" for each file, with the details part only when
                    ' non-blank.
                    sFileStr &= ", " & dr("FileName")
                    If Len(NZStr(dr("Details"), "")) > 0 Then
                        sFileStr &= " (" & NZStr(dr("Details"), "") & ")"
                    End If
                Next
            End With

            'get role name:
            sSQL = "SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (Personal)' FROM vwCtcPRoles WHERE RoleID = " & ViewState!RID
            sRoleName = NZStr(ExecSQLScalar(sSQL, 240, False, ""))

            ' Mid from position 3 drops the leading ", " and keeps at most 1500 characters. For
            ' example ", a.pdf (scan), b.doc" becomes "a.pdf (scan), b.doc".
            iKnowledgeBase.KBAPI.UpdateNugget(qafFiles.InfoID, "Files for " & sRoleName, sRoleName, Mid(sFileStr, 3, 1500), lblError.Text)
        End If
    End Sub

    ''' <summary>
    ''' Adds the tag chosen in grouproles. A name already shown in the grid makes it return early,
    ''' leaving the text in the box. Otherwise the tag is appended with its shown name in TagName
    ''' and its real name in FullTagName, and AddRoleTags is called for every grid row, not just the
    ''' new one.
    ''' </summary>
    Private Sub btnsaveroles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsaveroles.Click
        'in current community manager masked tag then must show mask tag to the user as tag name
        'need to find the unmasked tag (real tag) to save into the database
        If Len(grouproles.Text) > 0 Then
            Dim dr As DataRow
            Dim sError As String = ""

            ' Uses the table saved by LoadTag, so the duplicate check compares against the names
            ' as displayed, which may be masks.
            dtTag = CType(ViewState.Item("dttag"), DataTable)
            For Each dr In dtTag.Rows
                If NZStr(dr.Item("TagName"), "") = grouproles.Text Then
                    Return
                End If
            Next

            dr = dtTag.NewRow()
            dr!TagName = grouproles.Text
            dr!FullTagName = grouproles.Tagnames
            dtTag.Rows.Add(dr)

            dgTag.DataSource = dtTag
            dgTag.DataBind()

            'to search all for extra added tags and store in database
            For Each repItem As DataGridItem In dgTag.Items
                ' Each row's data key is passed to AddRoleTags, and failures are collected for one
                ' alert.
                If AddRoleTags(NZInt(ViewState!RID, 0), NZStr(dgTag.DataKeys(repItem.ItemIndex), "")) <= 0 Then
                    ' The row's shown name is escaped with ScriptQuotes and rows are joined with a
                    ' literal "\n", which the JavaScript alert shows as line breaks.
                    sError &= IIf(sError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(repItem.Cells(0).Text, "")) & "\' contact group."
                End If
            Next

            dgTag.Visible = True

            If sError <> "" Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "tagerror", "<script>alert('" & sError & "');</script>")
                ' After any failure the grid is reloaded from the database, so tags that were not
                ' stored disappear from the list.
                LoadTag(NZInt(ViewState!RID, 0))
            End If
        End If

        grouproles.Text = ""

    End Sub

#Region "Auto Fill"
    ''' <summary>
    ''' When no country is chosen (the blank prompt value), Singapore is assigned before the
    ''' postal-code lookup fills the address lines. The postal box is then given the same change
    ''' flag as the other inputs, and focus moves to the second address line.
    ''' </summary>
    Private Sub txtPostalCode_TextChanged(sender As Object, e As System.EventArgs) Handles txtPostalCode.TextChanged
        'redefine index so that the the postal code function can auto filled 
        If ddlCountry.SelectedValue = vbNullString Then
            ddlCountry.SelectedValue = "Singapore"
        End If
        GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, txtPostalCode.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, "")
        txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
        txtAddrP2.Focus()
    End Sub

#End Region

End Class

Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports System.Text.RegularExpressions
Imports IGWebAppSecure
Imports iKnowledgeBase

''' <summary>
''' Shows and edits one contact's role records: address, phones, email and websites, plus the custom
''' fields, tags and attached files of the selected role. The selected role id lives in
''' ViewState("RID") across postbacks. -1 means a new organisation is being entered, and a positive
''' value is an existing role.
''' </summary>
Public Class ORoleDetails2
    Inherits Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Re-read from the PID query-string value on every request rather than kept in ViewState, so
    ''' every handler uses the same contact.
    ''' </summary>
    Private PersonID As Integer
    ''' <summary>
    ''' The tag rows bound to dgTag. The same table is kept in ViewState("dttag") so the tag add and
    ''' delete handlers can change the grid without querying again.
    ''' </summary>
    Private dtTag As New DataTable

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on each request so an error from an earlier postback does not stay on screen;
        ' the handlers below append to it through their error arguments.
        lblError.Text = ""
        PersonID = NZInt(Request.QueryString("PID"), 0)
        If Not IsPostBack Then
            ' The view check runs only on first load. On failure the script alerts the user and
            ' closes the top window, and Exit Sub leaves Page_Load before any data is loaded.
            If Not CanAccessPerson(NZInt(Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If
            ' Edit permission is computed once and cached. LoadOrg, EnableRoleControls and the
            ' attachment setup all read this flag instead of checking again.
            ViewState("CanEdit") = CanAccessPerson(NZInt(Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.Edit)
            ' Tel, CIID and RID are copied into ViewState so later code can change or clear them
            ' on its own. DoUpdateContactInfo removes CIID and Tel, and LoadOrg and the save
            ' handlers overwrite RID.
            ViewState("Tel") = Request.QueryString("Tel")
            ViewState("CIID") = Request.QueryString("CIID")
            ViewState("RID") = Request.QueryString("RID")
            ' Stores an empty table so ViewState("dttag") exists even before LoadTag first runs.
            ViewState("dttag") = dtTag
            ' Each edit marks the hidden hHaveChanged flag. The address parts also call the page's
            ' ChangeAddress script.
            txtAddrP1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtAddrP2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtAddrP3.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtAddrP4.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' Mobile edits also set hMobileChange, which the insert and update paths require
            ' before copying the mobile number to the login record.
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")
            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtDesignation.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtDepartment.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' Organisation edits also set hOrgChanged, so after a save DoUpdateRole reloads the
            ' dropdown to show the new name.
            txtOrganisation.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hOrgChanged').value=1;")
            ' With unsaved changes and a confirmed prompt, the chosen role id goes into hRoleID
            ' and btnSave is clicked; returning false stops the plain change. The save handlers
            ' then switch to hRoleID, and the SelectedIndexChanged handlers skip while it is
            ' non-empty.
            ddlOrganisations.Attributes.Add("onChange", "if (document.getElementById('hHaveChanged').value == 1) {if (confirm('Changes have been made.\nDo you wish to save?')) {document.getElementById('hRoleID').value = this.options[this.selectedIndex].value;document.getElementById('btnSave').click();return false;}}")
            ddlOrgTypes.Attributes.Add("onChange", "if (document.getElementById('hHaveChanged').value == 1) {if (confirm('Changes have been made.\nDo you wish to save?')) {document.getElementById('hRoleID').value = this.options[this.selectedIndex].value;document.getElementById('btnSave').click();return false;}}")
            btnSave.Attributes.Add("onClick", "closing=0;")
            ' The country list is filled only on first load, with a "-- Select --" item whose
            ' value is empty.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
        End If

        ' hRefresh is a signal set from client script or other windows. 3 reloads everything, 1
        ' reloads the fields, and 2 reloads fields and tags. It is reset to 0 first so the next
        ' postback does not repeat the reload. On any other postback only MaintainFields runs.
        If Not IsPostBack Or hRefresh.Value = 3 Then
            hRefresh.Value = 0
            LoadOrg()
            LoadData(PersonID, NZInt(ViewState("RID"), 0))
        ElseIf hRefresh.Value = 1 Then
            hRefresh.Value = 0
            LoadField(NZInt(ViewState("RID"), 0))
        ElseIf hRefresh.Value = 2 Then
            hRefresh.Value = 0
            LoadField(NZInt(ViewState("RID"), 0))
            LoadTag(NZInt(ViewState("RID"), 0))
        Else
            MaintainFields()
        End If

        ' Makes the page emit the postback script so client script can trigger btnSave with
        ' click().
        Page.ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString())
    End Sub

    ''' <summary>
    ''' Entity type "O" lists the person's role rows by OrgType; any other type lists them by
    ''' Organisation. Either way only rows with a non-empty value in that column appear. RID is then
    ''' read back from the dropdown, so later code uses the dropdown's actual selection rather than
    ''' the raw query-string value.
    ''' </summary>
    Private Sub LoadOrg()
        Dim strEntity As String = GetEntityType(PersonID)

        If strEntity = "O" Then
            PersonOrg.Visible = False
            OrgType.Visible = True
            ddlOrgTypes.SQLString = "SELECT RoleID, OrgType FROM tblCtcRoles WHERE LEN(ISNULL(OrgType,'')) > 0 AND PersonID = " & CStr(PersonID)
            ddlOrgTypes.ConnectionString = ConnStr
            ddlOrgTypes.Populate(False, "", "")
            draraVel.AssignDDLValue(ViewState("RID"), ddlOrgTypes, False, "", 0, True)
            ViewState("RID") = ddlOrgTypes.SelectedValue
        Else
            PersonOrg.Visible = True
            OrgType.Visible = False
            ddlOrganisations.SQLString = "SELECT RoleID, Organisation FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,'')) > 0 AND PersonID = " & CStr(PersonID)
            ddlOrganisations.ConnectionString = ConnStr
            ddlOrganisations.Populate(False, "", "")
            ' The "-- Add New Organisation --" item with value -1 exists only for editors.
            ' Choosing it makes RID -1, which LoadData shows as a blank form and btnSave_Click
            ' turns into an insert.
            If ViewState("CanEdit") Then
                ddlOrganisations.Items.Add(New ListItem("-- Add New Organisation --", "-1"))
            End If
            draraVel.AssignDDLValue(ViewState("RID"), ddlOrganisations, False, "", 0, True)
            ViewState("RID") = ddlOrganisations.SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Fields, tags and their buttons appear only for a positive role id, so new-role mode (-1) or
    ''' no selection (0) cannot attach data to a role that does not exist. 0 still takes the first
    ''' branch and loads role 0.
    ''' </summary>
    Private Sub LoadData(iPersonID As Integer, iRoleID As Integer)
        rbnAddField.URL = "NewField.aspx?RoleID=" & CStr(iRoleID)

        pnField.Visible = iRoleID > 0
        btnsaveroles.Visible = iRoleID > 0
        grouproles.Visible = iRoleID > 0
        lblContactGroups.Visible = iRoleID > 0

        If iRoleID <> -1 Then
            LoadRoles(iPersonID, iRoleID)
            LoadField(iRoleID)
            LoadTag(iRoleID)
            EnableRoleControls()
        Else
            LoadRoles(iPersonID)
        End If

    End Sub

    ''' <summary>
    ''' The default of -1 means new-role mode and blanks the form. For non-"O" entities the delete
    ''' button is hidden in that mode.
    ''' </summary>
    Private Sub LoadRoles(iPersonID As Integer, Optional iRoleID As Integer = -1)
        Dim strCountry As String = ""
        Dim strLID As String = ""

        If GetEntityType(PersonID) <> "O" Then btnDeleteRole.Visible = Not (iRoleID = -1)

        If iRoleID <> -1 Then
            Dim strInfoID As String
            Dim strCreatedBy As String = ""
            Dim strCreatedDate As String = ""
            Dim strModifiedBy As String = ""
            Dim strModifiedDate As String = ""
            strInfoID = ""

            ' Loads the stored role into the form. The text-box Text properties and the local
            ' strings fill the argument positions that receive the values; country, login id,
            ' audit data and info id come back in the locals.
            Call GetRoleDetails2(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strLID, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, Nothing, txtCity.Text, txtState.Text, strCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, strCreatedBy, strCreatedDate, strModifiedBy, strModifiedDate, strInfoID, Nothing)

            ' Only a positive info id is given to the attachment control.
            If NZInt(strInfoID, 0) > 0 Then qafFiles.InfoID = NZInt(strInfoID, 0)
            ' If the modified date is a valid date, the line reads "Modified by … dtd <modified
            ' date>"; otherwise it reads "Created by … dtd <created date>". The name comes from
            ' ModifiedBy whenever that is numeric, whatever the date. Example: ModifiedDate "",
            ' ModifiedBy "", CreatedBy "12" gives "Created by <name of login 12> dtd <created
            ' date>".
            hChangeLog.Value = IIf(IsDate(strModifiedDate), "Modifi", "Creat") & "ed by " & Main.GetDisplayName(IIf(IsNumeric(strModifiedBy), NZInt(strModifiedBy, 0), NZInt(strCreatedBy, 0))) & " dtd " & IIf(IsDate(strModifiedDate), strModifiedDate, strCreatedDate)
            ' The login id linked to this role, used by the insert and update paths to copy a
            ' changed mobile number to that login.
            ViewState("LID") = NZInt(strLID, 0)
            AssignDDLValue(strCountry, ddlCountry, True, "", 0, True)
            lblOrg.Visible = Len(txtOrganisation.Text) > 0
            btnDeleteRole.ConfirmationMessage = "Are you sure you want to delete '" & txtOrganisation.Text & "' from this contact details?"

            ' The files row is shown only for an existing role; new-role mode hides it and
            ' shortens the section title.
            trFiles.Style.Clear()
            spnEWF.Text = "Email / Web / Files"

            ibnQuickSMS.URL = "QuickSMS.aspx?RID=" & CStr(iRoleID)
            ' The quick SMS button appears only when a mobile number exists after trimming.
            ibnQuickSMS.Visible = Len(Trim(txtMobile.Text)) > 0
            CType(ibnQuickSMS, System.Web.UI.WebControls.Image).ImageUrl = Session("SkinPath") & "/images/draraVel/phone.gif"
        Else
            hChangeLog.Value = "Enter new organisation details here"
            txtOrganisation.Text = ""
            txtDesignation.Text = ""
            txtDepartment.Text = ""

            txtAddrP1.Text = ""
            txtAddrP2.Text = ""
            txtAddrP3.Text = ""
            txtAddrP4.Text = ""
            txtCity.Text = ""
            txtState.Text = ""
            txtPostalCode.Text = ""

            txtTel1.Text = ""
            txtTel2.Text = ""
            txtFax.Text = ""
            txtMobile.Text = ""
            txtEmail1.Text = ""
            txtEmail2.Text = ""
            txtWebsite1.Text = ""
            txtWebsite2.Text = ""

            trFiles.Style.Add("display", "none")
            spnEWF.Text = "Email / Web"
        End If

        ' A telephone number passed in the query string goes into the first empty slot in the
        ' order Tel1, Tel2, Mobile, Fax. Example: Tel1 filled and Tel2 empty puts it in Tel2. If
        ' all four are filled nothing is placed, but the form is still marked as changed.
        If ViewState("Tel") <> "" Then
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

    ''' <summary>
    ''' Applies the cached edit permission to the contact inputs and the save, revert and delete
    ''' buttons. Attachments become fully accessible with a "Manage" label or view-only with a
    ''' "View" label.
    ''' </summary>
    Private Sub EnableRoleControls()
        txtDesignation.Enabled = ViewState("CanEdit")
        txtDepartment.Enabled = ViewState("CanEdit")
        txtAddrP1.Enabled = ViewState("CanEdit")
        txtAddrP2.Enabled = ViewState("CanEdit")
        txtAddrP3.Enabled = ViewState("CanEdit")
        txtAddrP4.Enabled = ViewState("CanEdit")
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
        qafFiles.AttachmentAccess = IIf(ViewState("CanEdit"), QuickAttachFile.AttAccess.All, QuickAttachFile.AttAccess.ViewOnly)
        qafFiles.Text = IIf(ViewState("CanEdit"), "Manage", "View")
        btnRevert.Visible = ViewState("CanEdit")
        btnSave.Visible = ViewState("CanEdit")
        btnDeleteRole.Visible = ViewState("CanEdit")
    End Sub

    Private Sub LoadField(iRoleID As Integer)
        ' The inner join on the permission-4 security row keeps only fields that have a matching
        ' row for the current login. The outer join on permission 2 makes CanEdit the field name
        ' where such a row exists, and '' otherwise. Ordering by the backslash position,
        ' descending, puts categorised names like "Cat\Field" before plain ones, and sorting by
        ' name keeps each category together.
        Dim strSQL As String = "SELECT CHARINDEX('\',RD.FieldName) AS SlashPos, RD.FieldName, RD.FieldData, FN.FieldType, ISNULL(FNSE.FieldName,'') AS CanEdit, RD.FieldName AS FullFieldName" _
                & " FROM tblCtcRoleData RD INNER JOIN tblCtcFieldNames FN ON RD.FieldName = FN.FieldName" _
                & " INNER JOIN tblCtcFieldNamesSecurity FNSV ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = " & 4 _
                & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "FNSV.Target") _
                & " LEFT OUTER JOIN tblCtcFieldNamesSecurity FNSE ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = " & 2 _
                & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "FNSE.Target") _
                & " WHERE RoleID = " & CStr(iRoleID) _
                & " ORDER BY CHARINDEX('\',RD.FieldName) DESC, RD.FieldName"
        Dim dt As New DataTable
        Dim dr As DataRow

        ' The loop body runs before its test, so it is entered only when the query reports a
        ' positive result.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Dim i As Integer
            Dim strHeader As String = ""
            Dim iSlash As Integer

            i = 0
            ' Inserts a header row before each new category and strips the category prefix from
            ' its fields. Example: "Contact\Fax", "Contact\Phone", "Notes" become "Contact",
            ' "Fax", "Phone", "Uncategorised", "Notes". The loop bound is re-read each pass, so
            ' inserted rows are counted.
            Do
                ' With holds the original DataRow object, so after a header is inserted at index i
                ' the edits still apply to that row, now at i+1.
                With dt.Rows(i)
                    iSlash = NZInt(.Item("SlashPos"), 0)
                    ' A backslash at position 1 (an empty category) does not count as a category,
                    ' so that row is handled like an uncategorised one.
                    If iSlash > 1 Then
                        If strHeader <> Left(NZStr(.Item("FieldName"), ""), iSlash - 1) Then
                            strHeader = Left(NZStr(.Item("FieldName"), ""), iSlash - 1)
                            dr = dt.NewRow
                            dr("FieldName") = strHeader
                            ' Header rows are marked by SlashPos -1 and FieldType 0 with empty
                            ' CanEdit and FullFieldName. They bind through the default text case
                            ' with no data.
                            dr("SlashPos") = -1
                            dr("FieldType") = 0
                            dr("CanEdit") = ""
                            dr("FullFieldName") = ""
                            dt.Rows.InsertAt(dr, i)
                            dr = Nothing
                            i += 1
                        End If
                        .BeginEdit()
                        .Item("FieldName") = Mid(NZStr(.Item("FieldName"), ""), iSlash + 1)
                        .EndEdit()
                        .AcceptChanges()
                    ElseIf strHeader <> "" Then
                        strHeader = ""
                        dr = dt.NewRow
                        dr("FieldName") = "Uncategorised"
                        dr("SlashPos") = -1
                        dr("FieldType") = 0
                        dr("CanEdit") = ""
                        dr("FullFieldName") = ""
                        dt.Rows.InsertAt(dr, i)
                        dr = Nothing
                        i += 1
                    End If
                End With
                i += 1
            Loop While i < dt.Rows.Count
        End If

        dgField.DataSource = dt
        dgField.DataBind()
        ' The grid is bound even when empty, so stale rows are cleared, and it is hidden when
        ' there are no rows.
        dgField.Visible = dt.Rows.Count <> 0
    End Sub

    Private Sub LoadTag(iRoleID As Integer)
        dtTag = Nothing
        Dim strSQL As String
        ' When the TagNameMask lookup is true, tags are shown by their masked name where the mask
        ' view has one. FullTagName always keeps the real name for deletes and inserts.
        Dim bMaskRoleTagName As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)

        If bMaskRoleTagName Then
            strSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(Main.GetCurrentLoginID(), 0) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            strSQL = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(Main.GetCurrentLoginID(), 0) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        ' dtTag was set to Nothing just before, so this call must supply the table; the Rows.Count
        ' below relies on it.
        ExecSQLDR(strSQL, dtTag, 240, False, "")
        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = dtTag.Rows.Count <> 0

        'Store TagName in ViewState
        ViewState("dttag") = dtTag
    End Sub

    ''' <summary>
    ''' On an ordinary postback the field grid is not rebound, so the date picker's visibility is
    ''' recomputed. The first "=" assigns and the rest compare, so the picker shows only when the
    ''' text box, dropdown and label are all hidden.
    ''' </summary>
    Private Sub MaintainFields()
        For Each dgf As DataGridItem In dgField.Items
            Dim rdp As RadDatePicker = dgf.FindControl("txtDte")
            rdp.Visible = dgf.FindControl("txtTxt").Visible = False And dgf.FindControl("ddllv").Visible = False And dgf.FindControl("lblData").Visible = False
        Next
    End Sub

    Private Sub dgField_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim dv As Object = e.Item.DataItem
            Dim lbl As Label
            ' The Header case sets FieldCanEdit to False before any item binds, so Not never sees
            ' Nothing here. Any row with a non-empty CanEdit turns the flag on.
            If Len(NZStr(dv("CanEdit"), "")) > 0 And Not ViewState("FieldCanEdit") Then ViewState("FieldCanEdit") = True
            lbl = e.Item.FindControl("lblData")
            ' Type 1 is a date shown as "d MMM yyyy", and a non-date value leaves both controls
            ' empty. Types 2 and 3 are numeric and currency, where empty data becomes 0. Type 6 is
            ' a pick list.
            Select Case NZInt(e.Item.DataItem("FieldType"), 0)
                Case 1
                    Dim dte As RadDatePicker = e.Item.FindControl("txtDte")
                    If IsDate(e.Item.DataItem("FieldData")) Then
                        dte.SelectedDate = CDate(e.Item.DataItem("FieldData"))
                        lbl.Text = Format(dte.SelectedDate, "d MMM yyyy")
                    End If
                Case 2
                    Dim txt As TextBox = e.Item.FindControl("txtTxt")
                    txt.CssClass = "RightAlignText"
                    txt.Text = NZDec(e.Item.DataItem("FieldData"), 0)
                    lbl.CssClass = "RightAlignText"
                    lbl.Text = txt.Text
                Case 3
                    Dim txt As TextBox = e.Item.FindControl("txtTxt")
                    txt.CssClass = "RightAlignText"
                    txt.Text = Format(NZDec(e.Item.DataItem("FieldData"), 0), "Currency")
                    lbl.CssClass = "RightAlignText"
                    lbl.Text = txt.Text
                Case 6
                    Dim ddl As DropDownList = e.Item.FindControl("ddllv")
                    ' The allowed values are a pipe-separated list; a blank "-- Select --" item is
                    ' put first so an empty stored value can be selected.
                    ddl.DataSource = Split(GetFieldValueList(ConnStr, NZStr(e.Item.DataItem("FullFieldName"), "")), "|")
                    ddl.DataBind()
                    ddl.Items.Insert(0, New ListItem("-- Select --", ""))
                    AssignDDLValue(NZStr(e.Item.DataItem("FieldData"), ""), ddl, True, "", 1, True)
                    lbl.Text = ddl.SelectedItem.Text
                Case Else
                    ' Other types, including the inserted header rows, show plain text,
                    ' right-aligned when it is numeric.
                    Dim txt As TextBox = e.Item.FindControl("txtTxt")
                    txt.Text = NZStr(e.Item.DataItem("FieldData"), "")
                    If IsNumeric(txt.Text) Then
                        txt.CssClass = "RightAlignText"
                        lbl.CssClass = "RightAlignText"
                    End If
                    lbl.Text = txt.Text
            End Select
        ElseIf e.Item.ItemType = ListItemType.Header Then
            ' DataGrid binds the header, then the items, then the footer. So the footer shows the
            ' field save and revert buttons only if at least one bound row was editable. It then
            ' drops the flag from ViewState.
            ViewState("FieldCanEdit") = False
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            btnFieldRevert.Visible = ViewState("FieldCanEdit")
            btnFieldSave.Visible = ViewState("FieldCanEdit")
            ViewState.Remove("FieldCanEdit")
        End If
    End Sub

    Private Sub dgField_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgField.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' The grid's data key identifies the field to delete for the current role; the
                ' grid is reloaded only when a row was removed.
                Dim iCount As Integer = DeleteRoleData(NZInt(ViewState("RID"), 0), NZStr(dgField.DataKeys(e.Item.ItemIndex), ""), lblError.Text)
                If iCount > 0 Then LoadField(NZInt(ViewState("RID"), 0))
        End Select
    End Sub

#Region "Roles"

    Private Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Validators run first. An insert happens only while RID is -1; otherwise the current role
        ' is updated.
        Page.Validate()
        If Not Page.IsValid Then Exit Sub
        If NZInt(ViewState("RID"), 0) = -1 Then
            DoInsertRole()
        Else
            DoUpdateRole()
        End If
        ' After an insert RID holds the new role id, so the pending contact info is linked to that
        ' role.
        If ViewState("CIID") <> "" Then DoUpdateContactInfo(NZInt(ViewState("RID"), 0))
        hHaveChanged.Value = 0
        ' A pending script from hScript is emitted once and then cleared.
        If hScript.Value <> "" Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            hScript.Value = ""
        End If
    End Sub

    Private Sub DoUpdateContactInfo(iRoleID As Integer)
        ' The CIID value saved on first load is linked to the role. All four middle arguments are
        ' Nothing.
        Dim iCount As Integer = UpdateContactInfo2(ViewState("CIID"), iRoleID, _
                        Nothing, Nothing, Nothing, Nothing, lblError.Text)
        If iCount > 0 Then
            ' On success the opener window is told to refresh by setting its hRefresh to 1 and
            ' submitting its form. CIID and Tel are then removed so the link and the telephone
            ' prefill are not repeated.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")
            ViewState.Remove("CIID")
            ViewState.Remove("Tel")
        End If
    End Sub

    Private Sub DoInsertRole()
        ' New roles are created only for non-"O" entities, and the organisation name is required.
        If GetEntityType(PersonID) <> "O" Then
            Dim iCount As Integer

            If Len(Trim(txtOrganisation.Text)) = 0 Then
                lblError.Text = "Organisation is required"
                Exit Sub
            End If

            ' A positive result is the new role id; it becomes RID below.
            iCount = CreateRoleContact3(PersonID, Trim(txtOrganisation.Text), Trim(txtDesignation.Text), Trim(txtDepartment.Text), Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), Nothing, lblError.Text)
            If iCount > 0 Then
                ' The mobile number is copied to the login record only when it is non-empty, a
                ' login id is known and the client marked the mobile as changed. The change flag
                ' is cleared only after a successful update.
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If Not Main.UpdateUser(ViewState("LID"), txtMobile.Text) Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                ViewState("RID") = iCount

                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('New organisation record added successfully.');</script>")

                ' Reloads the list so the new organisation appears. If the user switched roles
                ' with unsaved changes, it then moves to that role. Example: adding from RID -1
                ' creates role 90, but hRoleID 57 makes RID 57, and role 57 is shown.
                LoadOrg()
                If hRoleID.Value <> "" Then
                    draraVel.AssignDDLValue(hRoleID.Value, ddlOrganisations, False, "", 0, True)
                    ViewState("RID") = ddlOrganisations.SelectedValue
                    hRoleID.Value = ""
                End If
                LoadData(PersonID, NZInt(ViewState("RID"), 0))
            End If
        End If
    End Sub

    Private Sub DoUpdateRole()
        Dim iCount As Integer
        Dim strChangeMsg As String
        Dim iOrgCount As Integer
        Dim strOrgChangeMsg As String

        Dim strEntity As String = GetEntityType(PersonID)

        ' For "O" entities the organisation, designation and department arguments are Nothing, so
        ' only address and contact data change. The other branch saves those three text boxes as
        ' well.
        If strEntity = "O" Then
            iCount = iCtcEntity.UpdateEntityRoleContact(NZInt(ViewState("RID"), 0), Nothing, Nothing, Nothing, Nothing, Nothing, Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), lblError.Text)
            If iCount > 0 Then
                strOrgChangeMsg = ""
                ' When "update all" is ticked, the role's address is copied to other records, and
                ' the count goes into the success alert. Example: 1 gives "1 other address updated
                ' successfully."; 3 gives "3 other addresses …".
                If cbxUpdateAll.Checked Then
                    cbxUpdateAll.Checked = False
                    iOrgCount = draraVel.SyncOrganisationAddress(NZInt(ViewState("RID"), 0), lblError.Text)
                    strOrgChangeMsg = iOrgCount & " other address" & IIf(iOrgCount > 1, "es", "") & " updated successfully."
                End If
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If Not Main.UpdateUser(ViewState("LID"), txtMobile.Text) Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & IIf(Len(strOrgChangeMsg) > 0, "\n" & strOrgChangeMsg, "") & "');</script>")

                ' The list is reloaded only when the organisation text changed, so the dropdown
                ' shows the new name.
                If hOrgChanged.Value = 1 Then
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If
                ' A pending switch from the dropdown prompt selects the new role and reloads all
                ' its data. Otherwise only the form is refreshed, for example the change-log line,
                ' and the field and tag grids are kept.
                If hRoleID.Value <> "" Then
                    draraVel.AssignDDLValue(hRoleID.Value, ddlOrgTypes, False, "", 0, True)
                    hRoleID.Value = ""
                    ViewState("RID") = ddlOrgTypes.SelectedValue
                    LoadData(PersonID, NZInt(ViewState("RID"), 0))
                Else
                    LoadRoles(PersonID, NZInt(ViewState("RID"), 0))
                End If
            End If
        Else
            iCount = iCtcEntity.UpdateEntityRoleContact(NZInt(ViewState("RID"), 0), Nothing, Trim(txtOrganisation.Text), Trim(txtDesignation.Text), Trim(txtDepartment.Text), Nothing, Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), Trim(txtAddrP4.Text), Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), lblError.Text)
            If iCount > 0 Then
                strChangeMsg = ""
                If cbxUpdateAll.Checked Then
                    cbxUpdateAll.Checked = False
                    iOrgCount = draraVel.SyncOrganisationAddress(NZInt(ViewState("RID"), 0), lblError.Text)
                    strChangeMsg = iOrgCount & " other address" & IIf(iOrgCount > 1, "es", "") & " updated successfully."
                End If
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If Not Main.UpdateUser(ViewState("LID"), txtMobile.Text) Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & IIf(Len(strChangeMsg) > 0, "\n" & strChangeMsg, "") & "');</script>")

                If hOrgChanged.Value = 1 Then
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If
                If hRoleID.Value <> "" Then
                    draraVel.AssignDDLValue(hRoleID.Value, ddlOrganisations, False, "", 0, True)
                    hRoleID.Value = ""
                    ViewState("RID") = ddlOrganisations.SelectedValue
                    LoadData(PersonID, NZInt(ViewState("RID"), 0))
                Else
                    LoadRoles(PersonID, NZInt(ViewState("RID"), 0))
                End If
            End If
        End If
    End Sub

    Private Sub btnFieldSave_Click(sender As Object, e As EventArgs) Handles btnFieldSave.Click
        Page.Validate()
        If Not Page.IsValid Then Exit Sub
        DoUpdateField()
    End Sub

    Private Sub btnFieldRevert_Click(sender As Object, e As EventArgs) Handles btnFieldRevert.Click
        LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub DoUpdateField()
        Dim strFieldData As String
        Dim strFieldName As String
        Dim iFieldType As Integer
        Dim iCount As Integer = 0
        Dim bAllValid As Boolean

        For Each dgi As DataGridItem In dgField.Items
            ' Only rows whose read-only label is hidden are in edit mode and get saved.
            If Not dgi.FindControl("lblData").Visible Then
                bAllValid = True
                strFieldData = ""
                ' The field type is read from the grid's fourth cell and the field name from the
                ' grid's data key.
                iFieldType = NZInt(dgi.Cells(3).Text, 0)
                strFieldName = NZStr(dgField.DataKeys(dgi.ItemIndex), "")
                Select Case iFieldType
                    Case 1
                        Dim dte As RadDatePicker = dgi.FindControl("txtDte")
                        ' An empty date picker saves an empty string, and a chosen date is stored
                        ' as "d MMM yyyy".
                        If Not dte.IsEmpty Then strFieldData = Format(dte.SelectedDate, "d MMM yyyy")
                    Case 6
                        Dim ddl As DropDownList = dgi.FindControl("ddllv")
                        strFieldData = ddl.SelectedValue
                    Case Else
                        strFieldData = Trim(CType(dgi.FindControl("txtTxt"), TextBox).Text)
                        Select Case iFieldType
                            Case 2
                                bAllValid = (IsNumeric(strFieldData) Or strFieldData = "")
                            Case 3
                                bAllValid = (IsNumeric(strFieldData) Or strFieldData = "")
                                ' Currency text is normalised before saving. Example: "1234.5"
                                ' becomes "$1,234.50". Blank is allowed and saved as "".
                                If IsNumeric(strFieldData) Then strFieldData = Format(NZDec(strFieldData, 0), "$#,##0.00")
                            Case 5
                                bAllValid = CheckID(strFieldData)
                                If bAllValid Then
                                    ' A valid type-5 value loses backslashes, slashes, asterisks
                                    ' and whitespace and is uppercased. Example: " s12/34 "
                                    ' becomes "S1234".
                                    strFieldData = UCase(System.Text.RegularExpressions.Regex.Replace(strFieldData, "[\\\/\*]|\s", ""))
                                End If
                        End Select
                End Select
                If bAllValid Then
                    ' A result of 0 from UpdateRoleData is counted as a failure.
                    If UpdateRoleData(NZInt(ViewState("RID"), 0), strFieldName, strFieldData, lblError.Text) = 0 Then
                        iCount += 1
                    End If
                Else
                    iCount += 1
                    ' Only types 2, 3 and 5 can be invalid, so the message names Numeric, Currency
                    ' or, for type 5, NRIC/FIN.
                    lblError.Text &= "Invalid " & strFieldName & " Data Type(" & IIf(iFieldType = 2, "Numeric", IIf(iFieldType = 3, "Currency", "NRIC/FIN")) & " expected).<br>"
                End If
            End If
        Next
        ' The grid is reloaded unless the failure count equals the number of grid rows, so when
        ' everything fails the user's entries stay on screen.
        If iCount <> dgField.Items.Count Then LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub btnDeleteRole_Click(sender As Object, e As EventArgs) Handles btnDeleteRole.Click
        ' On success RID is blanked, and LoadOrg then picks whatever the refreshed dropdown
        ' selects before the page reloads.
        Dim iCount As Integer = DeleteRoleContact(NZInt(ViewState("RID"), 0), lblError.Text)
        If iCount > 0 Then
            hHaveChanged.Value = 0
            ViewState("RID") = ""
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "success", "<script>alert('Record deleted successfully.');</script>")
            LoadOrg()
            LoadData(PersonID, NZInt(ViewState("RID"), 0))
        End If
    End Sub

    Private Sub qafFiles_OnChange(sender As Object, e As EventArgs) Handles qafFiles.OnInfoIDChange
        ' -1 from the attachment control is ignored.
        If qafFiles.InfoID = -1 Then Exit Sub
        ' Links the attachment info id to the role. Every other argument is Nothing.
        Dim iCount As Integer = UpdateRoleContact2(CInt(ViewState("RID")), _
                Nothing, Nothing, Nothing, Nothing, Nothing, _
                Nothing, Nothing, Nothing, Nothing, Nothing, _
                Nothing, Nothing, Nothing, Nothing, Nothing, _
                Nothing, qafFiles.InfoID, lblError.Text)
        If iCount > 0 Then
            Dim dt As DataTable = Nothing
            Dim dr As DataRow
            Dim strDet As String
            Dim strPerson As String
            ' Builds a summary such as ", a.pdf (Signed), b.doc". Mid from position 3 drops the
            ' leading ", " and keeps at most 1500 characters.
            Call KBAPI.GetNuggetFilesDT(qafFiles.InfoID, dt, "")
            strDet = ""
            For Each dr In dt.Rows
                strDet &= ", " & dr.Item("FileName")
                If Len(NZStr(dr.Item("Details"), "")) > 0 Then strDet &= " (" & NZStr(dr.Item("Details"), "") & ")"
            Next
            ' The title names the contact, cut to 37 characters plus "..." past 40, and the
            ' organisation, cut to 47 plus "..." past 50, or "Personal" when there is none.
            strPerson = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (' + CASE WHEN Organisation IS NULL THEN 'Personal' WHEN LEN(Organisation) > 50 THEN LEFT(Organisation,47) + '...' ELSE Organisation END + ')' FROM vwCtcPRoles WHERE RoleID = " & CInt(ViewState("RID")), 240, False, ""), "")

            KBAPI.UpdateNugget(qafFiles.InfoID, "Files for " & strPerson, strPerson, Mid(strDet, 3, 1500), lblError.Text)
        End If
    End Sub

#End Region

#Region "Tag"

    Private Sub txtRoleID_OnChange(sender As Object, e As EventArgs) Handles txtRoleID.OnChange
        Dim strCountry As String = ""
        ' Copies another role's address and contact details into the form but not its login id,
        ' audit data or files, and does not mark the form changed. A non-positive id reloads the
        ' page's own role and marks the form unchanged, which overrides any flag set by the
        ' telephone prefill.
        If txtRoleID.RoleID > 0 Then
            Call GetRoleDetails2(txtRoleID.RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, Nothing, txtCity.Text, txtState.Text, strCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            AssignDDLValue(strCountry, ddlCountry, True, "", 0, True)
        Else
            txtOrganisation.Text = ""
            txtDesignation.Text = ""
            txtDepartment.Text = ""
            txtAddrP1.Text = ""
            txtAddrP2.Text = ""
            txtAddrP3.Text = ""
            txtAddrP4.Text = ""
            txtCity.Text = ""
            txtState.Text = ""
            txtPostalCode.Text = ""
            txtTel1.Text = ""
            txtTel2.Text = ""
            txtFax.Text = ""
            txtMobile.Text = ""
            txtEmail1.Text = ""
            txtEmail2.Text = ""
            txtWebsite1.Text = ""
            txtWebsite2.Text = ""
            LoadRoles(PersonID, NZInt(ViewState("RID"), 0))
            hHaveChanged.Value = 0
        End If
    End Sub

    Private Sub ddlOrganisations_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlOrganisations.SelectedIndexChanged
        ' Skipped while hRoleID holds a value, because the save path then does the switch after
        ' saving. The selected value is converted to the integer role id.
        If hRoleID.Value = "" Then
            ViewState("RID") = ddlOrganisations.SelectedValue
            LoadData(PersonID, ddlOrganisations.SelectedValue)
        End If
    End Sub

    Private Sub ddlOrgTypes_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlOrgTypes.SelectedIndexChanged
        If hRoleID.Value = "" Then
            ViewState("RID") = ddlOrgTypes.SelectedValue
            LoadData(PersonID, ddlOrgTypes.SelectedValue)
        End If
    End Sub

    Private Sub dgTag_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' Deletes by the real tag name from the data key. The cached table row at the same
                ' index is then removed, which relies on grid items and table rows staying in the
                ' same order.
                Dim iCount As Integer = DeleteRoleTags2(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text, Nothing)
                If iCount > 0 Then
                    dtTag = ViewState("dttag")
                    dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                    dgTag.DataSource = dtTag
                    dgTag.DataBind()
                End If
        End Select
    End Sub

    Private Sub btnsaveroles_Click(sender As Object, e As EventArgs) Handles btnsaveroles.Click
        Dim dr As DataRow
        Dim strError As String
        Dim dgi As DataGridItem
        ' Does nothing for an empty entry. A duplicate display name exits silently and leaves the
        ' entry in the box.
        If Len(grouproles.Text) > 0 Then
            strError = ""

            ' The table comes back from ViewState as the same object, so rows added or removed
            ' here also change what is saved.
            dtTag = ViewState("dttag")

            'Check for existing contact group and return if duplicate
            For Each dr In dtTag.Rows
                If NZStr(dr.Item("TagName"), "") = grouproles.Text Then
                    Exit Sub
                End If
            Next

            dr = dtTag.NewRow
            dr("TagName") = grouproles.Text
            dr("FullTagName") = grouproles.Tagnames
            dtTag.Rows.Add(dr)

            dgTag.DataSource = dtTag
            dgTag.DataBind()

            Dim failed As New System.Collections.Generic.List(Of Integer)
            For Each dgi In dgTag.Items
                ' AddRoleTags is called for every row in the grid, including tags already loaded,
                ' and a result of 0 or less is recorded as a failure.
                If AddRoleTags(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(dgi.ItemIndex), ""), Nothing) <= 0 Then
                    ' The message is built for a JavaScript alert, with \n between entries and
                    ' quotes escaped as \'.
                    strError &= IIf(strError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgi.Cells(0).Text, "")) & "\' contact group."
                    failed.Add(dgi.ItemIndex)
                End If
            Next
            If strError <> "" Then
                ' Failed rows are removed from the highest index down so earlier removals do not
                ' shift later ones. Example: failures at 1 and 3 remove 3, then 1.
                For i As Integer = failed.Count - 1 To 0 Step -1
                    dtTag.Rows.RemoveAt(failed(i))
                Next
                dgTag.DataSource = dtTag
                dgTag.DataBind()
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "grouperror", "<script>alert('" & strError & "');</script>")
            End If

            dgTag.Visible = True
        End If
        grouproles.Text = ""
    End Sub

#End Region

    Private Sub txtPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPostalCode.TextChanged
        ' An empty selection, such as the "-- Select --" item whose value is empty, compares equal
        ' to Nothing here, so the country defaults to "Singapore" before the lookup.
        If ddlCountry.SelectedValue = Nothing Then
            ddlCountry.SelectedValue = "Singapore"
        End If
        Dim strCountry, strPostCode, strAddrP1, strAddrP2, strAddrP3, strAddrP4, strError As String

        strCountry = ddlCountry.SelectedValue()
        strPostCode = txtPostalCode.Text()
        strAddrP1 = txtAddrP1.Text()
        strAddrP2 = txtAddrP2.Text()
        strAddrP3 = txtAddrP3.Text()
        strAddrP4 = txtAddrP4.Text()
        strError = ""
        ' The current address lines are passed in and receive the address found for the country
        ' and postal code; the text boxes are then refreshed from them.
        GetAddressFromCountryPostalCode(strCountry, strPostCode, strAddrP1, strAddrP2, strAddrP3, strAddrP4, strError)
        txtAddrP4.Text() = strAddrP4
        txtAddrP3.Text() = strAddrP3
        txtAddrP2.Text() = strAddrP2
        txtAddrP1.Text() = strAddrP1
        ' The change handler is set again for the postal code so later edits still mark the form
        ' changed, and focus moves to the second address line.
        txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
        txtAddrP2.Focus()
    End Sub
End Class

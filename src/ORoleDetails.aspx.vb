Imports System.Web.UI.WebControls
Imports System.Text.RegularExpressions
Imports iKnowledgeBase

''' <summary>
''' Web page for one contact's role records. The contact comes from the PID query value, and the
''' role being shown or edited is kept in ViewState("RID"). The page uses an organisation layout or
''' a person layout depending on GetEntityType. Page_Load decides what to reload, and the Load*
''' methods fill the inputs, the custom field grid and the tag grid. The click handlers save through
''' the shared data helpers, then call the Load* methods again so the page shows the stored state.
''' </summary>
Public Class ORoleDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read from the PID query value on every request and never kept in ViewState; a missing or
    ''' non-numeric value gives 0.
    ''' </summary>
    Dim PersonID As Integer
    ''' <summary>
    ''' Tag rows shown in dgTag. Each request starts with a new empty table, so handlers that need
    ''' the current rows take them from ViewState("dttag"), which LoadTag refreshes after every
    ''' query.
    ''' </summary>
    Dim dtTag As New DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'Required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request before any control event handler, so the permission check and the
    ''' hRefresh dispatch below happen ahead of the save, delete and selection handlers.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load, Me.Load
        ' The label keeps its text across postbacks, so it is cleared here and each handler only
        ' shows errors from the current request.
        lblError.Text = ""
        PersonID = NZInt(Request.QueryString("PID"), 0)
        'Check for security
        If Not HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
            ' On a postback a registered block would only be emitted after the event handlers run,
            ' so the script is written straight out and Response.End stops the request before any
            ' handler can save or delete.
            If IsPostBack Then Response.Write("<script>alert('You do not have permission to view this record.');top.close();</script>") : Response.End()
            Exit Sub
        End If
        ' Re-evaluated on every request; LoadOrg, LoadRoles, EnableRoleControls and
        ' btnDeleteRole_Click all read this stored value instead of asking again.
        ViewState("CanEdit") = HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit)
        If Not IsPostBack Then
            ' Query values are captured once. RID changes later as the user switches or creates
            ' roles, and CIID and Tel are removed after a successful contact-info link, so later
            ' requests must not read them from the query string again.
            ViewState("Tel") = Request.QueryString("Tel")
            ViewState("CIID") = Request.QueryString("CIID")
            ViewState("RID") = Request.QueryString("RID")
            ViewState("dttag") = dtTag


            ' Any contact input sets hHaveChanged, so the page can offer to save before the role
            ' is switched. Address inputs also call ChangeAddress. The mobile input sets
            ' hMobileChange, which the save methods read before updating the login record. The
            ' organisation input sets hOrgChanged, which DoUpdateRole reads to reload the role
            ' list.
            txtAddress.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            ddlCountry.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;ChangeAddress();")
            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")
            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtDesignation.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtDepartment.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtOrganisation.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hOrgChanged').value=1;")
            ' With unsaved changes, the user is asked whether to save. If they agree, the chosen
            ' role ID goes into hRoleID, btnSave is clicked and the handler returns false. The
            ' save methods then switch to that role, and the SelectedIndexChanged handlers skip
            ' their own switch while hRoleID is set. Without unsaved changes, or if the user
            ' declines, this script does nothing more.
            ddlOrganisations.Attributes.Add("onChange", "if (document.getElementById('hHaveChanged').value == 1) {if (confirm('Changes have been made.\nDo you wish to save?')) {document.getElementById('hRoleID').value = this.options[this.selectedIndex].value;document.getElementById('btnSave').click();return false;}}")
            btnSave.Attributes.Add("onClick", "closing=0;")

            ' The country list is bound once, with a '-- Select --' first entry of empty value.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
        End If
        ' hRefresh is a hidden field that client script can set before submitting: 3 reloads
        ' everything, 1 reloads only the custom fields, and 2 reloads fields and tags. It is reset
        ' to 0 first so the next ordinary postback does not repeat the reload. An ordinary
        ' postback only fixes date picker visibility in the rebuilt field grid.
        If Not IsPostBack Or hRefresh.Value = 3 Then
            hRefresh.Value = 0
            Call LoadOrg()
            LoadData(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
        ElseIf hRefresh.Value = 1 Then
            hRefresh.Value = 0
            Call LoadField(NZInt(ViewState("RID"), 0))
        ElseIf hRefresh.Value = 2 Then
            hRefresh.Value = 0
            Call LoadField(NZInt(ViewState("RID"), 0))
            Call LoadTag(NZInt(ViewState("RID"), 0))
        Else
            MaintainFields()
        End If
        ' Makes sure the postback script for btnSave is emitted, which the ddlOrganisations client
        ' script relies on when it clicks btnSave.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)
    End Sub

    ''' <summary>
    ''' Binds the role selector and makes ViewState("RID") match it. Organisation entities ("O")
    ''' list their roles that have an OrgType. Other entities list roles that have an Organisation,
    ''' plus an add-new entry when editing is allowed. RID is then overwritten with whatever ended
    ''' up selected, so if the old RID is gone (for example after a delete) the page follows the
    ''' selector. An empty list leaves RID as "", which later reads as 0.
    ''' </summary>
    Private Sub LoadOrg()
        'Check if Person entity or Org Entity?
        Dim sEntity As String = GetEntityType(PersonID)
        If sEntity = "O" Then
            PersonOrg.Visible = False
            OrgType.Visible = True
            'Load types here
            ddlOrgTypes.SQLString = "SELECT RoleID, OrgType FROM tblCtcRoles WHERE LEN(ISNULL(OrgType,'')) > 0 AND PersonID = " & PersonID
            ddlOrgTypes.ConnectionString = ConnStr
            ddlOrgTypes.Populate(False, "", "")
            AssignDDLValue(ViewState("RID"), ddlOrgTypes, False, "", 0, True)
            ViewState("RID") = ddlOrgTypes.SelectedValue
        Else
            PersonOrg.Visible = True
            OrgType.Visible = False
            ddlOrganisations.SQLString = "SELECT RoleID, Organisation FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,'')) > 0 AND PersonID = " & PersonID
            ddlOrganisations.ConnectionString = ConnStr
            ddlOrganisations.Populate(False, "", "")

            ' The -1 value is the new-role marker: LoadData and LoadRoles blank the inputs for it,
            ' and btnSave_Click sends it to DoInsertRole.
            If CBool(ViewState("CanEdit")) Then ddlOrganisations.Items.Add(New ListItem("-- Add New Organisation --", "-1"))

            AssignDDLValue(ViewState("RID"), ddlOrganisations, False, "", 0, True)
            ViewState("RID") = ddlOrganisations.SelectedValue
        End If
    End Sub

    ''' <summary>
    ''' Shows a role on the page. The field and tag panels only appear for a positive role ID, so 0
    ''' (nothing selected) and -1 (new role) hide them. Any ID other than -1, including 0, takes the
    ''' full load path; -1 only blanks the contact inputs through LoadRoles.
    ''' </summary>
    Private Sub LoadData(ByVal iPersonID As Integer, ByVal iRoleID As Integer)
        ' The add-field popup is pointed at the role being shown.
        rbnAddField.URL = "NewField.aspx?RoleID=" & iRoleID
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
            LoadRoles(iPersonID, -1)
        End If
    End Sub

    ''' <summary>
    ''' Fills the contact inputs for one role, or blanks them for -1. For an existing role,
    ''' GetRoleDetails receives the inputs' Text properties and the local strings as arguments.
    ''' sCountry, sLoginID and sInfoID are read after the call, so it hands the role's values back
    ''' through them.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        Dim sCountry As String = ""
        Dim sLoginID As String = ""

        ' The delete button is only managed here for person entities; it shows for an existing
        ' role when the user may edit.
        If GetEntityType(PersonID) <> "O" Then btnDeleteRole.Visible = iRoleID <> -1 And CBool(ViewState("CanEdit"))

        If iRoleID <> -1 Then

            Dim sInfoID As String = ""
            Dim sCreatedBy As String = ""
            Dim sCreatedDate As String = ""
            Dim sStrSql As String
            Dim sModifiedBy As String = ""
            Dim sModifiedDate As String = ""
            GetRoleDetails(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sLoginID, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtAddress.Text, txtCity.Text, txtState.Text, sCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, sCreatedBy, sCreatedDate, sModifiedBy, sModifiedDate, sInfoID, Nothing)

            ' Only a positive attachment ID is given to the file control; otherwise the control
            ' keeps what it had.
            If NZInt(sInfoID, 0) > 0 Then qafFiles.InfoID = NZInt(sInfoID, 0)

            ' One batch finds the latest change across the role row, its tags and its custom data.
            ' @LastUpd starts at a fixed early date, and each SELECT only assigns when a row is
            ' newer than the current value. After the three statements it holds the newest time
            ' and its user. For example, if a tag was edited after the role row, the tag's time
            ' and editor win. When no login matches, 'n/a' is shown instead of a name.
            sStrSql = "DECLARE @LastUpd datetime, @LastUpdBy int, @LastUpdName nvarchar(200); SET @LastUpd='1 Jan 1950'; SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoles WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoleTags WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; SELECT TOP 1 @LastUpd=ISNULL(ModifiedDate, CreatedDate), @LastUpdBy=ISNULL(ModifiedBy, CreatedBy) FROM tblCtcRoleData WHERE RoleID=" & iRoleID & " AND ISNULL(ModifiedDate, CreatedDate)>@LastUpd ORDER BY ISNULL(ModifiedDate, CreatedDate) DESC; SELECT @LastUpdName=DispName FROM tblSecLogins WHERE LoginID=@LastUpdBy; SELECT N'Modified by ' + ISNULL(@LastUpdName,N'n/a') + N' dtd ' + CONVERT(nvarchar(20), @LastUpd, 113);"
            hChangeLog.Value = NZStr(ExecSQLScalar(sStrSql, 240, False, ""), "")

            ' Kept so the save methods can copy a changed mobile number to this login.
            ViewState("LID") = NZInt(sLoginID, 0)

            AssignDDLValue(sCountry, ddlCountry, True, "", 0, True)

            lblOrg.Visible = Len(txtOrganisation.Text) > 0
            btnDeleteRole.ConfirmationMessage = "Are you sure you want to delete '" & txtOrganisation.Text & "' from this contact details?"
            ' The files row and its heading are shown only for saved roles; the new-role branch
            ' below hides them because there is no role yet to attach files to.
            trFiles.Style.Clear()
            spnEWF.Text = "Email / Web / Files"

            ibnQuickSMS.URL = "QuickSMS.aspx?RID=" & iRoleID
            ' Quick SMS is offered only when a mobile number is present.
            ibnQuickSMS.Visible = Len(Trim(txtMobile.Text)) > 0
            ibnQuickSMS.ImageUrl = Session("SkinPath") & "/images/draraVel/phone.gif"
        Else
            ' New-role mode empties every input so nothing from the previously shown role is saved
            ' into the new record.
            hChangeLog.Value = "Enter new organisation details here"
            txtOrganisation.Text = ""
            txtDesignation.Text = ""
            txtDepartment.Text = ""
            txtAddress.Text = ""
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


        ' A Tel value from the query string goes into the first empty phone slot, in the order
        ' Tel1, Tel2, Mobile, Fax. If Tel1 is filled and Tel2 is empty it lands in Tel2; if all
        ' four are filled nothing is placed. A missing Tel compares equal to "" and skips this
        ' block. hHaveChanged is set whenever Tel is present, so the user is prompted to save.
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
    ''' Enables or disables the contact inputs, file access and the save and revert buttons from the
    ''' CanEdit value stored in Page_Load.
    ''' </summary>
    Private Sub EnableRoleControls()
        txtDesignation.Enabled = CBool(ViewState("CanEdit"))
        txtDepartment.Enabled = CBool(ViewState("CanEdit"))
        txtAddress.Enabled = CBool(ViewState("CanEdit"))
        txtCity.Enabled = CBool(ViewState("CanEdit"))
        txtState.Enabled = CBool(ViewState("CanEdit"))
        ddlCountry.Enabled = CBool(ViewState("CanEdit"))
        txtPostalCode.Enabled = CBool(ViewState("CanEdit"))
        txtTel1.Enabled = CBool(ViewState("CanEdit"))
        txtTel2.Enabled = CBool(ViewState("CanEdit"))
        txtFax.Enabled = CBool(ViewState("CanEdit"))
        txtMobile.Enabled = CBool(ViewState("CanEdit"))
        txtEmail1.Enabled = CBool(ViewState("CanEdit"))
        txtEmail2.Enabled = CBool(ViewState("CanEdit"))
        txtWebsite1.Enabled = CBool(ViewState("CanEdit"))
        txtWebsite2.Enabled = CBool(ViewState("CanEdit"))

        qafFiles.AttachmentAccess = IIf(CBool(ViewState("CanEdit")), QuickAttachFile.AttAccess.All, QuickAttachFile.AttAccess.View)
        qafFiles.Text = IIf(CBool(ViewState("CanEdit")), "Manage", "View")

        btnRevert.Visible = CBool(ViewState("CanEdit"))
        btnSave.Visible = CBool(ViewState("CanEdit"))
    End Sub

    ''' <summary>
    ''' Binds the custom field grid for a role and adds heading rows. The inner join on view
    ''' security keeps only fields the current login may view. CanEdit is non-empty only where an
    ''' edit security row matches. Rows are sorted by first backslash position, descending, so
    ''' folder-prefixed names come before plain names. Rows with the same prefix length sort by name
    ''' and stay together.
    ''' </summary>
    Private Sub LoadField(ByVal iRoleID As Integer)
        Dim dtRoleData As New DataTable
        Dim drNew As DataRow
        Dim iRecNo As Integer

        Dim sStrSql As String = "SELECT CHARINDEX('\',RD.FieldName) AS SlashPos, RD.FieldName, RD.FieldData, FN.FieldType, ISNULL(FNSE.FieldName,'') AS CanEdit, RD.FieldName AS FullFieldName " & _
                                "FROM tblCtcRoleData RD " & _
                                    "INNER JOIN tblCtcFieldNames FN ON RD.FieldName = FN.FieldName " & _
                                    "INNER JOIN tblCtcFieldNamesSecurity FNSV ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = " & Permission.View & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "FNSV.Target") & " " & _
                                    "LEFT OUTER JOIN tblCtcFieldNamesSecurity FNSE ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = " & Permission.Edit & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "FNSE.Target") & " " & _
                                "WHERE RoleID = " & iRoleID & " " & _
                                "ORDER BY CHARINDEX('\',RD.FieldName) DESC, RD.FieldName"
        ' A positive return from ExecSQLDR is needed here because Do...Loop While runs its body
        ' once before testing and reads row 0.
        If ExecSQLDR(sStrSql, dtRoleData, 240, False, "") > 0 Then
            Dim sLastFolder As String = ""
            iRecNo = 0
            Do
                Dim drCurrent As DataRow = dtRoleData.Rows(iRecNo)
                Dim iSlashPos As Integer = NZInt(drCurrent("SlashPos"), 0)
                ' A folder needs at least one character before the backslash; a name starting with
                ' a backslash (position 1) is handled as uncategorised.
                If iSlashPos > 1 Then
                    ' Example: "Bank\Account", "Bank\Branch", "Notes" becomes heading "Bank",
                    ' "Account", "Branch", heading "Uncategorised", "Notes". A heading is inserted
                    ' only when the prefix differs from the previous folder.
                    If sLastFolder <> Left(NZStr(drCurrent("FieldName"), ""), iSlashPos - 1) Then
                        sLastFolder = Left(NZStr(drCurrent("FieldName"), ""), iSlashPos - 1)
                        drNew = dtRoleData.NewRow
                        drNew("FieldName") = sLastFolder
                        drNew("SlashPos") = -1
                        drNew("FieldType") = 0
                        drNew("CanEdit") = ""
                        drNew("FullFieldName") = ""
                        ' Inserting at the current index pushes the current row down one place, so
                        ' iRecNo is advanced here and again at the end of the loop to land after
                        ' it. Heading rows carry SlashPos -1, FieldType 0 and an empty CanEdit and
                        ' FullFieldName.
                        dtRoleData.Rows.InsertAt(drNew, iRecNo)
                        drNew = Nothing
                        iRecNo = iRecNo + 1
                    End If
                    drCurrent.BeginEdit()
                    ' Only the part after the backslash is displayed; FullFieldName still holds
                    ' the full name.
                    drCurrent("FieldName") = Mid(NZStr(drCurrent("FieldName"), ""), iSlashPos + 1)
                    drCurrent.EndEdit()
                    ' Commits the rename so the row is not left in a modified state.
                    drCurrent.AcceptChanges()
                Else
                    ' Because of the sort, this is reached once the folder rows are done.
                    ' "Uncategorised" is only added when a folder heading came before it, so a
                    ' role with no folders gets no headings.
                    If sLastFolder <> "" Then
                        sLastFolder = ""
                        drNew = dtRoleData.NewRow
                        drNew("FieldName") = "Uncategorised"
                        drNew("SlashPos") = -1
                        drNew("FieldType") = 0
                        drNew("CanEdit") = ""
                        drNew("FullFieldName") = ""
                        dtRoleData.Rows.InsertAt(drNew, iRecNo)
                        drNew = Nothing
                        iRecNo = iRecNo + 1
                    End If
                End If
                drCurrent = Nothing
                iRecNo = iRecNo + 1
            Loop While iRecNo < dtRoleData.Rows.Count
        End If
        dgField.DataSource = dtRoleData
        dgField.DataBind()
        dgField.Visible = dtRoleData.Rows.Count <> 0
    End Sub

    ''' <summary>
    ''' Binds the tag grid for a role and stores the result in ViewState("dttag") for the add and
    ''' delete handlers. When the TagNameMask lookup is true, the displayed TagName comes from
    ''' vwCtcMaskRoleTagName where a mask exists. FullTagName always keeps the stored tag name.
    ''' CanEdit comes from fnCtc_CanAccessTagname for the current login. Rows are sorted by
    ''' backslash position descending, then DispOrder, then name.
    ''' </summary>
    Private Sub LoadTag(ByVal iRoleID As Integer)
        Dim sStrSql As String
        Dim bUseMaskRoleTagname As Boolean
        dtTag = Nothing
        sStrSql = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
        bUseMaskRoleTagname = NZBool(ExecSQLScalar(sStrSql, 240, False, ""), False)
        sStrSql = Nothing
        If bUseMaskRoleTagname = True Then
            sStrSql = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            sStrSql = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        ' dtTag is set to Nothing above and read right after this call, so ExecSQLDR supplies the
        ' table through this argument.
        ExecSQLDR(sStrSql, dtTag, 240, False, "")
        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = dtTag.Rows.Count <> 0

        ViewState("dttag") = dtTag
    End Sub

    ''' <summary>
    ''' On ordinary postbacks the grid is rebuilt from ViewState without ItemDataBound, so each
    ''' row's date picker is shown only when the text box, list and label in that row are all
    ''' hidden.
    ''' </summary>
    Private Sub MaintainFields()

        Dim dgR As DataGridItem
        For Each dgR In dgField.Items
            CType(dgR.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker).Visible = Not dgR.FindControl("txtTxt").Visible And Not dgR.FindControl("ddllv").Visible And Not dgR.FindControl("lblData").Visible
        Next
    End Sub

    ''' <summary>
    ''' Fills each grid row's editor and read-only label from FieldType, and decides whether the
    ''' field save and revert buttons appear. ViewState("FieldCanEdit") acts as a flag for one bind:
    ''' the header sets it False, any item with a non-empty CanEdit sets it True, and the footer
    ''' reads and removes it. This relies on the DataGrid binding the header first and the footer
    ''' last.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim drDBV As Object = e.Item.DataItem

            'Only Override Footer if If CanEdit
            If Len(NZStr(drDBV("CanEdit"), "")) > 0 And Not ViewState("FieldCanEdit") Then
                ViewState("FieldCanEdit") = True
            End If

            Dim diDG As DataGridItem = e.Item
            Dim lblData As Label = diDG.FindControl("lblData")

            ' Type 1 is a date, 2 a number, 3 currency and 6 a pick list; everything else,
            ' including heading rows (type 0), is shown as text.
            Select Case NZInt(e.Item.DataItem("FieldType"), 0)
                Case 1
                    Dim txtDte As Telerik.Web.UI.RadDatePicker
                    txtDte = diDG.FindControl("txtDte")
                    ' A value that is not a date leaves both the picker and the label empty.
                    If IsDate(e.Item.DataItem("FieldData")) Then
                        txtDte.SelectedDate = e.Item.DataItem("FieldData")
                        lblData.Text = Format(txtDte.SelectedDate, "d MMM yyyy")
                    End If
                Case 2
                    Dim txtTxt As TextBox
                    txtTxt = diDG.FindControl("txtTxt")
                    txtTxt.CssClass = "RightAlignText"
                    ' A missing value shows as 0.
                    txtTxt.Text = NZDec(e.Item.DataItem("FieldData"), 0)
                    lblData.CssClass = "RightAlignText"
                    lblData.Text = txtTxt.Text
                Case 3
                    Dim txtTxt As TextBox
                    txtTxt = diDG.FindControl("txtTxt")
                    txtTxt.CssClass = "RightAlignText"
                    ' "Currency" uses the current culture's currency format, while DoUpdateField
                    ' saves type 3 as "$#,##0.00".
                    txtTxt.Text = Format(NZDec(e.Item.DataItem("FieldData"), 0), "Currency")
                    lblData.CssClass = "RightAlignText"
                    lblData.Text = txtTxt.Text
                Case 6
                    Dim ddllv As DropDownList
                    ddllv = diDG.FindControl("ddllv")

                    ' GetFieldValueList gives a pipe-delimited string; "Red|Green|Blue" becomes
                    ' three items, and the '-- Select --' entry at index 0 gives the empty choice.
                    ddllv.DataSource = Split(draraVel.GetFieldValueList(ConnStr, NZStr(e.Item.DataItem("FullFieldName"), "")), "|")
                    ddllv.DataBind()
                    ddllv.Items.Insert(0, New ListItem("-- Select --", ""))

                    Call AssignDDLValue(NZStr(e.Item.DataItem("FieldData"), ""), ddllv, True, "", 1, True)
                    'Assign here
                    lblData.Text = ddllv.SelectedItem.Text
                Case Else
                    Dim txtTxt As TextBox
                    txtTxt = diDG.FindControl("txtTxt")
                    txtTxt.Text = NZStr(e.Item.DataItem("FieldData"), "")
                    ' Free text that happens to be numeric is right-aligned like number fields.
                    If IsNumeric(txtTxt.Text) Then
                        txtTxt.CssClass = "RightAlignText"
                        lblData.CssClass = "RightAlignText"
                    End If
                    lblData.Text = txtTxt.Text
            End Select
        ElseIf e.Item.ItemType = ListItemType.Header Then
            'Blank variable
            ViewState("FieldCanEdit") = False
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            btnFieldRevert.Visible = CBool(ViewState("FieldCanEdit"))
            btnFieldSave.Visible = CBool(ViewState("FieldCanEdit"))
            ViewState.Remove("FieldCanEdit")
        End If
    End Sub

    ''' <summary>
    ''' Deletes one custom field value for the current role, keyed by the grid's DataKey. The grid
    ''' is reloaded only when the delete reports a positive count; errors go to lblError.
    ''' </summary>
    Private Sub dgField_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgField.ItemCommand
        Dim sCommand As String = UCase(e.CommandName)
        If sCommand = "DELETE" Then
            If DeleteRoleData(NZInt(ViewState("RID"), 0), NZStr(dgField.DataKeys(e.Item.ItemIndex), ""), lblError.Text) > 0 Then LoadField(NZInt(ViewState("RID"), 0))
        End If
    End Sub

    ''' <summary>
    ''' Saves the contact inputs. RID -1 means new-role mode and goes to DoInsertRole; any other
    ''' value goes to DoUpdateRole. The contact-info link runs after either path, so a just-created
    ''' role's ID in ViewState("RID") is the one linked.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Page.Validate()

        If Not Page.IsValid Then
            Exit Sub
        End If

        If NZInt(ViewState("RID"), 0) = -1 Then DoInsertRole() Else DoUpdateRole()

        If ViewState("CIID") <> "" Then
            DoUpdateContactInfo(NZInt(ViewState("RID"), 0))
        End If

        ' Cleared after saving so the role selector's client script no longer asks to save.
        hHaveChanged.Value = 0
        If hScript.Value <> "" Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            ' Cleared so the script is emitted only once.
            hScript.Value = ""
        End If
    End Sub

    ''' <summary>
    ''' Links the contact info from the CIID query value to the role. On success the opener window
    ''' gets hRefresh=1 and is resubmitted so it reloads. CIID and Tel are removed so later saves
    ''' neither relink nor refill the phone slots.
    ''' </summary>
    Private Sub DoUpdateContactInfo(ByVal iRoleID As Integer)
        If UpdateContactInfo2(ViewState("CIID"), iRoleID, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")
            ViewState.Remove("CIID")
            ViewState.Remove("Tel")
        End If
    End Sub

    ''' <summary>
    ''' Creates a new role from the inputs for person entities only; for organisation entities it
    ''' does nothing. CreateRoleContact2 returns the new role ID, positive on success.
    ''' </summary>
    Private Sub DoInsertRole()
        'Check if Is Org
        If GetEntityType(PersonID) <> "O" Then
            If Len(Trim(txtOrganisation.Text)) = 0 Then
                lblError.Text = "Organisation is required"
                Exit Sub
            End If

            Dim iNewRoleID As Integer
            iNewRoleID = CreateRoleContact2(NZInt(Request.QueryString("PID"), 0), Trim(txtOrganisation.Text), Trim(txtDesignation.Text), Trim(txtDepartment.Text), Trim(txtAddress.Text), Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), Nothing, lblError.Text)
            If iNewRoleID > 0 Then
                'See if the mobile number is changed. If yes, update the mobile number in tblSecLogins table for login purpose
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If IGWebAppSecure.Main.UpdateUser(ViewState("LID"), txtMobile.Text) = False Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If
                ViewState("RID") = iNewRoleID
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('New organisation record added successfully.');</script>")
                ' The role list is rebound so it includes the new role; LoadOrg selects it because
                ' RID now holds its ID.
                LoadOrg()
                ' Set when the user picked another organisation while there were unsaved changes;
                ' after saving, the page moves to that choice instead of the new role.
                If hRoleID.Value <> "" Then
                    AssignDDLValue(hRoleID.Value, ddlOrganisations, False, "", 0, True)
                    ViewState("RID") = ddlOrganisations.SelectedValue
                    hRoleID.Value = ""
                End If
                LoadData(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the inputs into the current role. Organisation entities pass Nothing for organisation,
    ''' designation and department, so only address and contact fields are sent. Person entities
    ''' send those three as well; the rest of both branches works the same way.
    ''' </summary>
    Private Sub DoUpdateRole()
        Dim sEntityType As String = GetEntityType(PersonID)
        Dim iT As Integer
        Dim sT As String
        Dim iU As Integer
        Dim sU As String
        If sEntityType = "O" Then
            If iCtcEntity.UpdateEntityRoleContact(NZInt(ViewState("RID"), 0), Nothing, Nothing, Nothing, Nothing, Trim(txtAddress.Text), Nothing, Nothing, Nothing, Nothing, Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), lblError.Text) > 0 Then
                sU = ""
                If cbxUpdateAll.Checked Then
                    cbxUpdateAll.Checked = False
                    ' With update-all ticked, SyncOrganisationAddress copies this address to other
                    ' records and returns how many. A count of 1 gives "1 other address updated
                    ' successfully." and 3 gives "3 other addresses updated successfully.". The
                    ' box is unticked so the next save does not sync again.
                    iU = SyncOrganisationAddress(NZInt(ViewState("RID"), 0), lblError.Text)
                    sU = iU & " other address" & IIf(iU > 1, "es", "") & " updated successfully."
                End If

                'See if the mobile number is changed. If yes, update the mobile number in tblSecLogins table for login purpose
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If IGWebAppSecure.Main.UpdateUser(ViewState("LID"), txtMobile.Text) = False Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                ' The "\n" sits inside the JavaScript string, so the sync message appears on a
                ' second line of the alert.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & IIf(Len(sU) > 0, "\n" & sU, "") & "');</script>")
                ' A renamed organisation only shows in the selector after LoadOrg rebinds it.
                If hOrgChanged.Value = 1 Then
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If
                ' hRoleID holds a role chosen while there were unsaved changes; after saving, the
                ' page switches to it with a full LoadData. Otherwise only the inputs and the
                ' change log are refreshed.
                If hRoleID.Value <> "" Then
                    AssignDDLValue(hRoleID.Value, ddlOrgTypes, False, "", 0, True)
                    hRoleID.Value = ""
                    ViewState("RID") = ddlOrgTypes.SelectedValue
                    LoadData(PersonID, NZInt(ViewState("RID"), 0))
                Else
                    LoadRoles(PersonID, NZInt(ViewState("RID"), 0))
                End If
            End If
        Else
            Dim iRoleID As Integer = NZInt(ViewState("RID"), 0)
            If iCtcEntity.UpdateEntityRoleContact(iRoleID, Nothing, Trim(txtOrganisation.Text), Trim(txtDesignation.Text), Trim(txtDepartment.Text), Trim(txtAddress.Text), Nothing, Nothing, Nothing, Nothing, Nothing, Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), lblError.Text) > 0 Then
                sT = ""
                If cbxUpdateAll.Checked Then
                    cbxUpdateAll.Checked = False
                    iT = SyncOrganisationAddress(NZInt(ViewState("RID"), 0), lblError.Text)
                    sT = iT & " other address" & IIf(iT > 1, "es", "") & " updated successfully."
                End If

                'See if the mobile number is changed. If yes, update the mobile number in tblSecLogins table for login purpose
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If IGWebAppSecure.Main.UpdateUser(ViewState("LID"), txtMobile.Text) = False Then
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & IIf(Len(sT) > 0, "\n" & sT, "") & "');</script>")
                If hOrgChanged.Value = 1 Then
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If
                If hRoleID.Value <> "" Then
                    'Reload Application Role
                    AssignDDLValue(hRoleID.Value, ddlOrganisations, False, "", 0, True)
                    hRoleID.Value = ""
                    ViewState("RID") = ddlOrganisations.SelectedValue
                    LoadData(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
                Else
                    LoadRoles(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discards unsaved field edits by rebinding from the database.
    ''' </summary>
    Private Sub btnFieldRevert_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnFieldRevert.Click
        LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub btnFieldSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldSave.Click
        Page.Validate()

        If Not Page.IsValid Then
            Exit Sub
        End If
        DoUpdateField()
    End Sub

    ''' <summary>
    ''' Saves each editable custom field row; a row whose read-only label is hidden is treated as
    ''' editable. The field type is read from the fourth cell and the field name from the grid's
    ''' DataKey. iFtr counts rows that failed validation or whose UpdateRoleData returned 0.
    ''' </summary>
    Private Sub DoUpdateField()
        Dim diDG As DataGridItem
        Dim iFieldType As Integer
        Dim sFieldName As String
        Dim sFieldData As String
        Dim iFtr As Integer = 0
        Dim bUpd As Boolean

        For Each diDG In dgField.Items
            If Not CType(diDG.FindControl("lblData"), Label).Visible Then
                bUpd = True
                sFieldData = ""
                iFieldType = NZInt(diDG.Cells(3).Text, 0)
                sFieldName = NZStr(dgField.DataKeys(diDG.ItemIndex), "")

                Select Case iFieldType
                    Case 1
                        Dim txtDate As Telerik.Web.UI.RadDatePicker
                        txtDate = diDG.FindControl("txtDte")
                        ' An empty picker saves an empty string, clearing the value.
                        If Not txtDate.IsEmpty Then sFieldData = Format(txtDate.SelectedDate, "d MMM yyyy")
                    Case 6
                        sFieldData = CType(diDG.FindControl("ddllv"), DropDownList).SelectedValue
                    Case Else
                        sFieldData = Trim(CType(diDG.FindControl("txtTxt"), TextBox).Text)
                        Select Case iFieldType
                            Case 2
                                ' Number and currency fields also accept empty text, which clears
                                ' them.
                                bUpd = IsNumeric(sFieldData) Or sFieldData = ""
                            Case 3
                                bUpd = IsNumeric(sFieldData) Or sFieldData = ""
                                If IsNumeric(sFieldData) Then
                                    ' For example "1234.5" is saved as "$1,234.50".
                                    sFieldData = Format(NZDec(sFieldData, 0), "$#,##0.00")
                                Else
                                    'Bad Data. Could not convert
                                End If
                            Case 5
                                ' When CheckID accepts the value, backslashes, slashes, asterisks
                                ' and all whitespace are removed and the rest uppercased, so "ab
                                ' 12/c" becomes "AB12C".
                                bUpd = CheckID(sFieldData)
                                If bUpd Then
                                    sFieldData = UCase(Regex.Replace(sFieldData, "[\\\/\*]|\s", ""))
                                End If
                        End Select
                End Select
                If bUpd Then
                    If UpdateRoleData(NZInt(ViewState("RID"), 0), sFieldName, sFieldData, lblError.Text) = 0 Then iFtr = iFtr + 1
                Else
                    iFtr = iFtr + 1
                    ' Only types 2, 3 and 5 can fail validation, so the message names the expected
                    ' type for those three.
                    lblError.Text &= "Invalid " & sFieldName & " Data Type(" & IIf(iFieldType = 2, "Numeric", IIf(iFieldType = 3, "Currency", "NRIC/FIN")) & " expected).<br>"
                End If
            End If
        Next

        ' The grid is reloaded unless the failure count equals the total number of grid items.
        ' Rows skipped because their label is visible count toward the total but never toward
        ' failures.
        If iFtr <> dgField.Items.Count Then LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    ''' <summary>
    ''' Checked again on the server, so a delete posted without edit permission does nothing.
    ''' </summary>
    Private Sub btnDeleteRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteRole.Click
        If Not CBool(ViewState("CanEdit")) Then Exit Sub
        If DeleteRoleContact(NZInt(ViewState("RID"), 0), lblError.Text) > 0 Then
            hHaveChanged.Value = 0
            ' Emptying RID lets LoadOrg take whatever the rebound selector selects, and LoadData
            ' then shows that role.
            ViewState("RID") = ""
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "success", "<script>alert('Record deleted successfully.');</script>")
            LoadOrg()
            LoadData(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
        End If
    End Sub

    ''' <summary>
    ''' Runs when the attachment control reports a new attachment ID; an ID of -1 is ignored. The ID
    ''' is stored on the role, then the attachment's title, summary and file list are rewritten from
    ''' the role's display name and its files.
    ''' </summary>
    Private Sub qafFiles_OnChange(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles qafFiles.OnInfoIDChange
        If qafFiles.InfoID = -1 Then Exit Sub
        If UpdateRoleContact2(ViewState("RID"), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, qafFiles.InfoID, lblError.Text) > 0 Then
            Dim dtNuggetFiles As DataTable
            Dim drNuggetFile As DataRow
            Dim strFiles As String = ""
            dtNuggetFiles = Nothing
            KBAPI.GetNuggetFilesDT(qafFiles.InfoID, dtNuggetFiles, "")
            For Each drNuggetFile In dtNuggetFiles.Rows
                ' Each file adds ", name", plus " (details)" when details exist. Mid from position
                ' 3 drops the leading ", " and keeps at most 1500 characters. Files "a.pdf" with
                ' details "scan" and "b.doc" give "a.pdf (scan), b.doc".
                strFiles &= ", " & drNuggetFile("FileName")
                If Len(NZStr(drNuggetFile("Details"), "")) > 0 Then
                    strFiles &= " (" & NZStr(drNuggetFile("Details"), "") & ")"
                End If
            Next
            ' The display name is cut to 37 characters plus "..." when longer than 40, and the
            ' organisation to 47 plus "..." when longer than 50; a role with no organisation shows
            ' "Personal".
            Dim strName As String = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (' + CASE WHEN Organisation IS NULL THEN 'Personal' WHEN LEN(Organisation) > 50 THEN LEFT(Organisation,47) + '...' ELSE Organisation END + ')' FROM vwCtcPRoles WHERE RoleID = " & CInt(ViewState("RID")), 240, False, ""), "")
            KBAPI.UpdateNugget(qafFiles.InfoID, "Files for " & strName, strName, Mid(strFiles, 3, 1500), lblError.Text)
        End If
    End Sub

    ''' <summary>
    ''' The role picker copies another role's details into the inputs without saving, so the user
    ''' still has to press save. Clearing the picker empties the inputs, reloads the current role's
    ''' saved values and marks the page unchanged. The login ID is not passed here, so
    ''' ViewState("LID") keeps the current role's value.
    ''' </summary>
    Private Sub txtRoleID_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRoleID.OnChange
        Dim sCountry As String = ""
        If txtRoleID.RoleID > 0 Then
            GetRoleDetails(txtRoleID.RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtAddress.Text, txtCity.Text, txtState.Text, sCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            AssignDDLValue(sCountry, ddlCountry, True, "", 0, True)
        Else
            txtOrganisation.Text = ""
            txtDesignation.Text = ""
            txtDepartment.Text = ""
            txtAddress.Text = ""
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
            LoadRoles(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
            hHaveChanged.Value = 0
        End If
    End Sub

    ''' <summary>
    ''' While hRoleID is set, the user chose this entry with unsaved changes and btnSave was clicked
    ''' from script. Change events run before the click event, so skipping here keeps RID on the
    ''' role being saved; the save method switches afterwards. Choosing the "-1" entry puts the page
    ''' in new-role mode.
    ''' </summary>
    Private Sub ddlOrganisations_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlOrganisations.SelectedIndexChanged
        If hRoleID.Value = "" Then
            ViewState("RID") = ddlOrganisations.SelectedValue
            LoadData(NZInt(Request.QueryString("PID"), 0), ddlOrganisations.SelectedValue)
        End If
    End Sub

    ''' <summary>
    ''' Same as ddlOrganisations_SelectedIndexChanged, for the organisation-entity selector.
    ''' </summary>
    Private Sub ddlOrgTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlOrgTypes.SelectedIndexChanged
        If hRoleID.Value = "" Then
            ViewState("RID") = ddlOrgTypes.SelectedValue
            LoadData(PersonID, ddlOrgTypes.SelectedValue)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the tag in the database, then removes the matching row from the ViewState copy
    ''' instead of requerying. This relies on grid items and table rows being in the same order. The
    ''' table object is the one held in ViewState, so the removal is kept on later requests without
    ''' storing it again.
    ''' </summary>
    Private Sub dgTag_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Dim sCommand As String = UCase(e.CommandName)
        If sCommand = "DELETE" Then
            If DeleteRoleTags2(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text, Nothing) > 0 Then
                dtTag = ViewState("dttag")
                dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                dgTag.DataSource = dtTag
                dgTag.DataBind()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Adds the tag chosen in grouproles. A tag whose displayed name is already in the table ends
    ''' the handler early, leaving grouproles filled. Otherwise the row is added to the ViewState
    ''' table, the grid is rebound, and AddRoleTags is called for every grid row, existing tags
    ''' included. Any call returning 0 or less adds a line to the alert, and the grid is then
    ''' reloaded from the database to show what was stored.
    ''' </summary>
    Private Sub btnsaveroles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsaveroles.Click
        If Len(grouproles.Text) > 0 Then
            Dim strerror As String = ""
            Dim drtag, drnew As DataRow
            Dim iitem As DataGridItem
            dtTag = ViewState("dttag")
            For Each drtag In dtTag.Rows
                If NZStr(drtag("TagName"), "") = grouproles.Text Then
                    Exit Sub
                End If
            Next
            drnew = dtTag.NewRow
            drnew("TagName") = grouproles.Text
            drnew("FullTagName") = grouproles.Tagnames
            dtTag.Rows.Add(drnew)

            dgTag.DataSource = dtTag
            dgTag.DataBind()

            For Each iitem In dgTag.Items
                If AddRoleTags(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(iitem.ItemIndex), ""), Nothing) <= 0 Then
                    ' The message sits inside a single-quoted JavaScript string, so the quotes are
                    ' escaped and ScriptQuotes is applied to the tag text; "\n" separates the
                    ' lines in the alert.
                    strerror &= IIf(strerror <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(iitem.Cells(0).Text, "")) & "\' contact group."
                End If
            Next
            dgTag.Visible = True
            If strerror <> "" Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "tagerror", "<script>alert('" & strerror & "');</script>")
                LoadTag(NZInt(ViewState("RID"), 0))
            End If
            ' The custom field grid is reloaded after every add that gets past the duplicate
            ' check.
            LoadField(NZInt(ViewState("RID"), 0))
        End If
        ' Clears the picker on every path except the duplicate exit above.
        grouproles.Text = ""
    End Sub


End Class

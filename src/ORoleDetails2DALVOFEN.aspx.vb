Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Class ORoleDetails2DALVOFEN
    Inherits System.Web.UI.Page


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Read from the PID query string on every request, including postbacks, because it is not kept
    ''' in ViewState; the load, save and reload methods all work from it.
    ''' </summary>
    Private PersonID As Integer
    ''' <summary>
    ''' A new empty table on each request; LoadTag fills it and saves it in ViewState("dttag") so
    ''' that the tag delete and add handlers can rebuild the same rows on a later postback without a
    ''' new query.
    ''' </summary>
    Dim dtTag As New DataTable

    ''' <summary>
    ''' Clears lblError first, so only messages from this round trip are shown. The first request
    ''' checks access, copies query values into ViewState and wires client change tracking. Every
    ''' request then decides from hRefresh how much to reload.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        lblError.Text = ""

        PersonID = NZInt(Request.QueryString("PID"), 0)


        ' Runs on the first request only. The values stored in ViewState here carry over to the
        ' postbacks, which no longer read the query string apart from PID.
        If Not IsPostBack Then

            ' If the login may not view this person, the page only emits a script that alerts and
            ' closes the top window. Exit Sub leaves Page_Load before anything is stored or
            ' loaded.
            If Not CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            ' The edit right is worked out once and kept in ViewState. EnableRoleControls, the tag
            ' delete handler and the tag add handler all read it on later postbacks instead of
            ' checking again.
            ViewState("CanEdit") = CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ' Tel is an extra number that LoadRoles puts into the first empty phone field. CIID
            ' names a contact-info record that btnSave_Click links to the role.
            ' DoUpdateContactInfo removes both after a successful link.
            ViewState("Tel") = Request.QueryString("Tel")
            ViewState("CIID") = Request.QueryString("CIID")

            ' RID may be missing or empty. LoadOrg then lets AssignDDLValue pick a role and writes
            ' the dropdown's selection back to this key.
            ViewState("RID") = Request.QueryString("RID")

            ' Puts the still-empty table into ViewState; LoadTag later replaces it with the filled
            ' table.
            ViewState("dttag") = dtTag


            '----------------------------------------------------------------------------------
            'All of the bits below is designed to capture deltas and alert the users to save
            'their changes before quitting the web page. This is a bit of a pain. :)
            '----------------------------------------------------------------------------------

            'Company Details
            txtAddrP1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP3.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlCountry.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' The mobile box also sets hMobileChange. DoUpdateRole copies the number to the login
            ' record only when this flag is 1.
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")

            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            'Role Details
            txtDesignation.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtDepartment.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' The default-role checkbox marks the form dirty like the text fields, so toggling it
            ' alone also counts as an unsaved change.
            DefaultRole.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

            ' The user may change organisation with unsaved edits and confirm the prompt. The
            ' newly chosen RoleID then goes into hRoleID and btnSave is clicked, and returning
            ' false ends the handler there. On the resulting postback the SelectedIndexChanged
            ' handlers skip their load because hRoleID is set. DoUpdateRole saves the old role
            ' first, then switches to the new one.
            ddlOrganisations.Attributes.Add("onChange", "if (document.getElementById('hHaveChanged').value == 1) {if (confirm('Changes have been made." & "\n" & "Do you wish to save?')) {document.getElementById('hRoleID').value = this.options[this.selectedIndex].value;document.getElementById('btnSave').click();return false;}}")
            ddlOrgTypes.Attributes.Add("onChange", "if (document.getElementById('hHaveChanged').value == 1) {if (confirm('Changes have been made." & "\n" & "Do you wish to save?')) {document.getElementById('hRoleID').value = this.options[this.selectedIndex].value;document.getElementById('btnSave').click();return false;}}")

            btnSave.Attributes.Add("onClick", "closing=0;")

            ' The country list is filled once. Its "-- Select --" entry has an empty value, which
            ' txtPostalCode_TextChanged treats as no selection.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")

        End If

        ' hRefresh controls how much a postback reloads. 3, like the first request, reloads the
        ' organisation list and the role data. 2 reloads only the tag grid. 1 reloads nothing.
        ' Each branch resets it to 0 so the next postback does not repeat the reload.
        If Not IsPostBack Or hRefresh.Value = 3 Then
            hRefresh.Value = 0

            ' LoadOrg must run before LoadData. It writes the chosen role into ViewState("RID")
            ' and decides which dropdown is visible, and that decides whether an organisation name
            ' is passed on.
            LoadOrg()

            ' Only the personal organisation list passes its selected text. LoadData compares it
            ' with "Office" to show the office-address block.
            If PersonOrg.Visible = True Then
                LoadData(PersonID, NZInt(Me.ViewState("RID"), 0), NZStr(Me.ddlOrganisations.SelectedItem.Text, ""))
            Else
                LoadData(PersonID, NZInt(Me.ViewState("RID"), 0), "")
            End If

        ElseIf hRefresh.Value = 1 Then
            hRefresh.Value = 0
        ElseIf hRefresh.Value = 2 Then
            hRefresh.Value = 0
            ' Only the tag grid is re-queried, for the role already held in ViewState.
            LoadTag(NZInt(Me.ViewState("RID"), 0))
        End If

        ' The returned script is discarded. The call only makes the page render postback script
        ' support for btnSave.
        Page.ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)

    End Sub


    ''' <summary>
    ''' Picks the layout by entity type: "O" shows ddlOrgTypes, and any other type shows
    ''' ddlOrganisations. Both list the person's roles from tblCtcRoles, with RoleID as the value
    ''' and Organisation as the text. The selection is written back to ViewState("RID"), so later
    ''' code uses the role the list actually shows.
    ''' </summary>
    Private Sub LoadOrg()

        Dim EntityType As String = GetEntityType(PersonID)

        If EntityType = "O" Then
            PersonOrg.Visible = False
            OrgType.Visible = True
            Me.ddlOrgTypes.SQLString = "SELECT RoleID, Organisation FROM tblCtcRoles WHERE PersonID = " & PersonID
            Me.ddlOrgTypes.ConnectionString = ConnStr
            Me.ddlOrgTypes.Populate(False, "", "")

            'Get most suitable RoleID button if RID hasn't been defined...
            AssignDDLValue(Me.ViewState("RID"), Me.ddlOrgTypes, False, "", 0, True)

            ' For an empty list SelectedValue is an empty string, and that empty string is what is
            ' stored here.
            Me.ViewState("RID") = Me.ddlOrgTypes.SelectedValue
        Else
            PersonOrg.Visible = True
            OrgType.Visible = False
            Me.ddlOrganisations.SQLString = "SELECT RoleID, Organisation FROM tblCtcRoles WHERE PersonID = " & PersonID
            Me.ddlOrganisations.ConnectionString = ConnStr
            Me.ddlOrganisations.Populate(False, "", "")

            'Get most suitable RoleID button if RID hasn't been defined...
            AssignDDLValue(Me.ViewState("RID"), Me.ddlOrganisations, False, "", 0, True)

            ' Same write-back as the "O" branch, so RID always follows this dropdown's selection.
            Me.ViewState("RID") = Me.ddlOrganisations.SelectedValue
        End If


    End Sub

    ''' <summary>
    ''' iRoleID -1 means a new role: the fields are blanked and no tags or control states are
    ''' loaded. Any other value loads that role. The field panel and the contact-group editor show
    ''' only for a positive id, so an id of 0 still runs the edit path but with those parts hidden.
    ''' </summary>
    Private Sub LoadData(ByVal iPersonID As Integer, ByVal iRoleID As Integer, ByVal OrgName As String)

        pnField.Visible = (iRoleID > 0)
        btnsaveroles.Visible = (iRoleID > 0)
        grouproles.Visible = (iRoleID > 0)
        lblContactGroups.Visible = (iRoleID > 0)

        'Add office address similar to that of an organisation if this is an office role.
        DDDiv.Visible = (OrgName = "Office")


        ' -1 matches the optional default of LoadRoles, so the else branch calls it in blank-form
        ' mode.
        If iRoleID <> -1 Then

            LoadRoles(iPersonID, iRoleID)
            LoadTag(iRoleID)

            ' Controls are enabled only for a loaded role. In the -1 path they keep whatever
            ' Enabled state they already had.
            EnableRoleControls()

        Else

            LoadRoles(iPersonID)

        End If


    End Sub

    ''' <summary>
    ''' Fills the role form. In edit mode (iRoleID not -1) the values come from GetRoleDetails2. In
    ''' new mode every field is blanked. In both modes a phone number passed in through Tel is then
    ''' placed into the first empty phone box.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)

        Dim strCountry As String = ""
        Dim iRoleLoginID As String = ""

        If iRoleID <> -1 Then  'Edit Role Contact Info

            'Try and populate defaults
            Dim iRoleEntityID As String = ""
            Dim strRoleTel1 As String = ""
            Dim strRoleTel2 As String = ""
            Dim strRoleFax As String = ""
            Dim draraVelInfoID As String = ""

            ' The locals and the textbox Text properties receive the role's stored values through
            ' this call. VB writes a property passed to a ByRef parameter back after the call
            ' returns. The positions given Nothing are not used afterwards.
            Call GetRoleDetails2(iRoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, iRoleLoginID, Nothing, txtDesignation.Text, txtDepartment.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, Nothing, Nothing, txtCity.Text, txtState.Text, strCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, iRoleEntityID, strRoleTel1, strRoleTel2, strRoleFax, draraVelInfoID, Nothing)

            ' The attachment control gets an InfoID only when the stored id is positive; otherwise
            ' it keeps its current one.
            If NZInt(draraVelInfoID, 0) > 0 Then
                qafFiles.InfoID = NZInt(draraVelInfoID, 0)
            End If

            ' If strRoleFax holds a date, the text reads "Modified by … dtd <strRoleFax>";
            ' otherwise it reads "Created by … dtd <strRoleTel1>". The name comes from strRoleTel2
            ' when that is numeric, else from iRoleEntityID. For example, a non-date strRoleFax
            ' and an empty strRoleTel2 give "Created by <name of iRoleEntityID> dtd
            ' <strRoleTel1>".
            hChangeLog.Value = IIf(IsDate(strRoleFax), "Modifi", "Creat") & "ed by " & IGWebAppSecure.Main.GetDisplayName(IIf(IsNumeric(strRoleTel2), NZInt(strRoleTel2, 0), NZInt(iRoleEntityID, 0))) & " dtd " & IIf(IsDate(strRoleFax), strRoleFax, strRoleTel1)

            ' LID is kept for DoUpdateRole. A value of 0 means the role has no login, and the
            ' mobile-number sync is then skipped.
            Me.ViewState("LID") = NZInt(iRoleLoginID, 0)

            AssignDDLValue(strCountry, Me.ddlCountry, True, "", 0, True)

            ' The files row is shown only for existing roles. The new-role branch hides it with
            ' display:none and drops "Files" from the label to match.
            trFiles.Style.Clear()
            spnEWF.Text = "Email / Web / Files"
            ' The query returns 1 only when the person's DefaultRoleID is this role, and nothing
            ' otherwise. An empty result ends as 0, so the box is left unchecked.
            DefaultRole.Checked = (NZInt(ExecSQLScalar("SELECT TOP 1 1 FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID AND P.DefaultRoleID=R.RoleID WHERE R.RoleID=" & iRoleID, 240, False, ""), 0) <> 0)

        Else

            hChangeLog.Value = "Enter new organisation details here"

            'All blanks
            txtDesignation.Text = ""
            txtDepartment.Text = ""
            txtAddrP1.Text = ""
            txtAddrP2.Text = ""
            txtAddrP3.Text = ""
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
            DefaultRole.Checked = False

        End If

        'If this has been passed in as a parameter to add as extra new Tel nbr...
        If Me.ViewState("Tel") <> "" Then
            ' Fills the first empty box in the order Tel1, Tel2, Mobile, Fax. For example, Tel1
            ' "6123" with Tel2 empty puts the number in Tel2. If all four are filled the number is
            ' not placed, but the form is still marked changed.
            If txtTel1.Text = "" Then
                txtTel1.Text = Me.ViewState("Tel")
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = Me.ViewState("Tel")
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = Me.ViewState("Tel")
            ElseIf txtFax.Text = "" Then
                txtFax.Text = Me.ViewState("Tel")
            End If

            ' Marks the form dirty so the passed-in number is treated as an unsaved change, just
            ' as if it had been typed.
            hHaveChanged.Value = 1
        End If

    End Sub

    ''' <summary>
    ''' Ties every editable field to the stored edit right. With view rights only, the attachment
    ''' control is read-only and labelled "View", and Save and Revert are hidden. Only LoadData
    ''' calls this, and only for an existing role.
    ''' </summary>
    Private Sub EnableRoleControls()
        txtDesignation.Enabled = Me.ViewState("CanEdit")
        txtDepartment.Enabled = Me.ViewState("CanEdit")

        txtAddrP1.Enabled = Me.ViewState("CanEdit")
        txtAddrP2.Enabled = Me.ViewState("CanEdit")
        txtAddrP3.Enabled = Me.ViewState("CanEdit")
        txtCity.Enabled = Me.ViewState("CanEdit")
        txtState.Enabled = Me.ViewState("CanEdit")

        ddlCountry.Enabled = Me.ViewState("CanEdit")
        txtPostalCode.Enabled = Me.ViewState("CanEdit")
        txtTel1.Enabled = Me.ViewState("CanEdit")
        txtTel2.Enabled = Me.ViewState("CanEdit")
        txtFax.Enabled = Me.ViewState("CanEdit")
        txtMobile.Enabled = Me.ViewState("CanEdit")

        txtEmail1.Enabled = Me.ViewState("CanEdit")
        txtEmail2.Enabled = Me.ViewState("CanEdit")
        txtWebsite1.Enabled = Me.ViewState("CanEdit")
        txtWebsite2.Enabled = Me.ViewState("CanEdit")

        qafFiles.AttachmentAccess = IIf(CBool(Me.ViewState("CanEdit")), iKnowledgeBase.QuickAttachFile.AttAccess.ReadWrite, iKnowledgeBase.QuickAttachFile.AttAccess.ReadOnly)
        qafFiles.Text = IIf(CBool(Me.ViewState("CanEdit")), "Manage", "View")

        btnRevert.Visible = Me.ViewState("CanEdit")
        btnSave.Visible = Me.ViewState("CanEdit")

    End Sub


    ''' <summary>
    ''' Builds the tag grid for a role. The lookup row decides whether masked display names replace
    ''' tag names. Unless names are masked, prefixes like "Cat\Name" are cut down to "Name" and one
    ''' "Uncategorised" row is inserted before the tags that have no prefix. The finished table is
    ''' bound and saved to ViewState.
    ''' </summary>
    Private Sub LoadTag(ByVal iRoleID As Integer)

        'Get Tag Masking if any
        Dim strSQL As String
        ' Masking is on only when the TagNameMask lookup key converts to True; a missing row
        ' counts as False.
        Dim TagMasked As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)

        If TagMasked Then
            ' Same query as the unmasked one, except that MaskRoleTagName replaces the tag name
            ' wherever the mask view has one. The slash position and the sort use the masked name
            ' as well.
            strSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2)  AS CanEdit,ISNULL(vwCtcGroupRoles.Tagname,RT.Tagname) as roletag, RT.TagName AS FullTagName" & _
                   " FROM tblCtcRoleTags RT" & _
                  " INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName" & _
                  " LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName " & _
                  " LEFT OUTER JOIN vwCtcGroupRoles ON TN.TagName = vwCtcGroupRoles.TagName" & _
                  " WHERE RoleID = " & iRoleID & _
                          " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            ' Sorting by backslash position descending puts prefixed tags (position above 0)
            ' before plain ones (0). Within each group the rows follow DispOrder, then name. The
            ' loop below depends on this order.
            strSQL = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder,  [dbo].[fnCtc_CanAccessTagname](" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",RT.TagName,2)  AS CanEdit,ISNULL(vwCtcGroupRoles.Tagname,RT.Tagname) as roletag, RT.TagName AS FullTagName" & _
                   " FROM tblCtcRoleTags RT" & _
                  " INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName" & _
                  " LEFT OUTER JOIN vwCtcGroupRoles ON TN.TagName = vwCtcGroupRoles.TagName" & _
                  " WHERE RoleID = " & iRoleID & _
                          " ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        Dim iSlashPos As Integer
        ' Rows are processed only when the query returned some. The Do…Loop While tests its
        ' condition only after the first pass, so an empty table would fail on Rows(0).
        If ExecSQLDR(strSQL, dtTag, 240, False, "") > 0 Then

            Dim dr As DataRow
            Dim LastFirstWord As String = ""

            Dim i As Integer = 0
            Do
                dr = dtTag.Rows(i)

                iSlashPos = NZInt(dr("SlashPos"), 0)

                If Not TagMasked Then
                    ' A tag counts as prefixed only when there is at least one character before
                    ' the backslash. For example, "Sales\Asia" has SlashPos 6, so LastFirstWord
                    ' becomes "Sales" and the shown name becomes "Asia". AcceptChanges keeps the
                    ' row from being marked as modified.
                    If iSlashPos > 1 Then


                        LastFirstWord = Left(NZStr(dr("TagName"), ""), iSlashPos - 1)
                        dr.BeginEdit()
                        dr("TagName") = Mid(NZStr(dr("TagName"), ""), iSlashPos + 1)
                        dr.EndEdit()
                        dr.AcceptChanges()

                    Else

                        ' Reached at the first plain tag after prefixed ones. A marker row is
                        ' inserted at index i and i is stepped past the shifted current row.
                        ' Clearing LastFirstWord stops further markers. For example,
                        ' "A\x","A\y","z","w" becomes "x","y","Uncategorised","z","w".
                        If LastFirstWord <> "" Then

                            LastFirstWord = ""

                            Dim newrow As DataRow = dtTag.NewRow
                            newrow("TagName") = "Uncategorised"
                            ' The marker gets SlashPos -1 and empty CanEdit and FullTagName, which
                            ' set it apart from the real tag rows.
                            newrow("SlashPos") = -1
                            newrow("CanEdit") = ""
                            newrow("FullTagName") = ""
                            dtTag.Rows.InsertAt(newrow, i)
                            newrow = Nothing

                            i += 1
                        End If

                    End If
                End If
                dr = Nothing

                i += 1
            Loop While i < dtTag.Rows.Count


        End If

        ' The grid is hidden when no tags remain. The same table goes to ViewState, so the row
        ' indexes there match the grid item indexes that the delete handler uses.
        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = (dtTag.Rows.Count <> 0)
        ViewState("dttag") = dtTag

    End Sub

    ''' <summary>
    ''' After validation, the role is saved unless RID is -1, and a pending contact-info link is
    ''' applied. The change flag is then cleared. Any script waiting in hScript is emitted once and
    ''' then emptied.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If

        ' RID -1 is the new-role mode from LoadData, so there is no existing role to update.
        If NZInt(Me.ViewState("RID"), 0) <> -1 Then
            Call DoUpdateRole()
        End If

        ' CIID is set only when the page was opened with one, and DoUpdateContactInfo removes it
        ' after it succeeds.
        If Me.ViewState("CIID") <> "" Then
            Call DoUpdateContactInfo(NZInt(Me.ViewState("RID"), 0))
        End If


        ' Clears the flag that the onChange handlers set, so the saved form no longer counts as
        ' changed.
        hHaveChanged.Value = 0

        If hScript.Value <> "" Then
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" + HttpUtility.JavaScriptStringEncode(hScript.Value, True) + "</script>")
            hScript.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Links the CIID contact-info record to the role, with errors going into lblError. On success
    ''' the opener window is asked to refresh through its hRefresh field. CIID and Tel are then
    ''' dropped so a later save neither links the record again nor re-inserts the number.
    ''' </summary>
    Private Sub DoUpdateContactInfo(ByVal iRoleID As Integer)

        Dim iReturn As Integer = UpdateContactInfo2(CInt(Me.ViewState("CIID")), CStr(iRoleID), Nothing, Nothing, Nothing, Nothing, lblError.Text)

        If iReturn > 0 Then

            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")

            Me.ViewState.Remove("CIID")
            Me.ViewState.Remove("Tel")

        End If

    End Sub

    ''' <summary>
    ''' Saves the role contact fields, trimmed. The "O" branch sends Nothing where the other branch
    ''' sends designation and department, and each branch reselects the role in its own dropdown.
    ''' After a successful save, both set the default role, sync the mobile number if needed, show
    ''' an alert and reload.
    ''' </summary>
    Private Sub DoUpdateRole()

        If GetEntityType(PersonID) = "O" Then

            Dim iReturn As Integer = iCtcEntity.UpdateEntityRoleContact(NZInt(Me.ViewState("RID"), 0), _
                    Nothing, Nothing, _
                   Nothing, Nothing, Nothing, _
                   Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), _
                   Nothing, Nothing, _
                   Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), _
                   Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), _
                   Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), _
                    lblError.Text)

            If iReturn > 0 Then

                'Set the default role if required
                If DefaultRole.Checked Then
                    ' Points the person's DefaultRoleID at this role. The <> test makes it a no-op
                    ' when it is already the default. Unchecking the box sends no update, so an
                    ' existing default stays.
                    ExecSQLNonQuery("UPDATE P SET DefaultRoleID=R.RoleID FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID WHERE P.DefaultRoleID<>R.RoleID AND R.RoleID=" & NZInt(Me.ViewState("RID"), 0), 240, False, "")
                End If

                Dim strMsg As String = ""
                ' The number is copied to the login only when the mobile box is non-empty, the
                ' role has a login, and the mobile box was edited. hMobileChange is reset only on
                ' success, so a failed copy is tried again on the next save.
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(Me.ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If Not IGWebAppSecure.Main.UpdateUser(Me.ViewState("LID"), txtMobile.Text) Then 'Update their specific user record as well
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If


                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & _
                        IIf(Len(strMsg) > 0, "\n" & strMsg, "") & _
                        "');</script>")

                'Update the organisation dropdown values if one or more have been added
                If hOrgChanged.Value = 1 Then
                    ' Reloads the dropdown and rewrites RID from its selection when the client
                    ' flagged that organisations were added.
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If

                'If an extra organisation has been created, select it
                If hRoleID.Value <> "" Then
                    ' hRoleID holds the organisation chosen while changes were pending. That role
                    ' is selected and the form loaded for it. Otherwise the current role is
                    ' reloaded, so the form shows the trimmed saved values.
                    AssignDDLValue(hRoleID.Value, Me.ddlOrgTypes, False, "", 0, True)
                    hRoleID.Value = ""
                    Me.ViewState("RID") = Me.ddlOrgTypes.SelectedValue
                    LoadData(PersonID, NZInt(Me.ViewState("RID"), 0), "")
                Else
                    'Reload
                    LoadRoles(PersonID, NZInt(Me.ViewState("RID"), 0))
                End If

            End If

        Else

            ' Same update as above, but with designation and department included.
            Dim iReturn As Integer = iCtcEntity.UpdateEntityRoleContact(NZInt(Me.ViewState("RID"), 0), _
                        Nothing, Nothing, _
                        Trim(txtDesignation.Text), Trim(txtDepartment.Text), Nothing, _
                    Trim(txtAddrP1.Text), Trim(txtAddrP2.Text), Trim(txtAddrP3.Text), _
                    Nothing, Nothing, _
                    Trim(txtCity.Text), Trim(txtState.Text), Trim(ddlCountry.SelectedValue), Trim(txtPostalCode.Text), _
                    Trim(txtTel1.Text), Trim(txtTel2.Text), Trim(txtFax.Text), Trim(txtMobile.Text), _
                   Trim(txtEmail1.Text), Trim(txtEmail2.Text), Trim(txtWebsite1.Text), Trim(txtWebsite2.Text), NZStr(qafFiles.InfoID, ""), _
                   lblError.Text)

            If iReturn > 0 Then

                'Set the default role if required
                If DefaultRole.Checked Then
                    ExecSQLNonQuery("UPDATE P SET DefaultRoleID=R.RoleID FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON P.PersonID=R.PersonID WHERE P.DefaultRoleID<>R.RoleID AND R.RoleID=" & NZInt(Me.ViewState("RID"), 0), 240, False, "")
                End If

                Dim strMsg As String = ""
                If Len(Trim(txtMobile.Text)) > 0 And NZInt(Me.ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                    If Not IGWebAppSecure.Main.UpdateUser(Me.ViewState("LID"), txtMobile.Text) Then 'Update their specific user record as well
                        lblError.Text &= "Error updating tblSecLogins records.<br>"
                    Else
                        hMobileChange.Value = "0"
                    End If
                End If

                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "blah", "<script>alert('Record updated successfully." & _
                        IIf(Len(strMsg) > 0, "\n" & strMsg, "") & _
                        "');</script>")

                'Update the organisation dropdown values if one or more have been added
                If hOrgChanged.Value = 1 Then
                    hOrgChanged.Value = 0
                    LoadOrg()
                End If

                'If an extra organisation has been created, select it
                If hRoleID.Value <> "" Then
                    AssignDDLValue(hRoleID.Value, Me.ddlOrganisations, False, "", 0, True)
                    hRoleID.Value = ""
                    Me.ViewState("RID") = Me.ddlOrganisations.SelectedValue
                    ' The organisation name is passed so the office-address block follows the
                    ' newly selected role.
                    LoadData(PersonID, NZInt(Me.ViewState("RID"), 0), NZStr(Me.ddlOrganisations.SelectedItem.Text, ""))
                Else
                    'Reload
                    LoadRoles(PersonID, NZInt(Me.ViewState("RID"), 0))
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Runs when the attachment control reports a new InfoID; -1 is ignored. The id is stored on
    ''' the role, then the knowledge-base entry's title and text are rebuilt from the role label and
    ''' its file list.
    ''' </summary>
    Private Sub qafFiles_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafFiles.OnInfoIDChange
        If qafFiles.InfoID = -1 Then
            Exit Sub
        End If

        If UpdateRoleContact2(CInt(Me.ViewState("RID")), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, CStr(qafFiles.InfoID), lblError.Text) > 0 Then

            'Update role KB
            Dim dt As DataTable = Nothing
            iKnowledgeBase.KBAPI.GetNuggetFilesDT(qafFiles.InfoID, dt, lblError.Text)
            Dim strFiles As String = ""
            Dim dr As DataRow
            ' Each file adds ", name" and, when there are details, " (details)". Mid from position
            ' 3 drops the leading ", " and keeps at most 1500 characters. For example, a.pdf with
            ' "Quote" and b.doc give "a.pdf (Quote), b.doc".
            For Each dr In dt.Rows
                strFiles &= ", " & dr("FileName")
                If Len(NZStr(dr("Details"), "")) > 0 Then
                    strFiles &= " (" & NZStr(dr("Details"), "") & ")"
                End If
            Next

            ' Names longer than 40 characters are cut to 37 plus "...", making 40. Organisations
            ' longer than 50 are cut to 47 plus "...", and a null organisation shows as
            ' "Personal".
            Dim strLabel As String = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (' + CASE WHEN Organisation IS NULL THEN 'Personal' WHEN LEN(Organisation) > 50 THEN LEFT(Organisation,47) + '...' ELSE Organisation END + ')' FROM vwCtcPRoles WHERE RoleID = " & CInt(Me.ViewState("RID")), 240, False, ""), "")
            iKnowledgeBase.KBAPI.UpdateNugget(qafFiles.InfoID, "Files for " & strLabel, strLabel, Mid(strFiles, 3, 1500), lblError.Text)

        End If

    End Sub

    ''' <summary>
    ''' Change events are raised before the button click on the same postback. When the confirm
    ''' script has set hRoleID, this handler does nothing, so DoUpdateRole saves the old RID before
    ''' it switches roles.
    ''' </summary>
    Private Sub ddlOrganisations_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlOrganisations.SelectedIndexChanged
        If hRoleID.Value = "" Then
            Me.ViewState("RID") = Me.ddlOrganisations.SelectedValue
            LoadData(PersonID, CInt(Me.ddlOrganisations.SelectedValue), NZStr(Me.ddlOrganisations.SelectedItem.Text, ""))
        End If
    End Sub

    ''' <summary>
    ''' Same guard as the personal list. No organisation name is passed, so the office-address block
    ''' is hidden.
    ''' </summary>
    Private Sub ddlOrgTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlOrgTypes.SelectedIndexChanged
        If hRoleID.Value = "" Then
            Me.ViewState("RID") = Me.ddlOrgTypes.SelectedValue
            LoadData(PersonID, CInt(Me.ddlOrgTypes.SelectedValue), "")
        End If
    End Sub

    Private Sub dgTag_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' The edit right is checked again on the server, because the delete command can
                ' post back even when the page was opened view-only.
                If Not CBool(Me.ViewState("CanEdit")) Then
                    Exit Sub
                End If
                ' The grid's data key for the clicked item names the tag. On success the saved
                ' table loses the row at the same index, because the table and the grid items
                ' share one order.
                Dim iReturn As Integer = DeleteRoleTags2(NZInt(Me.ViewState("RID"), 0), NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text, Nothing)
                If iReturn > 0 Then
                    dtTag = CType(ViewState("dttag"), DataTable)
                    dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                    dgTag.DataSource = dtTag
                    dgTag.DataBind()
                End If
        End Select
    End Sub

    Private Sub btnsaveroles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnsaveroles.Click
        ' View-only users cannot add tags, even if the button is posted.
        If Not CBool(Me.ViewState("CanEdit")) Then
            Exit Sub
        End If
        If Len(grouproles.Text) > 0 Then
            Dim dr As DataRow
            Dim strError As String = ""
            Dim dgi As DataGridItem
            dtTag = CType(ViewState("dttag"), DataTable)

            For Each dr In dtTag.Rows
                ' The check uses the shown names, which LoadTag has stripped of their prefixes. So
                ' typing "Asia" matches a stored "Sales\Asia". This Exit Sub also skips clearing
                ' the input box.
                If NZStr(dr("tagname"), "") = grouproles.Text Then 'Already have this entry
                    Exit Sub
                End If
            Next

            dr = dtTag.NewRow
            dr("tagname") = grouproles.Text
            dr("roletag") = grouproles.Tagnames
            dtTag.Rows.Add(dr)

            dgTag.DataSource = dtTag
            dgTag.DataBind()

            For Each dgi In dgTag.Items()
                ' AddRoleTags is called for every grid item with a non-empty data key, not only
                ' for the new row. Each call returning 0 or less adds one line to the alert, with
                ' quotes escaped for the script string.
                If NZStr(dgTag.DataKeys(dgi.ItemIndex), "") <> "" AndAlso AddRoleTags(NZInt(Me.ViewState("RID"), 0), NZStr(dgTag.DataKeys(dgi.ItemIndex), ""), Nothing) <= 0 Then
                    strError &= IIf(strError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgi.Cells(0).Text, "")) & "\' contact group."
                End If
            Next

            If strError <> "" Then
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "adderror", "<script>alert('" & strError & "');</script>")
            End If

            ' The grid now has at least one row, so it is shown even if LoadTag had hidden it.
            dgTag.Visible = True

        End If

        grouproles.Text = ""
    End Sub


    Private Sub txtPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPostalCode.TextChanged

        ' An empty country value, such as the "-- Select --" entry, compares equal to Nothing in
        ' VB, so the lookup then uses "Singapore".
        If Me.ddlCountry.SelectedValue = Nothing Then
            Me.ddlCountry.SelectedValue = "Singapore"
        End If

        Dim strRoad As String = ""
        Dim strBuilding As String = ""
        Call GetAddressFromCountryPostalCode(Me.ddlCountry.SelectedValue, Me.txtPostalCode.Text, strRoad, Me.txtAddrP2.Text, strBuilding, Me.txtAddrP3.Text, "")
        txtAddrP1.Text = Trim(strRoad & " " & strBuilding)

        ' Sets the change-tracking handler on the postal code box again, and puts the cursor on
        ' the second address line after the postback.
        txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
        txtAddrP2.Focus()

    End Sub

End Class

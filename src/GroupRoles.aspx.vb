' Shows one group's roles and the people who hold them. The user can filter the people by role,
' assign a person to a role, remove a person or request a removal, and delete roles. Each load
' fetches the current person's permissions for the group, then RefreshCurRolePermissions derives
' flags for the selected role. The selected RoleName and TagName survive postbacks in ViewState,
' and an empty RoleName means the "Everyone" level. RefreshPage builds the role dropdown, the role
' list and the paged person grid. The grid handlers read the permission flags both to choose which
' buttons to render and to re-check commands when they arrive.
Imports System.Data.SqlClient
Imports System.Data


Public Class GroupRoles
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Client script that posts the page back with the argument "MyCustomArgument"; Page_Load
    ''' treats that argument as a request to rebuild the whole page.
    ''' </summary>
    Public PostBackStr As String
    Private GroupID As Integer
    Private GroupRolesDT As DataTable

    ''' <summary>
    ''' The permission fields from here down are passed to GetGroupRolePgPermissions on every load;
    ''' nothing else in this class assigns them.
    ''' </summary>
    Private CanViewGroup As Boolean
    Private CanAddGroupRole As Boolean
    Private CanEditDelGroupRole As Boolean
    Private CanRemoveAllGroupRolesFrPerson As Boolean
    Private CanSelectPerson As Boolean
    Private EditPersonURL As String
    Private EditPersonURL_Width As Integer
    Private EditPersonURL_Height As Integer
    ''' <summary>
    ''' Role names the user may assign; IsInAllowedRoleAssgn matches them case-insensitively, and
    ''' empty entries are left out of the dropdown.
    ''' </summary>
    Private AllowedRoleAssgn() As String
    Private RoleDelRequestDesc As String
    Private CanRequestRemoveAllGroupRolesFrPerson As Boolean
    Private AllowedRoleDelRequest() As String

    ''' <summary>
    ''' Both are empty at the group ("Everyone") level and set together when a role is picked in
    ''' dgRoleNames; Page_Load restores them from ViewState.
    ''' </summary>
    Private TagName As String
    Private RoleName As String


    'Calculated here
    Private RoleNameIsInAllowedRoleAssgn As Boolean
    ''' <summary>
    ''' Set only by RefreshCurRolePermissions; at the Everyone level they copy the group-wide remove
    ''' and request-remove permissions rather than checking a role name.
    ''' </summary>
    Private RoleNameIsInAllowedRoleDelRequest As Boolean

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The reference is rebuilt each load so client code always has a current postback call to
        ' embed.
        PostBackStr = Page.ClientScript.GetPostBackEventReference(Me, "MyCustomArgument")

        lblError.Text = ""
        ' A missing or non-numeric GroupID ends up as 0, which RefreshPage treats as "no access".
        GroupID = NZInt(Request.QueryString("GroupID"), 0)

        TagName = NZStr(ViewState("TagName"), "")
        RoleName = NZStr(ViewState("RoleName"), "")

        ' Must run before RefreshCurRolePermissions and before any event handler, because every
        ' visibility and permission check below reads these fields.
        GetGroupRolePgPermissions(GetCurrentPersonID, GroupID, CanViewGroup, CanAddGroupRole, CanEditDelGroupRole, CanRemoveAllGroupRolesFrPerson, CanSelectPerson, EditPersonURL, EditPersonURL_Width, EditPersonURL_Height, AllowedRoleAssgn, RoleDelRequestDesc, CanRequestRemoveAllGroupRolesFrPerson, AllowedRoleDelRequest)
        RefreshCurRolePermissions()

        ' Reset each request so role and Everyone counts are shown only when lnkGetCount_Click
        ' sets it to 1 later in the same request.
        ViewState("GroupCount") = 0

        If Not IsPostBack Then
            RefreshPage()
        Else
            'Check for custom arguments
            Dim eventArg As String = Request(postEventArgumentID)
            ' Ordinary postbacks from grid or button events skip RefreshPage; only the custom
            ' argument forces a full rebuild.
            If eventArg = "MyCustomArgument" Then
                RefreshPage()
            End If
        End If

    End Sub

    Private Sub RefreshPage()
        ' Without a positive GroupID and view permission, the client gets an alert and the top
        ' window is closed.
        If GroupID > 0 And CanViewGroup Then
            rlbtnAddRoles.URL = "AddRoles.aspx?GID=" & GroupID

            _Populate_ddlRoles()

            LoadRoleList()
            LoadPersonsInRole()
        Else
            ClientScript.RegisterClientScriptBlock(Page.GetType, "1", "alert('You do not have permission to view this page.');top.close();", True)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the assign dropdown with a leading blank item; the local RoleName below shadows the
    ''' field, so the current selection is not touched.
    ''' </summary>
    Private Sub _Populate_ddlRoles()
        Dim RoleName As String

        ddlRoles.Items.Clear()
        ddlRoles.Items.Add("")
        For Each RoleName In AllowedRoleAssgn
            If Len(RoleName) > 0 Then
                ddlRoles.Items.Add(RoleName)
            End If
        Next
        ' Example: AllowedRoleAssgn = {"", "Leader"} yields items "", "Leader", a count of 2, so
        ' the assign panel is shown; an all-empty list leaves only the blank item and hides it.
        If ddlRoles.Items.Count > 1 Then
            pnlAssignRole.Visible = True
            btnAssign.Visible = True
        Else
            pnlAssignRole.Visible = False
            btnAssign.Visible = False
        End If
    End Sub

    Private Sub LoadRoleList()
        Dim DT As DataTable = Nothing
        ' A mask of -1 is passed so that every role name of the group is loaded.
        Dim bm As iCtcGroups.GroupBitMask = -1  'Load all names of this group.
        Dim liCount_GrpRoles As Integer

        If Len(RoleName) = 0 Then
            lblCurrentRole.Text = "Everyone"
        Else
            lblCurrentRole.Text = RoleName
        End If

        liCount_GrpRoles = iCtcGroups.GetGroupRoleNames(DT, GroupID, bm, lblError.Text)

        ' When no roles come back, the grid is not rebound and keeps whatever it held before.
        If liCount_GrpRoles > 0 Then
            lnkEveryone.Text = "Everyone"
            ' The Everyone count is only computed after lnkGetCount was clicked in this request.
            If ViewState("GroupCount") = 1 Then lnkEveryone.Text &= " (" & CountEveryone() & ")"
            dgRoleNames.DataSource = DT
            dgRoleNames.DataBind()
        End If

        ' Columns 2 and 3 hold the edit and delete controls for each role.
        dgRoleNames.Columns(2).Visible = CanEditDelGroupRole
        dgRoleNames.Columns(3).Visible = CanEditDelGroupRole
        rlbtnAddRoles.Visible = CanAddGroupRole
    End Sub

    ''' <summary>
    ''' Person grid query for the current level. With GroupID 7 and no TagName the filter reads
    ''' "PR.RoleID IN (SELECT RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON
    ''' RT.TagName = GR.TagName AND GR.GroupID = 7)". A TagName narrows it to that one tag.
    ''' </summary>
    Private Sub LoadPersonsInRole(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)
        lblNoRecords.Text = ""

        Dim Paging As New DGPaging2(dgRoles, pnlPaging, lblNoRecords)

        Paging.strFields = "PR.RoleID, PR.DisplayName, PR.Tel1, PR.Mobile, PR.Email1"
        Paging.strFrom = "vwCtcPRoles PR"

        Paging.strWhere = "PR.RoleID IN " _
                        & "(SELECT RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR " _
                            & "ON RT.TagName = GR.TagName AND GR.GroupID = " & NZInt(GroupID, 0) _
                            & IIf(Len(TagName) > 0, " AND RT.TagName= " & SQLQuotes(TagName, DBType.DBStringN), "") _
                            & ")"

        Paging.strKeyField = "PR.RoleID"
        Paging.strOrderBy = "PR.DisplayName ASC"
        ' Writes the composed statement into the lit control.
        Me.lit.Text = "SELECT " & Paging.strFields & " FROM " & Paging.strFrom _
                        & " WHERE " & Paging.strWhere & " ORDER BY " & Paging.strOrderBy

        ' RegenGridOnly keeps the page chosen in cmbPage; every other option passes -1 and lets
        ' DGPaging2 pick the page for the move.
        If PagingOpt = DGPaging2.Paging.RegenGridOnly Then
            Paging.GenGrid(PagingOpt, True, NZInt(cmbPage.SelectedValue, 0))
        Else
            Paging.GenGrid(PagingOpt, True, -1)
        End If


        ' The paging bar appears only when there is more than one page, and the grid appears when
        ' cmbPage has at least one page.
        pnlPaging.Visible = cmbPage.Items.Count > 1
        pnlRoles.Visible = cmbPage.Items.Count > 0
        dgRoles.Visible = pnlRoles.Visible

        ' Column 5 is the select link and column 6 is the remove or request-remove button; the
        ' Everyone level uses group-wide rights, a role level uses that role's rights.
        dgRoles.Columns(5).Visible = CanSelectPerson
        If Len(RoleName) > 0 Then
            dgRoles.Columns(6).Visible = RoleNameIsInAllowedRoleAssgn OrElse RoleNameIsInAllowedRoleDelRequest
        Else
            dgRoles.Columns(6).Visible = CanRemoveAllGroupRolesFrPerson OrElse CanRequestRemoveAllGroupRolesFrPerson
        End If
    End Sub

    ''' <summary>
    ''' Fills each data row (header and footer are skipped): the person link, the involved-roles
    ''' label and the remove button matching the user's rights.
    ''' </summary>
    Private Sub dgRoles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRoles.ItemDataBound
        Dim btn As iControls.ConfirmationLinkButton
        Dim lbl As Label
        Dim rlbtnDisp As IGWebAppSecure.RedirectLinkButton


        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then


            lbl = CType(e.Item.FindControl("lblRoles"), Label)
            rlbtnDisp = CType(e.Item.FindControl("rlbtnDisp"), IGWebAppSecure.RedirectLinkButton)


            rlbtnDisp.Text = NZStr(e.Item.DataItem("DisplayName"), "")
            ' The name links to the edit page only when EditPersonURL is set. Example:
            ' "Edit.aspx", row key 42 and group 7 give "Edit.aspx?RID=42&GID=7". Otherwise the
            ' link is disabled.
            If Len(EditPersonURL) > 0 Then
                rlbtnDisp.Resizable = True
                rlbtnDisp.PHeight = EditPersonURL_Height
                rlbtnDisp.PWidth = EditPersonURL_Width
                rlbtnDisp.URL = EditPersonURL & "?RID=" & NZInt(dgRoles.DataKeys(e.Item.ItemIndex), 0) & "&GID=" & GroupID
            Else
                rlbtnDisp.Redirect = False
                rlbtnDisp.Enabled = False
            End If


            ' One scalar query runs per row to get the involved-roles text for this person in this
            ' group.
            Dim StrSQL As String = "SELECT dbo.fnCtc_GetInvolvedRoles(" & NZInt(e.Item.DataItem("RoleID"), 0) & ", " & NZInt(GroupID, 0) & ");"
            lbl.Text = NZStr(ExecSQLScalar(StrSQL, 240, False, ""), "")


            'Delete / Request delete.
            If Len(RoleName) = 0 Then
                'Still in lvl 1, i.e. overall group role (details), not specific role.

                'Does the person even have permission to del? If no then no need to show the command button(s).
                If CanRemoveAllGroupRolesFrPerson = False AndAlso CanRequestRemoveAllGroupRolesFrPerson = False Then GoTo SkipDelBtn
            Else
                'Inside a specific RoleName
                If RoleNameIsInAllowedRoleAssgn = False AndAlso RoleNameIsInAllowedRoleDelRequest = False Then GoTo SkipDelBtn
            End If

            ' Reached only when the checks above found some remove right; direct removal wins over
            ' a removal request when both flags are set.
            btn = CType(e.Item.FindControl("cmdDel"), iControls.ConfirmationLinkButton)
            If RoleNameIsInAllowedRoleAssgn Then
                btn.Text = "Remove"
                btn.CommandName = "Del"
                If Len(RoleName) > 0 Then
                    btn.ConfirmationMessage = "Please confirm action: " & btn.Text & " (" & rlbtnDisp.Text & " from " & RoleName & ")"
                Else
                    btn.ConfirmationMessage = "Please confirm action: " & btn.Text & " (" & rlbtnDisp.Text & " from Group)"
                End If

            ElseIf RoleNameIsInAllowedRoleDelRequest Then
                btn.Text = RoleDelRequestDesc
                btn.CommandName = "RequestDel"
                If Len(RoleName) > 0 Then
                    btn.ConfirmationMessage = "Please confirm action: " & btn.Text & " (" & rlbtnDisp.Text & " from " & RoleName & ")"
                Else
                    btn.ConfirmationMessage = "Please confirm action: " & btn.Text & " (" & rlbtnDisp.Text & " from Group)"
                End If

            Else
                'Probably access/del right was revoked.
                btn.Text = ""
                btn.CommandName = ""
                btn.ConfirmationMessage = ""

            End If

SkipDelBtn:
            'End Delete


        End If


    End Sub

    ''' <summary>
    ''' Handles row commands. The row key is the PR.RoleID of the person, and removal rights are
    ''' checked again here rather than relying only on which buttons were rendered.
    ''' </summary>
    Private Sub dgRoles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoles.ItemCommand
        Dim PersonID As Integer

        PersonID = NZInt(dgRoles.DataKeys(e.Item.ItemIndex), 0)
        If PersonID > 0 Then
            Dim btn As iControls.ConfirmationLinkButton = CType(e.Item.FindControl("cmdDel"), iControls.ConfirmationLinkButton)
            If e.CommandName = "Del" Then
                '--- RemovePersonFromGroup
                Dim rlbtnDisp As IGWebAppSecure.RedirectLinkButton = CType(e.Item.FindControl("rlbtnDisp"), IGWebAppSecure.RedirectLinkButton)

                If Len(RoleName) = 0 Then       'Means admin is still in lvl 1, i.e. overall group role (details), not specific role.
                    'We can safely assume the command is coming from each person's name as individual
                    '  acl of a command at lvl beyond this has already been taken care off in _ItemDataBound by not even enabling del
                    '  command for items that can't be delete.

                    If (CanRemoveAllGroupRolesFrPerson) Then
                        ' Group-level removal reloads the current page of the grid, and the
                        ' success text is shown only if the call left no error text.
                        If iCtcGroups.RemovePersonFromGroup(PersonID, GroupID, lblError.Text, Nothing) > 0 Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            If Len(lblError.Text) = 0 Then
                                lblError.Text = rlbtnDisp.Text & " has been removed from the group.<br/>" & lblError.Text
                            End If
                        End If
                    Else
                        lblError.Text &= "You do not have permission to remove this person from the group.<br/>"
                    End If

                Else
                    ' Role-level removal re-checks the role name against AllowedRoleAssgn, not the
                    ' flag computed on load.
                    If IsInAllowedRoleAssgn(RoleName) Then
                        If iCtcGroups.RemovePersonFromGroupRole(PersonID, GroupID, RoleName, lblError.Text, Nothing) > 0 Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            lblError.Text = rlbtnDisp.Text & " has been removed from role: " & RoleName & ".<br/>" & lblError.Text
                        End If
                    Else
                        lblError.Text &= "You do not have permission to remove this person from the group/role specified.<br/>"
                    End If
                End If      '---- RemovePersonFromGroup


            ElseIf e.CommandName = "RequestDel" Then
                '----- RequestRemovePersonFromGroup
                Dim rlbtnDisp As IGWebAppSecure.RedirectLinkButton = CType(e.Item.FindControl("rlbtnDisp"), IGWebAppSecure.RedirectLinkButton)

                If Len(RoleName) = 0 Then       'Means admin is still in lvl 1, i.e. overall group role (details), not specific role.
                    'We can safely assume the command is coming from each person's name as individual
                    '  acl of a command at lvl beyond this has already been taken care off in _ItemDataBound by not even enabling del
                    '  command for items that can't be delete.

                    If (CanRequestRemoveAllGroupRolesFrPerson) Then
                        ' At the group level the request is made with an empty role name; at the
                        ' role level the selected RoleName is passed.
                        If iCtcGroups.RequestRemovePersonFromGroupRole(PersonID, GroupID, "", lblError.Text) Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            If Len(lblError.Text) = 0 Then
                                lblError.Text = "A message has been sent requesting " & rlbtnDisp.Text & " to be removed from the group.<br/>" & lblError.Text
                            End If
                        End If
                    Else
                        lblError.Text &= "You do not have permission to request removal of this person from the group.<br/>"
                    End If

                Else
                    If IsInAllowedRoleDelRequest(RoleName) Then
                        If iCtcGroups.RequestRemovePersonFromGroupRole(PersonID, GroupID, RoleName, lblError.Text) Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            lblError.Text = "A message has been sent requesting " & rlbtnDisp.Text & " to be removed from the role: " & RoleName & ".<br/>" & lblError.Text
                        End If
                    Else
                        lblError.Text &= "You do not have permission to request removal of this person from the group/role specified.<br/>"
                    End If
                End If  'RequestRemovePersonFromGroup


            ElseIf e.CommandName = "SelectDisp" Then
                ' Kept in both the control and ViewState so btnAddRole_Click can still find the
                ' chosen person on a later postback.
                txtRoleID.RoleID = PersonID
                ViewState("txtRoleID") = PersonID

            End If
        End If
    End Sub

    Private Sub btnAddRole_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAssign.Click
        If IsInAllowedRoleAssgn(ddlRoles.SelectedValue) Then
            ' Falls back to the person stored by SelectDisp when the control holds no positive ID.
            txtRoleID.RoleID = IIf(txtRoleID.RoleID > 0, txtRoleID.RoleID _
                                  , NZInt(ViewState("txtRoleID"), 0))
            ' Needs both a person and a non-blank role; otherwise nothing happens and no message
            ' is set.
            If txtRoleID.RoleID > 0 And Len(ddlRoles.SelectedValue) > 0 Then
                If iCtcGroups.AddPersonToGroupRole(txtRoleID.RoleID, GroupID, ddlRoles.SelectedValue, lblError.Text) > 0 Then
                    ' Cleared after success so the next assignment needs a fresh selection.
                    txtRoleID.RoleID = 0
                    ViewState.Remove("txtRoleID")
                    LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                    lblError.Text = "Assigned to role successfully.<br/>" & lblError.Text
                End If
            End If
        Else
            lblError.Text &= "You do not have permission to assign a person to this role.<br/>"
        End If

    End Sub

    Private Sub dgRoleNames_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoleNames.ItemCommand

        If e.CommandName = "Del" Then
            If CanEditDelGroupRole Then
                ' Local name shadows the field, so deletion uses the clicked row's key rather than
                ' the role currently being viewed.
                Dim RoleName As String = NZStr(dgRoleNames.DataKeys(e.Item.ItemIndex), "")
                If iCtcGroups.DeleteGroupRole(GroupID, RoleName, lblError.Text) > 0 Then
                    ' RefreshPage rebuilds the dropdown, role list and grid so the deleted role
                    ' disappears from all three.
                    RefreshPage()
                    lblError.Text = RoleName & " has been deleted.<br/>" & lblError.Text
                End If
            Else
                lblError.Text &= "You do not have permission to delete this group.<br/>"
            End If

        ElseIf e.CommandName = "loadRoleName" Then
            ' Switches to a role level: it looks up the role's tag, persists both values for later
            ' postbacks and syncs the dropdown to the role.
            RoleName = NZStr(dgRoleNames.DataKeys(e.Item.ItemIndex), "")
            TagName = NZStr(iCtcGroups.GetGroupRoleTagName(GroupID, RoleName, lblError.Text), "")
            ViewState("TagName") = TagName
            ViewState("RoleName") = RoleName

            lblCurrentRole.Text = RoleName
            AssignDDLValue(RoleName, ddlRoles, False, "", 0, True)

            ' Must precede LoadPersonsInRole, whose column 6 visibility reads the refreshed flags.
            RefreshCurRolePermissions()
            LoadPersonsInRole()
        End If
    End Sub

    Private Sub dgRoleNames_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRoleNames.ItemDataBound
        Dim rlbtnEdit As IGWebAppSecure.RedirectLinkButton
        Dim lnkRoleName As LinkButton

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            lnkRoleName = CType(e.Item.FindControl("lnkRoleName"), LinkButton)
            rlbtnEdit = CType(e.Item.FindControl("lbnEdit"), IGWebAppSecure.RedirectLinkButton)

            lnkRoleName.Text = NZStr(e.Item.DataItem("RoleName"), "")
            ' A per-tag count is appended only when counts were requested in this request.
            If ViewState("GroupCount") = 1 Then lnkRoleName.Text &= " (" & getCountPersonInGroup(e.Item.DataItem("TagName")) & ")"
            ' Adds the tag name (URL-encoded) and its display order to the edit link; the link is
            ' both disabled and non-redirecting without edit rights.
            rlbtnEdit.URL &= "?TN=" & HttpUtility.UrlEncode(e.Item.DataItem("TagName")) & "&DO=" & getDispOrder(e.Item.DataItem("TagName"))
            rlbtnEdit.Redirect = CanEditDelGroupRole
            rlbtnEdit.Enabled = CanEditDelGroupRole
        End If

    End Sub


    ''' <summary>
    ''' Returns to the Everyone level by clearing the role and tag in fields and ViewState, then
    ''' recomputes rights and reloads the grid.
    ''' </summary>
    Protected Sub lnkEveryone_Click(sender As Object, e As EventArgs) Handles lnkEveryone.Click
        RoleName = ""
        TagName = ""
        ViewState("TagName") = TagName
        ViewState("RoleName") = RoleName

        lblCurrentRole.Text = "Everyone"
        AssignDDLValue("", ddlRoles, False, "", 0, True)
        RefreshCurRolePermissions()
        LoadPersonsInRole()
    End Sub

    ''' <summary>
    ''' Counts joined rows, so a person is counted once per matching tag. With an empty TagName
    ''' every tag of the group is included.
    ''' </summary>
    Private Function getCountPersonInGroup(ByVal TagName As String) As Integer
        Dim StrSQL As String

        StrSQL = "SELECT Count(*) FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName AND GR.GroupID = " & GroupID _
                & IIf(Len(TagName) > 0, " AND RT.TagName=" & SQLQuotes(TagName, DBType.DBStringN), "")


        Return NZInt(ExecSQLScalar(StrSQL, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' DISTINCT over the person columns counts someone with several tags in the group once.
    ''' Example: one person in two tags adds 2 to the per-role counts but 1 here.
    ''' </summary>
    Private Function CountEveryone() As Integer
        Dim StrSQL As String
        StrSQL = " SELECT Count(RoleID) FROM (SELECT DISTINCT PR.RoleID, PR.DisplayName, PR.Tel1, PR.Mobile, PR.Email1 FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName AND GR.GroupID = " & GroupID & ") CountGroup"
        Return NZInt(ExecSQLScalar(StrSQL, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' Returns 0 through the NZInt fallback when the query returns no value.
    ''' </summary>
    Private Function getDispOrder(ByVal TagName As String) As Integer
        Dim StrSQL As String
        StrSQL = "SELECT DispOrder FROM tblCtcTagNames WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN)
        Return NZInt(ExecSQLScalar(StrSQL, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' The four navigation buttons each pass their own paging move to LoadPersonsInRole.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles FirstPage.Click
        LoadPersonsInRole(DGPaging2.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles PrevPage.Click
        LoadPersonsInRole(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles NextPage.Click
        LoadPersonsInRole(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LastPage.Click
        LoadPersonsInRole(DGPaging2.Paging.GotoLastPage)
    End Sub


    ''' <summary>
    ''' A page picked in the dropdown is applied through RegenGridOnly, which reads
    ''' cmbPage.SelectedValue.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' The flag set here lasts only for this request, because the next Page_Load resets it to 0.
    ''' </summary>
    Private Sub lnkGetCount_Click(sender As Object, e As EventArgs) Handles lnkGetCount.Click
        ViewState("GroupCount") = 1
        LoadRoleList()
    End Sub

    ''' <summary>
    ''' Must run after the permission fields are loaded and again whenever RoleName changes.
    ''' </summary>
    Private Sub RefreshCurRolePermissions()
        If Len(RoleName) > 0 Then
            RoleNameIsInAllowedRoleAssgn = IsInAllowedRoleAssgn(RoleName)
            RoleNameIsInAllowedRoleDelRequest = IsInAllowedRoleDelRequest(RoleName)
        Else
            ' The first "=" assigns and the second compares, so each flag takes the Boolean value
            ' of the matching group-wide permission.
            RoleNameIsInAllowedRoleAssgn = CanRemoveAllGroupRolesFrPerson = True
            RoleNameIsInAllowedRoleDelRequest = CanRequestRemoveAllGroupRolesFrPerson = True
        End If
    End Sub


    ''' <summary>
    ''' Case-insensitive match through CompareMethod.Text; an empty name always returns False.
    ''' </summary>
    Private Function IsInAllowedRoleAssgn(ByVal RoleNameToCheck As String) As Boolean
        Dim Name As String

        If Len(RoleNameToCheck) > 0 Then
            For Each Name In AllowedRoleAssgn
                If StrComp(Name, RoleNameToCheck, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same rule as IsInAllowedRoleAssgn, applied to the list of roles whose removal may be
    ''' requested.
    ''' </summary>
    Private Function IsInAllowedRoleDelRequest(ByVal RoleNameToCheck As String) As Boolean
        Dim Name As String

        If Len(RoleNameToCheck) > 0 Then
            For Each Name In AllowedRoleDelRequest
                If StrComp(Name, RoleNameToCheck, CompareMethod.Text) = 0 Then
                    Return True
                End If
            Next
        End If

        Return False
    End Function
End Class

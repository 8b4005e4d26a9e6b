' Manages the people and roles of one group, whose ID comes from the query string. Each request
' reloads the current user's permissions for that group, restores the selected role and tag from
' ViewState, and derives the per-role flags before any handler runs. A first visit builds the
' page. A postback either rebuilds it, removes a person through the custom GroupRoleRemove
' postback, or runs grid, button and paging handlers. Choosing a role in dgRoleNames stores
' RoleName and TagName, which filter the people grid (dgRoles) and decide which remove or request
' action each row offers.
Imports iControls
Imports IGWebAppSecure
Imports System.Web.UI.WebControls


Public Class GroupRoles2
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Client script that posts the page back with the argument MyCustomArgument; Page_Load treats
    ''' that argument as a request to rebuild the whole page.
    ''' </summary>
    Public PostBackStr As String
    Private GroupID As Integer
    Private GroupRolesDT As DataTable
    ''' <summary>
    ''' Permission flags are passed to GetGroupRolePgPermissions on every request and are not kept
    ''' in ViewState, so they always reflect the current load.
    ''' </summary>
    Private CanViewGroup As Boolean, CanAddGroupRole As Boolean, CanEditDelGroupRole As Boolean
    Private CanRemoveAllGroupRolesFrPerson As Boolean, CanSelectPerson As Boolean
    Private EditPersonURL As String
    Private EditPersonURL_Width As Integer, EditPersonURL_Height As Integer
    ''' <summary>
    ''' Role names the user may assign, and may also remove from people; matching is
    ''' case-insensitive and empty entries are ignored.
    ''' </summary>
    Private AllowedRoleAssgn() As String
    Private RoleDelRequestDesc As String
    Private CanRequestRemoveAllGroupRolesFrPerson As Boolean
    Private AllowedRoleDelRequest() As String
    ''' <summary>
    ''' TagName and RoleName survive postbacks through ViewState; an empty RoleName means the
    ''' Everyone view.
    ''' </summary>
    Private TagName As String
    Private RoleName As String
    ''' <summary>
    ''' Derived by RefreshCurRolePermissions. With no role selected they copy the group-wide remove
    ''' and request-remove permissions.
    ''' </summary>
    Private RoleNameIsInAllowedRoleAssgn As Boolean
    Private RoleNameIsInAllowedRoleDelRequest As Boolean
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PostBackStr = Page.ClientScript.GetPostBackEventReference(Me, "MyCustomArgument")
        lblError.Text = ""
        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        ' These must be restored before RefreshCurRolePermissions, because that method reads
        ' RoleName.
        TagName = NZStr(ViewState("TagName"), "")
        RoleName = NZStr(ViewState("RoleName"), "")
        iCtcGroupRoles.GetGroupRolePgPermissions(GetCurrentPersonID, GroupID, CanViewGroup, CanAddGroupRole, CanEditDelGroupRole, CanRemoveAllGroupRolesFrPerson, CanSelectPerson, EditPersonURL, EditPersonURL_Width, EditPersonURL_Height, AllowedRoleAssgn, RoleDelRequestDesc, CanRequestRemoveAllGroupRolesFrPerson, AllowedRoleDelRequest)
        RefreshCurRolePermissions()
        ' Reset on every load, so the member counts appear only on the request where
        ' lnkGetCount_Click sets the value to 1. Load runs before click handlers, so that 1 is
        ' still in place when LoadRoleList reads it.
        ViewState("GroupCount") = 0
        If IsPostBack = False Then
            RefreshPage()
        Else
            ' Reads the posted event source and argument fields to route custom postbacks.
            Dim ctrlname As String = NZStr(Request(postEventSourceID), "")
            Dim argument As String = NZStr(Request(postEventArgumentID), "")

            ' The argument is tested first, so a MyCustomArgument postback refreshes the page
            ' whatever its source.
            If argument = "MyCustomArgument" Then
                RefreshPage()
            ElseIf ctrlname = "GroupRoleRemove" Then
                ' lblError.Text is a property passed ByRef, so VB copies the messages collected by
                ' the method back into the label after the call.
                _RemoveRoleCustom(argument, GroupID, lblError.Text)
            End If
        End If

    End Sub

    ''' <summary>
    ''' The argument holds three parts separated by "•": the person's RoleID, the role name in
    ''' Base64 UTF-8, and the removal reason. Fewer than three parts throws. An empty role part
    ''' means removal from the whole group. Otherwise the role must be in AllowedRoleAssgn, and both
    ''' paths need a non-blank reason.
    ''' </summary>
    Private Sub _RemoveRoleCustom(ByVal RemoveArgs As String, ByVal RemoveFromGroupID As Integer, ByRef ErrMsg As String)
        Dim result() As String = RemoveArgs.Split("•"c)

        Dim PersonID As Integer = NZInt(result(0), 0)
        ' Reverses the encoding that dgRoles_ItemDataBound puts into the RemoveGroupRole client
        ' call.
        Dim Role As String = System.Text.Encoding.UTF8.GetString(System.Convert.FromBase64String(result(1)))
        Dim RemoveReason As String = Trim(result(2))
        If Len(Role) = 0 Then
            If CanRemoveAllGroupRolesFrPerson Then
                If Len(RemoveReason) > 0 Then
                    ' A result above 0 counts as success. The grid then regenerates on the page
                    ' currently chosen in cmbPage.
                    If iCtcGroups.RemovePersonFromGroup(PersonID, RemoveFromGroupID, ErrMsg, RemoveReason) > 0 Then
                        LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                        ' The success text is written only when the call produced no messages,
                        ' unlike the role path below, which always prefixes it.
                        If Len(ErrMsg) = 0 Then ErrMsg = "Remove from group successful.<br/>" & ErrMsg
                    End If
                Else
                    ErrMsg = ErrMsg & "Please provide the removal reason to remove person from group.<br/>"
                    ' The missing-reason message is shown both in the label and as a browser
                    ' alert.
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "removalreason", "<script>alert('Please provide the removal reason to remove person from group.');</script>")
                End If
            Else
                ErrMsg = ErrMsg & "You do not have permission to remove this person from the group.<br/>"
            End If
        ElseIf __IsInAllowedRoleAssgn(Role) Then
            If Len(RemoveReason) > 0 Then
                If iCtcGroups.RemovePersonFromGroupRole(PersonID, RemoveFromGroupID, Role, ErrMsg, RemoveReason) > 0 Then
                    LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                    ErrMsg = "Remove from role: " & Role & " successful.<br/>" & ErrMsg
                End If
            Else
                ErrMsg = ErrMsg & "Please provide the removal reason to remove person from role.<br/>"
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "removalreason", "<script>alert('Please provide the removal reason to remove person from role.');</script>")
            End If
        Else
            ErrMsg = ErrMsg & "You do not have permission to remove this person from the group/role specified.<br/>"
        End If
    End Sub
    ''' <summary>
    ''' Needs a positive GroupID and view permission; otherwise it alerts and closes the top window.
    ''' The order fills the role dropdown, then the role list, then the people grid.
    ''' </summary>
    Private Sub RefreshPage()
        If GroupID > 0 And CanViewGroup Then
            rlbtnAddRoles.URL = "AddRoles.aspx?GID=" & GroupID
            _Populate_ddlRoles()
            LoadRoleList()
            LoadPersonsInRole()
        Else
            ClientScript.RegisterClientScriptBlock(Me.Page.GetType(), "1", "alert('You do not have permission to view this page.');top.close();", True)
        End If
    End Sub
    ''' <summary>
    ''' A leading blank item leaves no role preselected. The assign panel appears only when at least
    ''' one non-empty role exists: AllowedRoleAssgn {"", "Leader"} gives items "", "Leader", count
    ''' 2, so the panel is visible.
    ''' </summary>
    Private Sub _Populate_ddlRoles()
        ddlRoles.Items.Clear()
        ddlRoles.Items.Add("")
        For Each roleNm As String In AllowedRoleAssgn
            If Len(roleNm) > 0 Then ddlRoles.Items.Add(roleNm)
        Next
        If ddlRoles.Items.Count > 1 Then
            pnlAssignRole.Visible = True
            btnAssign.Visible = True
        Else
            pnlAssignRole.Visible = False
            btnAssign.Visible = False
        End If
    End Sub

    Private Sub LoadRoleList()

        If Len(RoleName) = 0 Then
            lblCurrentRole.Text = "Everyone"
        Else
            lblCurrentRole.Text = RoleName
        End If
        Dim rTbl As DataTable = Nothing
        ' Binds only when the call returns above 0; the column and button visibility below is set
        ' either way.
        If iCtcGroups.GetGroupRoleNames(rTbl, GroupID, iCtcGroups.GroupBitMask.All, lblError.Text) > 0 Then
            lnkEveryone.Text = "Everyone"
            ' Counting runs an extra query, so it happens only after lnkGetCount is clicked.
            If (ViewState("GroupCount") = 1) Then
                lnkEveryone.Text &= " (" & CountEveryone() & ")"
            End If

            dgRoleNames.DataSource = rTbl
            dgRoleNames.DataBind()
        End If
        ' Columns 2 and 3 are shown only to users who can edit or delete group roles; the indexes
        ' follow the grid's column order.
        dgRoleNames.Columns(2).Visible = CanEditDelGroupRole
        dgRoleNames.Columns(3).Visible = CanEditDelGroupRole
        rlbtnAddRoles.Visible = CanAddGroupRole
    End Sub
    ''' <summary>
    ''' By default the paging and the grid are both rebuilt from page one. RegenGridOnly keeps the
    ''' page currently selected in cmbPage, which is what the handlers use after changing data.
    ''' </summary>
    Private Sub LoadPersonsInRole(Optional ByVal PagingOpt As DGPaging2.Paging = DGPaging2.Paging.RegenPagingAndGrid)

        lblNoRecords.Text = ""

        Dim dgObj As New DGPaging2(dgRoles, pnlPaging, lblNoRecords)
        dgObj.strFields = "PR.RoleID, PR.DisplayName, PR.Tel1, PR.Mobile, PR.Email1"
        dgObj.strFrom = "vwCtcPRoles PR"
        ' Lists people whose RoleID has any tag linked to this group; when a tag is selected, only
        ' that tag counts. GroupID is forced to an integer and TagName goes through SQLQuotes.
        dgObj.strWhere = "PR.RoleID IN (SELECT RoleID FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON RT.TagName = GR.TagName AND GR.GroupID = " & NZInt(GroupID, 0) & IIf(Len(TagName) > 0, " AND RT.TagName= " & SQLQuotes(TagName, DBType.DBStringN), "") & ")"
        dgObj.strKeyField = "PR.RoleID"
        dgObj.strOrderBy = "PR.DisplayName ASC"
        ' The full query text is written to lit.
        lit.Text = "SELECT " & dgObj.strFields & " FROM " & dgObj.strFrom & " WHERE " & dgObj.strWhere & " ORDER BY " & dgObj.strOrderBy

        If PagingOpt = DGPaging2.Paging.RegenGridOnly Then
            ' -1 is passed for the other modes in place of a page number.
            dgObj.GenGrid(PagingOpt, True, NZInt(cmbPage.SelectedValue, 0))
        Else
            dgObj.GenGrid(PagingOpt, True, -1)
        End If
        ' Reads cmbPage after GenGrid: paging shows only with more than one page, and the grid
        ' hides when there are no pages.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnlRoles.Visible = (cmbPage.Items.Count > 0)
        dgRoles.Visible = pnlRoles.Visible
        ' Column 5 is the select action and column 6 the remove/request action. Column 6 follows
        ' the role flags when a role is selected, else the group-wide flags.
        dgRoles.Columns(5).Visible = Me.CanSelectPerson
        If Len(RoleName) > 0 Then
            dgRoles.Columns(6).Visible = (RoleNameIsInAllowedRoleAssgn Or RoleNameIsInAllowedRoleDelRequest)
        Else
            dgRoles.Columns(6).Visible = (Me.CanRemoveAllGroupRolesFrPerson Or Me.CanRequestRemoveAllGroupRolesFrPerson)
        End If

    End Sub

    Private Sub dgRoles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRoles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lblRoles As Label = CType(e.Item.FindControl("lblRoles"), Label)
            Dim rlbtnDisp As RedirectLinkButton = CType(e.Item.FindControl("rlbtnDisp"), RedirectLinkButton)
            rlbtnDisp.Text = NZStr(e.Item.DataItem("DisplayName"), "")
            ' Without an edit URL the name is shown as a disabled link. With EditPersonURL
            ' "X.aspx", row key 12 and group 5, the URL is "X.aspx?RID=12&GID=5".
            If Len(EditPersonURL) > 0 Then
                rlbtnDisp.Resizable = True
                rlbtnDisp.PHeight = EditPersonURL_Height
                rlbtnDisp.PWidth = EditPersonURL_Width
                rlbtnDisp.URL = EditPersonURL & "?" & "RID=" & NZInt(dgRoles.DataKeys(e.Item.ItemIndex), 0) & "&GID=" & GroupID
            Else
                rlbtnDisp.Redirect = False
                rlbtnDisp.Enabled = False
            End If
            ' Runs one scalar query per bound row to list that person's roles in this group.
            Dim CmdTxt As String = "SELECT dbo.fnCtc_GetInvolvedRoles(" & NZInt(e.Item.DataItem("RoleID"), 0) & ", " & NZInt(GroupID, 0) & ");"
            lblRoles.Text = NZStr(ExecSQLScalar(CmdTxt, 240, False, ""), "")
            ' Because RefreshCurRolePermissions copies the group-wide flags when no role is
            ' selected, both halves of this test amount to checking the two RoleNameIs flags.
            If (Len(RoleName) = 0 And (CanRemoveAllGroupRolesFrPerson Or CanRequestRemoveAllGroupRolesFrPerson)) Or (Len(RoleName) > 0 And (RoleNameIsInAllowedRoleAssgn Or RoleNameIsInAllowedRoleDelRequest)) Then
                Dim cmdDel As ConfirmationLinkButton = CType(e.Item.FindControl("cmdDel"), ConfirmationLinkButton)
                ' Assign permission wins over request permission. The client call gets the row key
                ' and the Base64 UTF-8 role name. With no role selected, the encoded name is
                ' empty, which _RemoveRoleCustom takes as removal from the whole group.
                If RoleNameIsInAllowedRoleAssgn Then
                    cmdDel.Text = "Remove"
                    cmdDel.CommandName = "Del"
                    cmdDel.ClientSideFuncCall = "RemoveGroupRole(" & NZInt(dgRoles.DataKeys(e.Item.ItemIndex), 0) & ",'" & System.Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(RoleName)) & "')"
                ElseIf RoleNameIsInAllowedRoleDelRequest Then
                    ' Request-only users get the configured description as button text and a
                    ' confirmation naming the person and the role.
                    cmdDel.Text = RoleDelRequestDesc
                    cmdDel.CommandName = "RequestDel"
                    If Len(RoleName) > 0 Then
                        cmdDel.ConfirmationMessage = "Please confirm action: " & cmdDel.Text & " (" & rlbtnDisp.Text & " from " & RoleName & ")"
                    Else
                        cmdDel.ConfirmationMessage = "Please confirm action: " & cmdDel.Text & " (" & rlbtnDisp.Text & " from Group)"
                    End If
                Else
                    cmdDel.Text = ""
                    cmdDel.CommandName = ""
                    cmdDel.ConfirmationMessage = ""
                End If
            End If
        End If
    End Sub

    Private Sub dgRoles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoles.ItemCommand
        ' The grid key is the person's RoleID; rows with a key of 0 are ignored.
        Dim RoleID As Integer = NZInt(dgRoles.DataKeys(e.Item.ItemIndex), 0)

        If RoleID > 0 Then
            Dim cmdDel As ConfirmationLinkButton = CType(e.Item.FindControl("cmdDel"), ConfirmationLinkButton)
            If e.CommandName = "Del" Then

            ElseIf e.CommandName = "RequestDel" Then
                Dim rlbtnDisp As RedirectLinkButton = CType(e.Item.FindControl("rlbtnDisp"), RedirectLinkButton)
                ' With no role selected, the request is for removal from the whole group, and the
                ' group-wide request permission applies.
                If Len(RoleName) = 0 Then
                    If Me.CanRequestRemoveAllGroupRolesFrPerson Then
                        If iCtcGroups.RequestRemovePersonFromGroupRole(RoleID, GroupID, "", lblError.Text) Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            If Len(lblError.Text) = 0 Then lblError.Text = "A message has been sent requesting " & rlbtnDisp.Text & " to be removed from the group." & "<br/>" & lblError.Text
                        End If
                    Else
                        lblError.Text &= "You do not have permission to request removal of this person from the group.<br/>"
                    End If
                Else
                    If __IsInAllowedRoleDelRequest(RoleName) Then
                        ' The call's result is tested as a Boolean; on success the grid
                        ' regenerates on the current page before the message is prefixed.
                        If iCtcGroups.RequestRemovePersonFromGroupRole(RoleID, GroupID, RoleName, lblError.Text) Then
                            LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                            lblError.Text = "A message has been sent requesting " & rlbtnDisp.Text & " to be removed from the role: " & RoleName & "." & "<br/>" & lblError.Text
                        End If
                    Else
                        lblError.Text &= "You do not have permission to request removal of this person from the group/role specified.<br/>"
                    End If
                End If
            ElseIf e.CommandName = "SelectDisp" Then
                ' Kept in ViewState as well, so btnAddRole_Click can fall back to it when the
                ' control's value is 0 on a later postback.
                txtRoleID.RoleID = RoleID
                ViewState("txtRoleID") = RoleID
            End If
        End If
    End Sub

    Private Sub btnAddRole_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAssign.Click
        ' The dropdown value is checked against the assignable list again on the server; a blank
        ' selection fails this check.
        If __IsInAllowedRoleAssgn(ddlRoles.SelectedValue) Then
            ' Prefers the control's current RoleID and uses the stored selection only when that is
            ' 0.
            txtRoleID.RoleID = IIf(txtRoleID.RoleID > 0, txtRoleID.RoleID, NZInt(ViewState("txtRoleID"), 0))
            If txtRoleID.RoleID > 0 And Len(ddlRoles.SelectedValue) > 0 Then
                If iCtcGroups.AddPersonToGroupRole(txtRoleID.RoleID, GroupID, ddlRoles.SelectedValue, lblError.Text) > 0 Then
                    ' After a successful assignment, both copies of the selection are cleared so
                    ' the same person isn't reassigned by accident.
                    txtRoleID.RoleID = 0
                    ViewState.Remove("txtRoleID")
                    LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
                    lblError.Text = "Assigned to role successfully." & "<br/>" & lblError.Text
                End If
            End If
        Else
            lblError.Text &= "You do not have permission to assign a person to this role.<br/>"
        End If
    End Sub


#Region " Group Roles From Others "


    Private Sub dgRoleNames_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRoleNames.ItemCommand
        If e.CommandName = "Del" Then
            If Me.CanEditDelGroupRole Then
                ' This local variable hides the TagName field, so deleting a role leaves the
                ' stored selection unchanged. The row key is passed to DeleteGroupRole as a tag
                ' name.
                Dim TagName As String = NZStr(Me.dgRoleNames.DataKeys(e.Item.ItemIndex), "")
                If iCtcGroups.DeleteGroupRole(GroupID, TagName, lblError.Text) > 0 Then
                    ' Rebinds the dropdown, the role list and the people grid, then prefixes the
                    ' deletion message to any messages the call produced.
                    Me.RefreshPage()
                    Me.lblError.Text = TagName & " has been deleted." & "<br/>" & Me.lblError.Text
                End If
            Else
                Me.lblError.Text &= "You do not have permission to delete this group." & "<br/>"
            End If
        ElseIf e.CommandName = "loadRoleName" Then

            ' Here the same row key is taken as the role name, and its tag is looked up. Both are
            ' stored in fields and ViewState before the permissions are recomputed and the grid is
            ' reloaded, and the grid reads both.
            Me.RoleName = NZStr(Me.dgRoleNames.DataKeys(e.Item.ItemIndex), "")
            Me.TagName = NZStr(iCtcGroups.GetGroupRoleTagName(GroupID, RoleName, lblError.Text), "")

            Me.ViewState("TagName") = Me.TagName
            Me.ViewState("RoleName") = Me.RoleName

            Me.lblCurrentRole.Text = Me.RoleName

            ' Selects the chosen role in ddlRoles so that assignments default to the role being
            ' viewed.
            AssignDDLValue(RoleName, ddlRoles, False, "", 0, True)

            RefreshCurRolePermissions()
            Me.LoadPersonsInRole()
        End If
    End Sub

    Private Sub dgRoleNames_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRoleNames.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            Dim lnkRoleName As LinkButton = CType(e.Item.FindControl("lnkRoleName"), LinkButton)

            Dim li As RedirectLinkButton = CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton)
            lnkRoleName.Text = NZStr(e.Item.DataItem("RoleName"), "")

            If (Me.ViewState("GroupCount") = 1) Then
                lnkRoleName.Text &= " (" & getCountPersonInGroup(e.Item.DataItem("TagName")) & ")"
            End If
            ' Appends to the URL already on the control. With tag "Leader" and display order 3,
            ' the URL ends "?TN=Leader&DO=3". The tag is URL-encoded, and a missing order becomes
            ' 0.
            li.URL = li.URL & "?TN=" & Web.HttpUtility.UrlEncode(e.Item.DataItem("TagName")) & "&DO=" & getDispOrder(e.Item.DataItem("TagName"))
            ' Users without edit/delete permission see the link but cannot follow it.
            li.Redirect = Me.CanEditDelGroupRole
            li.Enabled = Me.CanEditDelGroupRole
        End If
    End Sub
    ''' <summary>
    ''' Clears the role and tag filter in both fields and ViewState, resets the dropdown, recomputes
    ''' the flags as group-wide, and reloads the grid from page one.
    ''' </summary>
    Protected Sub lnkEveryone_Click(sender As Object, e As System.EventArgs) Handles lnkEveryone.Click
        Me.RoleName = ""
        Me.TagName = ""
        Me.ViewState("TagName") = Me.TagName
        Me.ViewState("RoleName") = Me.RoleName
        Me.lblCurrentRole.Text = "Everyone"
        AssignDDLValue("", Me.ddlRoles, False, "", 0, True)
        Me.RefreshCurRolePermissions()
        Me.LoadPersonsInRole()
    End Sub
    Private Function getCountPersonInGroup(TagName As String) As Integer
        ' Counts the joined person-tag rows without DISTINCT. When no tag is given, a person with
        ' two of the group's tags counts twice.
        Dim CmdTxt As String = "SELECT Count(*) FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName AND GR.GroupID = " & Me.GroupID & IIf(Len(TagName) > 0, " AND RT.TagName=" & SQLQuotes(TagName, DBType.DBStringN), "")
        Return NZInt(ExecSQLScalar(CmdTxt, 240, False, ""), 0)
    End Function
    Private Function CountEveryone() As Integer
        ' Counts distinct people across all of the group's tags. A person holding two of the
        ' group's tags counts once.
        Dim CmdTxt As String = " SELECT Count(RoleID) FROM (SELECT DISTINCT PR.RoleID, PR.DisplayName, PR.Tel1, PR.Mobile, PR.Email1 FROM vwCtcPRoles PR INNER JOIN tblCtcRoleTags RT ON PR.RoleID = RT.RoleID INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName AND GR.GroupID = " & Me.GroupID & ") CountGroup"
        Return NZInt(ExecSQLScalar(CmdTxt, 240, False, ""), 0)
    End Function
    Private Function getDispOrder(TagName As String) As Integer
        ' Returns 0 when the tag has no row or a null display order.
        Dim CmdTxt As String = "SELECT DispOrder FROM tblCtcTagNames WHERE TagName =" & SQLQuotes(TagName, DBType.DBStringN)
        Return NZInt(ExecSQLScalar(CmdTxt, 240, False, ""), 0)
    End Function
    ''' <summary>
    ''' Each paging button asks DGPaging2 to move to its page and rebuild the grid.
    ''' </summary>
    Private Sub FirstPage_Click(sender As Object, e As System.EventArgs) Handles FirstPage.Click
        Me.LoadPersonsInRole(DGPaging2.Paging.GotoFirstPage)
    End Sub
    Private Sub PreviousPage_Click(sender As Object, e As EventArgs) Handles PrevPage.Click
        Me.LoadPersonsInRole(DGPaging2.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(sender As Object, e As EventArgs) Handles NextPage.Click
        Me.LoadPersonsInRole(DGPaging2.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(sender As Object, e As EventArgs) Handles LastPage.Click
        Me.LoadPersonsInRole(DGPaging2.Paging.GotoLastPage)
    End Sub
    Private Sub cmbPage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPage.SelectedIndexChanged
        ' A direct page choice keeps that page, because RegenGridOnly reads cmbPage.
        Me.LoadPersonsInRole(DGPaging2.Paging.RegenGridOnly)
    End Sub

    Private Sub lnkGetCount_Click(sender As Object, e As EventArgs) Handles lnkGetCount.Click
        ' Sets the flag that LoadRoleList and dgRoleNames_ItemDataBound check before adding
        ' counts; Page_Load resets it on the next request.
        Me.ViewState("GroupCount") = 1
        LoadRoleList()
    End Sub
#End Region


#Region "Permission"


    ''' <summary>
    ''' Must run after the permissions and RoleName are loaded, and again whenever RoleName changes.
    ''' The row actions in LoadPersonsInRole and dgRoles_ItemDataBound depend on the flags it sets.
    ''' </summary>
    Private Sub RefreshCurRolePermissions()
        If Len(RoleName) > 0 Then
            Me.RoleNameIsInAllowedRoleAssgn = __IsInAllowedRoleAssgn(RoleName)
            Me.RoleNameIsInAllowedRoleDelRequest = __IsInAllowedRoleDelRequest(RoleName)
        Else
            Me.RoleNameIsInAllowedRoleAssgn = Me.CanRemoveAllGroupRolesFrPerson
            Me.RoleNameIsInAllowedRoleDelRequest = Me.CanRequestRemoveAllGroupRolesFrPerson
        End If
    End Sub

    ''' <summary>
    ''' Case-insensitive match, so "leader" matches "Leader". An empty name always returns False,
    ''' even if the list holds an empty entry.
    ''' </summary>
    Private Function __IsInAllowedRoleAssgn(ByVal RoleNameToCheck As String) As Boolean
        If Len(RoleNameToCheck) > 0 Then
            For Each roleNm As String In AllowedRoleAssgn
                If StrComp(roleNm, RoleNameToCheck, vbTextCompare) = 0 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
    ''' <summary>
    ''' Same rules as __IsInAllowedRoleAssgn, checked against the roles for which the user may only
    ''' request removal.
    ''' </summary>
    Private Function __IsInAllowedRoleDelRequest(ByVal RoleNameToCheck As String) As Boolean
        If Len(RoleNameToCheck) > 0 Then
            For Each item As String In Me.AllowedRoleDelRequest
                If StrComp(item, RoleNameToCheck, vbTextCompare) = 0 Then
                    Return True
                End If
            Next
        End If
        Return False
    End Function
#End Region

End Class

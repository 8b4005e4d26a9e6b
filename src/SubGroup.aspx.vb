Imports System.Web
Imports System.Data
Imports System.Web.Security
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI
Imports modGroup = draraVel.iCtcGroups

Public Class SubGroup
    Inherits System.Web.UI.Page
    Dim GroupType As String
    Dim GroupID, SubGroupID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The parent group comes from the GroupID query-string value, with 0 when it is missing or
        ' not a number. Its type is looked up again on every request, including postbacks.
        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        GroupType = iCtcGroups.GetGroupType(GroupID)
        If Not Page.IsPostBack Then
            popDdlGroups(GroupType)
        End If
    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        lblError.Text = String.Empty
        If Page.IsValid Then
            For Each tr As GridViewRow In dgRoles.Rows
                ' A row whose hidden SpecialRole cell (column 4) is true must have a person
                ' picked, meaning a RoleID of 1 or more. The first row that fails stops the save
                ' before any group is created.
                If NZBool(tr.Cells(4).Text, False) And DirectCast(tr.FindControl("actbDef"), draraVelPickerACTB).RoleID < 1 Then
                    lblError.Text = NZStr(tr.Cells(1).Text, "") & " is required <BR>"
                    Exit Sub
                End If
            Next

            ' SubGroupID is a page field that is not kept across postbacks, so it is 0 here and a
            ' new group is created.
            If SubGroupID < 1 Then
                ' The group code joins the selected type value, a dot and the next GroupID. For
                ' example, type "T" with a current maximum GroupID of 41 gives "T.42".
                SubGroupID = iCtcGroups.CreateGroup(txtName.Text, txtDesc.Text, NZStr(ddlGroupType.SelectedValue, "") & "." & getMaxGroupID(), NZStr(ddlGroupType.SelectedValue, ""), Nothing, lblError.Text)
                ' Links the new group under the parent group taken from the query string.
                iCtcGroups.CreateGroupHierarchy(GroupID, SubGroupID, lblError.Text)
            End If

            If SubGroupID > 0 Then
                Dim GroupRoleName As String
                Dim actbdef As draraVelPickerACTB
                Dim cbCreate As CheckBox
                Dim lblGroupDepth, lblGroupRoleBitMask As Label
                Dim AutoPopPerson As Boolean
                For Each tr As GridViewRow In dgRoles.Rows
                    GroupRoleName = NZStr(tr.Cells(1).Text, "")
                    cbCreate = DirectCast(tr.FindControl("chkCreate"), CheckBox)
                    actbdef = DirectCast(tr.FindControl("actbDef"), draraVelPickerACTB)
                    AutoPopPerson = NZBool(tr.Cells(4).Text, False)
                    lblGroupRoleBitMask = DirectCast(tr.FindControl("lblGroupRoleBitMask"), Label)
                    lblGroupDepth = DirectCast(tr.FindControl("lblGroupDepth"), Label)

                    ' Repeats the required-person check for each row while the roles are being
                    ' created.
                    If AutoPopPerson And actbdef.RoleID < 1 Then
                        lblError.Text = GroupRoleName & " is required <BR>"
                        Exit Sub
                    End If


                    ' Roles are created only for checked rows. The bitmask and depth are read back
                    ' from the hidden labels that RowDataBound filled.
                    If cbCreate.Checked Then
                        iCtcGroups.CreateGroupRole3(SubGroupID, GroupRoleName, NZInt(lblGroupRoleBitMask.Text, 0), NZInt(lblGroupDepth.Text, 0), False, lblError.Text)

                        If actbdef.RoleID > 0 Then
                            iCtcGroups.AddPersonToGroupRole2(actbdef.RoleID, SubGroupID, GroupRoleName, False, lblError.Text)
                        End If
                    End If

                Next

                ' Asks the window that opened this page to refresh itself.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "myScript", "<script>opener.refreshPage()</script>")
            End If
        End If

        ' This sits outside the Page.IsValid block, so it runs whenever a group ID above 0 is
        ' held. It calls the stored procedure for the new group, then shows the group's type and
        ' name in an alert and closes the window.
        If SubGroupID > 0 Then
            Dim strsql As String = "EXEC dbo.spCtc_NewGroupCreated " & SubGroupID
            ExecSQLNonQuery(strsql, 240, False, "")
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "1", "alert('" + ScriptQuotes(iCtcGroups.GetGroupType(SubGroupID)) + ":" + ScriptQuotes(txtName.Text) + " has been created');" + "self.close();", True)
        End If

    End Sub

    Private Sub popDdlGroups(ByVal GroupType As String)
        ' Reads the group-type choices from the lookup table's GRPTYPE category. The list gets a
        ' "- Select a group type -" first entry with an empty value.
        Dim strSQL As String = "SELECT LookUpKey,Description FROM tblCtcLookup WHERE LookUpCat ='GRPTYPE'"
        ddlGroupType.SQLString = strSQL
        ddlGroupType.ConnectionString = ConnStr
        ddlGroupType.Populate(True, "- Select a group type -", "")

    End Sub

    Private Sub popDGRoles(ByVal GroupType As String)
        ' Loads the role template for the chosen type, sorted by DispOrder.
        Dim strsql As String = "SELECT GroupRole,DispOrder,SpecialRole,GroupRoleBitMask,Depth FROM tblCtcGroupRolesTemplate WHERE Type=" & SQLQuotes(GroupType, DBType.DBStringN) & " ORDER By DispOrder"
        Dim dt As New DataTable
        Dim icount As Integer = ExecSQLDR(strsql, dt, 240, False, "")
        If icount > 0 Then
            dgRoles.DataSource = dt
            dgRoles.DataBind()
        Else
            ' When no rows match, an empty source is bound so any roles shown for an earlier type
            ' are cleared.
            dgRoles.DataSource = ""
            dgRoles.DataBind()
        End If
    End Sub

    Protected Sub ddlGroupType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlGroupType.SelectedIndexChanged
        ' Picking a different type rebuilds the role grid for that type.
        popDGRoles(NZStr(ddlGroupType.SelectedValue, ""))
    End Sub

    Public Function getMaxGroupID() As Integer
        ' On an empty table MAX returns NULL, and NZInt turns that into 0.
        Dim strSQL As String = "SELECT MAX(GroupID)+ 1 FROM tblCtcGroups"
        Dim MaxGroupID As Integer = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
        Return MaxGroupID
    End Function


    Private Sub dgRoles_RowCommand(sender As Object, e As GridViewCommandEventArgs) Handles dgRoles.RowCommand
        On Error Resume Next
        ' The command button's parent's parent is taken to be the grid row. On Error Resume Next
        ' lets a failed cast or lookup pass without an exception.
        Dim gvRow As System.Web.UI.WebControls.GridViewRow = DirectCast(DirectCast(e.CommandSource, System.Web.UI.Control).Parent.Parent, System.Web.UI.WebControls.GridViewRow)
        Dim actbdef = DirectCast(gvRow.FindControl("actbDef"), draraVelPickerACTB)
        If e.CommandName = "ClearText" Then
            ' A RoleID of -1 is below 1, so the save checks treat the picker as having no person.
            actbdef.RoleID = -1
        End If
    End Sub
    Private Sub dgRoles_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles dgRoles.RowDataBound
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow
                Dim GroupRoleName As String
                Dim actbdef As draraVelPickerACTB
                Dim cbCreate As CheckBox
                Dim AutoPopPerson As Boolean
                Dim lblGroupDepth, lblGroupRoleBitMask As Label

                GroupRoleName = NZStr(e.Row.Cells(1).Text, "")
                ''--- Find My Control 
                cbCreate = DirectCast(e.Row.FindControl("chkCreate"), CheckBox)
                actbdef = DirectCast(e.Row.FindControl("actbDef"), draraVelPickerACTB)
                AutoPopPerson = NZBool(e.Row.DataItem("SpecialRole"), False)
                lblGroupRoleBitMask = DirectCast(e.Row.FindControl("lblGroupRoleBitMask"), Label)
                lblGroupDepth = DirectCast(e.Row.FindControl("lblGroupDepth"), Label)

                ' Column 4 holds SpecialRole. It is hidden in the browser but stays in the row, so
                ' btnSave_Click can still read its text.
                e.Row.Cells(4).Attributes("style") = "display:none;"
                dgRoles.HeaderRow.Cells(4).Visible = False
                e.Row.Cells(4).Visible = False
                ' Keeps the template's bitmask and depth in the row so CreateGroupRole3 can
                ' receive them on save.
                lblGroupRoleBitMask.Text = e.Row.DataItem("GroupRoleBitMask")
                lblGroupDepth.Text = e.Row.DataItem("Depth")
                If AutoPopPerson Then
                    ' Special roles start with the person tied to the current login already
                    ' picked.
                    actbdef.RoleID = GetRoleID(IGWebAppSecure.Main.GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
                End If


        End Select
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Clears the inputs and rebinds the lists before the window is closed.
        ClearField()
        ClientScript.RegisterClientScriptBlock(Page.GetType(), "1", "self.close();", True)
    End Sub

    Private Sub ClearField()
        lblError.Text = String.Empty
        txtName.Text = String.Empty
        txtDesc.Text = String.Empty

        popDdlGroups(GroupType)
        ' Runs after the dropdown is repopulated, so the grid is built from whatever value the
        ' dropdown now holds as selected.
        popDGRoles(NZStr(ddlGroupType.SelectedValue, ""))

    End Sub
End Class

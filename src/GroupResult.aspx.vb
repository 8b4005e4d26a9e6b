' Shows one page of a saved search's results as group, role and person rows, limited to groups the
' current login can reach through its roles. Page_Load puts the login's role IDs, wrapped in
' parentheses, into MyRoleIDs on every request. LoadData then builds the query pieces and hands
' them to a DGPaging object, which fills dgResult and the paging panel. Sort and paging events all
' come back through LoadData with a paging option. Sort state is kept in ViewState between
' postbacks.
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports iControls

Public Class GroupResult
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Already wrapped in parentheses so it can follow IN directly in LoadData's SQL.
    ''' </summary>
    Dim MyRoleIDs As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Load runs before the sort and paging handlers, so MyRoleIDs is filled before any of them
        ' calls LoadData.
        MyRoleIDs = "(" & _GetAllRoleIDs(Main.GetCurrentLoginID()) & ")"
        lblError.Text = ""
        If Not IsPostBack Then
            ViewState("strOrderBy") = "DisplayName|DisplayName"
            ViewState("strOrderDir") = " ASC"
            LoadData(DGPaging.Paging.RegenPaging)
        Else
            ' On postback only hover highlighting is reapplied here; rebuilding the grid is left
            ' to whichever handler calls LoadData.
            HighlightRowOnHover(Me.Page)
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim objPaging As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        ' Group IDs the login may see: groups listed in tblCtcRoleGDA for its roles, plus the
        ' parents of those groups through tblCtcGroupsLayout.
        Dim MyGroupsQuery As String = "SELECT G.GroupID " & _
            " FROM tblCtcGroups G INNER JOIN tblCtcGroupHierarchy GH ON G.GroupID = GH.ChildGroupID" & _
            " LEFT OUTER JOIN (SELECT Distinct ParentGroupID AS GroupID FROM tblCtcGroupHierarchy" & _
                            ") CM ON G.GroupID = CM.GroupID " & _
            " LEFT OUTER JOIN (SELECT DISTINCT GroupID FROM tblCtcGroupRoles GR INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName" & _
                            ") CE ON CE.GroupID = G.GroupID" & _
            " WHERE G.GroupID IN (SELECT DISTINCT tblCtcGroupsLayout.ParentGroupID FROM tblCtcRoleGDA" & _
                                    " INNER JOIN tblCtcGroupsLayout ON tblCtcRoleGDA.GroupID = tblCtcGroupsLayout.ChildGroupID " & _
                                    " WHERE (tblCtcRoleGDA.RoleID IN " & MyRoleIDs & ")" & _
                                    " UNION" & _
                                    " SELECT GroupID" & _
                                    " FROM tblCtcRoleGDA WHERE (tblCtcRoleGDA.RoleID IN " & MyRoleIDs & ")) "
        objPaging.strFields = "Key1 GroupID, Key2 RoleName, Key3 PersonID, GroupName, DisplayName"
        ' Joining GSR on all three keys keeps only rows stored for this search, and the inner join
        ' to GA drops groups outside the login's reach.
        objPaging.strFrom = "vwCtcGRoles GR INNER JOIN tblGlobalSearchResult GSR ON GR.GroupID = GSR.Key1 AND GR.RoleName = GSR.Key2 AND GR.PersonID = GSR.Key3 INNER JOIN (" & MyGroupsQuery & ") GA ON GR.GroupID=GA.GroupID "
        Dim SearchID As Long
        ' A missing or non-numeric SID leaves SearchID at 0, so the filter becomes SearchID = 0
        ' instead of failing.
        Long.TryParse(Request.QueryString("SID"), SearchID)
        objPaging.strWhere = "SearchID = " & SearchID
        ' Builds a key such as 12|Owner|40 from GroupID, RoleName and PersonID.
        objPaging.strKeyField = "CAST(GR.GroupID AS NVARCHAR)+'|'+GR.RoleName+'|'+CAST(GR.PersonID AS NVARCHAR)"
        ' Match score always sorts first and the stored direction only orders ties by the key;
        ' strOrderBy does not enter the query.
        objPaging.strOrderBy = "PercentMatch DESC, " & objPaging.strKeyField & ViewState("strOrderDir")
        objPaging.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Me.Page, dgResult)
        dgResult.Visible = pnlPaging.Visible
        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br>Please refine your search.<br>"
        End If
    End Sub

    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim drvData As Object = e.Item.DataItem
            Dim GroupID As Integer = NZInt(drvData("GroupID"), 0)
            Dim lbnEdit As RedirectLinkButton = e.Item.FindControl("lbnPersonEdit")

            ' Starting disabled means any row that fails the edit check below keeps an inert link.
            lbnEdit.Enabled = False
            lbnEdit.Redirect = False


            If CanAccessGroup(Main.GetCurrentLoginID(), GroupID, Permission.Edit) Then
                lbnEdit.Enabled = True
                lbnEdit.Redirect = True
            End If
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the same column again flips ASC and DESC; a different column starts at ASC.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        ' Uses the default RegenPaging, so the paging is rebuilt after each sort.
        LoadData()
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' RegenGridOnly refreshes the rows for the chosen page and leaves the paging controls as
        ' they are.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub
End Class

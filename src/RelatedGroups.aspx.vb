Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports IGWebAppSecure

Public Class RelatedGroups
    Inherits System.Web.UI.Page

    Dim GroupID As Integer
    Dim ViewType As String
    ''' <summary>
    ''' This holds client script that posts the page back with the argument "MyCustomArgument". It
    ''' is Protected so the markup can emit it.
    ''' </summary>
    Protected PostBackStr As String

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        ViewType = NZStr(Request.QueryString("VT"), "")
        ' The new-subgroup link carries the current group so the new group can be created under
        ' it.
        rlbtnNewGroup.URL = "SubGroup.aspx?GroupID=" & GroupID
        PostBackStr = ClientScript.GetPostBackEventReference(Me, "MyCustomArgument")
        If Page.IsPostBack = False Then
            getParentGroup(GroupID)
            getChildGroup(GroupID)

        End If


        If Me.Page.IsPostBack Then
            ' Only a postback raised through PostBackStr rebinds the grids. Other postbacks leave
            ' the grids as restored from view state.
            Dim eventArgument As String = Request(postEventArgumentID)
            If eventArgument = "MyCustomArgument" Then
                If ViewType = "Tree" Then
                    ' In Tree view, the script walks up the parent frames to the first one holding
                    ' an element with id lbnRefresh, then clicks it so the outer page refreshes.
                    ClientScript.RegisterClientScriptBlock(Page.GetType(), "2", "var p = parent;var r;while (p != null) {r = p.document.getElementById('lbnRefresh');if (r != null) {r.click();p = null;} else {p = p.parent;}}", True)
                End If
                getParentGroup(GroupID)
                getChildGroup(GroupID)
            End If
        End If
    End Sub

    Sub getParentGroup(ByVal GroupID As Integer)
        Dim dt As DataTable
        ' This selects the groups that list this group as a child, with each parent's name,
        ' description and type.
        Dim strSQL As String = "SELECT tblCtcGroupHierarchy.ParentGroupID ,tblCtcGroups.GroupName, tblCtcGroups.GroupDescription, tblCtcGroups.GroupType  FROM tblCtcGroupHierarchy INNER JOIN tblCtcGroups ON tblCtcGroupHierarchy.ParentGroupID = tblCtcGroups.GroupID  WHERE tblCtcGroupHierarchy.ChildGroupID =" & GroupID
        dt = New DataTable
        ' ExecSQLDR fills dt; only a positive result binds the rows and shows Label1.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            dgParentGroup.DataSource = dt
            dgParentGroup.DataBind()
            Label1.Visible = True
        Else
            ' An empty string has no items, so the grid binds with no rows.
            dgParentGroup.DataSource = ""
            dgParentGroup.DataBind()
            Label1.Visible = False
        End If

        ' The widths are set again after every bind, in both branches.
        dgParentGroup.Columns(0).ItemStyle.Width = "100"
        dgParentGroup.Columns(1).ItemStyle.Width = "100"
        dgParentGroup.Columns(2).ItemStyle.Width = "200"
        dgParentGroup.Columns(3).ItemStyle.Width = "100"

    End Sub

    Sub getChildGroup(ByVal GroupID As Integer)
        Dim dt As DataTable
        ' This mirrors getParentGroup: it selects the groups whose parent is this group.
        Dim strSQL As String = "SELECT tblCtcGroupHierarchy.ChildGroupID, tblCtcGroups.GroupName, tblCtcGroups.GroupDescription, tblCtcGroups.GroupType  FROM tblCtcGroupHierarchy INNER JOIN tblCtcGroups ON tblCtcGroupHierarchy.ChildGroupID = tblCtcGroups.GroupID WHERE tblCtcGroupHierarchy.ParentGroupID =" & GroupID
        dt = New DataTable
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            dgChildGroup.DataSource = dt
            dgChildGroup.DataBind()
        Else
            dgChildGroup.DataSource = ""
            dgChildGroup.DataBind()
        End If

        dgChildGroup.Columns(0).ItemStyle.Width = "100"
        dgChildGroup.Columns(1).ItemStyle.Width = "100"
        dgChildGroup.Columns(2).ItemStyle.Width = "200"
        dgChildGroup.Columns(3).ItemStyle.Width = "100"

    End Sub

    Private Sub dgChildGroup_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles dgChildGroup.RowDataBound
        Dim rlbtnGroup As RedirectLinkButton
        Dim lblCLeader As Label

        ' The controls are looked up before the row type is known, but they are used only for data
        ' rows.
        rlbtnGroup = CType(e.Row.FindControl("rlbtnGroup"), RedirectLinkButton)
        lblCLeader = CType(e.Row.FindControl("lblCLeader"), Label)
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow

                rlbtnGroup.Text = NZStr(e.Row.DataItem("GroupName"), "")
                ' The group name is URL-encoded so a name such as "A&B" (sent as "A%26B") cannot
                ' split the query string.
                rlbtnGroup.URL = "../../BCMain/tabs.htm?Prefix=Ctc&DynType=Groups&TabParam=" & NZInt(e.Row.DataItem("ChildGroupID"), 0) & "&title=" & System.Web.HttpUtility.UrlEncode(NZStr(e.Row.DataItem("GroupName"), ""))
                ' This runs a separate leader query for every child row bound.
                lblCLeader.Text = GetLeaders(NZInt(e.Row.DataItem("ChildGroupID"), 0))

        End Select
    End Sub
    Private Sub dgParentGroup_RowDataBound(sender As Object, e As GridViewRowEventArgs) Handles dgParentGroup.RowDataBound
        Dim lblPLeader As Label

        lblPLeader = CType(e.Row.FindControl("lblPLeader"), Label)
        Select Case e.Row.RowType
            Case DataControlRowType.DataRow

                lblPLeader.Text = GetLeaders(NZInt(e.Row.DataItem("ParentGroupID"), 0))

        End Select
    End Sub

    Private Function GetLeaders(ByVal GroupID As Integer) As String
        Dim dt As DataTable
        Dim strSQL As String
        Dim idx As Integer
        Dim Leaders As String

        ' The bitmask test keeps only roles with bit value 4 set: a mask of 5 (binary 101)
        ' matches, and 3 (binary 011) does not.
        strSQL = " SELECT vwCtcPRoles.DisplayName, tblCtcGroupRoles.GroupID, tblCtcGroupRoles.RoleName FROM tblCtcGroupRoles INNER JOIN tblCtcRoleTags ON tblCtcGroupRoles.TagName = tblCtcRoleTags.TagName INNER JOIN vwCtcPRoles ON tblCtcRoleTags.RoleID = vwCtcPRoles.RoleID WHERE tblCtcGroupRoles.GroupRoleBitMask & " & 4 & " = " & 4 & " AND tblCtcGroupRoles.GroupID=" & GroupID
        dt = New DataTable
        Leaders = String.Empty

        If NZInt(ExecSQLDR(strSQL, dt, 240, False, ""), 0) > 0 Then
            For idx = 0 To dt.Rows.Count - 1
                ' The separator is left off after the last row, so leaders A and B give "A; B".
                ' With no rows, the result is an empty string.
                Leaders &= NZStr(dt.Rows(idx)("DisplayName"), "") & IIf(idx = dt.Rows.Count - 1, "", "; ")
            Next
        End If

        Return Leaders
    End Function
End Class

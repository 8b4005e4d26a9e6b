' Shows a paged, sortable grid of people whose roles carry a given tag, or who are on the current
' login's shortlist. A second tag can be required or excluded. The query string sets the tag, the
' filter tag and the comparison once, on first load. These values and the sort settings are kept
' in ViewState, so every postback rebuilds the same query. Each paging and sort handler calls
' LoadData with its own paging option, and LoadData hands the SQL pieces to DGPaging.
' ItemDataBound then groups consecutive rows by person for display.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class RecipientList
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        If Not IsPostBack Then
            ' Copied into ViewState so paging and sorting postbacks keep the filter from the first
            ' request.
            ViewState("tn") = Request.QueryString("tn")
            ViewState("ftn") = Request.QueryString("ftn")
            ViewState("fc") = Request.QueryString("fc")

            'Sort By Options
            ViewState("strOrderBy") = "DisplayName"
            ' The leading space is needed because the direction is appended straight after the
            ' column name.
            ViewState("strOrderDir") = " ASC"

            LoadData(DGPaging.Paging.RegenPaging)
        Else
            ' Reapplies the hover script on postbacks that do not rebind the grid.
            HighlightRowOnHover(Page, Nothing)
        End If

    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim objDGPaging As New DGPaging(dgRecipient, pnlPaging, lblError, New SqlConnection(ConnStr))

        ' Builds an HTML label from the organisation, RoleID, department and designation. For
        ' example, organisation NULL, RoleID 7, department "Sales" and designation NULL gives
        ' "Personal (7)<BR>Sales", because the first ISNULL branch is NULL whenever either part
        ' is.
        objDGPaging.strFields = "PersonID, PR.RoleID, DisplayName, ISNull(Organisation,'Personal') + ' (' + CAST(PR.RoleID AS nvarchar) + ')' + " & _
          "ISNULL('<BR>' + Department + '<BR>' + Designation,ISNULL('<BR>' + Department,ISNULL('<BR>' + Designation,''))) as Organisation"

        ' The subquery keeps the highest matching RoleID per person, so each person is joined
        ' through one role. A tn of "shortlist" (any case) selects the current login's shortlist
        ' rows with SearchID 0; any other value is treated as a tag name.
        objDGPaging.strFrom = "vwCtcPRoles PR " & _
            "INNER JOIN (SELECT Max(R.RoleID) AS RoleID " & _
            "FROM tblCtcRoles R INNER JOIN " & _
            IIf(LCase(ViewState("tn")) = "shortlist", _
                "tblCtcShortlist SLRT ON R.RoleID = SLRT.RoleID AND SearchID = 0 AND LoginID = " & GetCurrentLoginID(), _
                "tblCtcRoleTags SLRT ON R.RoleID = SLRT.RoleID AND SLRT.TagName = " & SQLQuotes2(ViewState("tn"), DBType.DBStringN)) & _
            " GROUP BY R.PersonID) MR ON PR.RoleID = MR.RoleID"

        ' Appending "" turns a missing value into an empty string. Only IN and NOT IN are
        ' accepted, so any other fc value drops the ftn filter.
        Dim strFilterComp As String = UCase(Trim(ViewState("fc") & ""))
        If Len(ViewState("ftn")) > 0 And (strFilterComp = "IN" Or strFilterComp = "NOT IN") Then
            objDGPaging.strWhere = "PR.RoleID " & strFilterComp & " (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(ViewState("ftn"), DBType.DBStringN) & ")"
        End If
        objDGPaging.strKeyField = "PR.RoleID"
        ' RoleID is added as a tie-breaker in the same direction, e.g. "DisplayName ASC, PR.RoleID
        ' ASC", so rows with equal names keep a fixed order across pages.
        objDGPaging.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", PR.RoleID" & ViewState("strOrderDir")
        objDGPaging.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Page, dgRecipient)
        ' The grid is shown only when GenGrid left the paging panel visible.
        dgRecipient.Visible = pnlPaging.Visible
        If dgRecipient.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br>Please refine your search.<br>"
        End If

    End Sub

    Private Sub dgResult_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgRecipient.ItemDataBound
        ' Consecutive rows with the same PersonID show the name link only on the first row and
        ' share one CSS class. The class alternates per person, not per row. On a first bind with
        ' PersonIDs 5, 5, 8, the rows get dgAltItem (name shown), dgAltItem (name hidden) and
        ' dgItem.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lbn As RedirectLinkButton = e.Item.FindControl("lbnDispName")
            lbn.Visible = (ViewState("LastPID") <> e.Item.DataItem("PersonID"))
            If ViewState("LastPID") <> e.Item.DataItem("PersonID") Then
                ViewState("LastPID") = e.Item.DataItem("PersonID")
                ViewState("LastItemClass") = IIf(ViewState("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If
            e.Item.CssClass = ViewState("LastItemClass")

        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' Clears the last person at the footer so the next bind starts a new group.
            ' LastItemClass is kept, so the colour sequence carries over between binds.
            ViewState.Remove("LastPID")
        End If
    End Sub

    ''' <summary>
    ''' Each paging control reloads with its own DGPaging option; the dropdown uses RegenGridOnly.
    ''' </summary>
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

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgRecipient.SortCommand
        ' Clicking the current sort column flips the direction; a new column starts ascending.
        ' Either way the paging is rebuilt.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub
End Class

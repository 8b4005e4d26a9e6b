' Shows an admin, paged and sortable list of the contact roles shortlisted for one saved search by
' the current login, with merge, delete and Excel export actions. Page_Load reads the search id
' from the query string on the first request, sets a default sort and calls LoadData. Later sort,
' paging and row-command postbacks all call LoadData again with a DGPaging option. ViewState
' carries the search id, the sort column and direction, and the role picked as merge source
' between postbacks. ItemDataBound groups consecutive rows of the same person using per-request
' Context.Items.
Imports IGWebAppSecure
Imports iControls
Imports System.Data.SqlClient

Public Class SearchResult_admin_
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlPaging As System.Web.UI.WebControls.Panel
    Protected WithEvents cmbPage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblIndividualResultCount As System.Web.UI.WebControls.Label
    Protected WithEvents lblOrganisationResultCount As System.Web.UI.WebControls.Label
    Protected WithEvents FirstPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PrevPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LastPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents ddlExport As System.Web.UI.WebControls.DropDownList
    Protected WithEvents dgResult As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblError As System.Web.UI.WebControls.Label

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so a message from an earlier postback is not shown again.
        lblError.Text = ""
        If Not IsPostBack Then
            SearchExport_PopulateOptions(ddlExport, True, False)
            ' Without a csid value the grid is never loaded on the first request.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                ' Copies the search id into the hidden field hCSID of the sibling SearchBar frame,
                ' but only for a positive id.
                If NZInt(ViewState("CSID"), 0) > 0 Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                ViewState("strOrderBy") = "DisplayName"
                ' The leading space is needed because the direction is appended straight after
                ' column names when the ORDER BY is built.
                ViewState("strOrderDir") = " ASC"
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        Else
            ' On postbacks the grid argument is Nothing; LoadData repeats the call with dgResult
            ' whenever it rebinds.
            HighlightRowOnHover(Page, Nothing)
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        ' DGPaging receives the query pieces set below and binds one page of results into
        ' dgResult, showing or hiding pnlPaging.
        Dim g As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        g.strFields = "SR.*"
        g.strFrom = "vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        ' Limits rows to this login's shortlist entries for the current search id, or 0 when
        ' ViewState holds none.
        g.strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
        g.strKeyField = "SR.RoleID"
        ' PersonID and RoleID are the tie-breakers, in the same direction, so paging stays stable when display
        ' names repeat. Example: "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC".
        g.strOrderBy = CStr(ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir"))
        ' Counts are only recomputed on RegenPaging. Other paging options keep the label texts
        ' restored from ViewState.
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            ' Counts distinct PersonID, so a person with three shortlisted roles counts once. A
            ' NULL EntityType counts as an individual, and 'O' marks an organisation.
            Dim iCountIndividual As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            Dim iCountOrganisation As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)
            If iCountIndividual > 0 Then
                ' Example: 1 gives "1 Individual" and 5 gives "5 Individuals".
                lblIndividualResultCount.Text = iCountIndividual & " " & IIf(iCountIndividual > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If
            If iCountOrganisation > 0 Then
                lblOrganisationResultCount.Text = iCountOrganisation & " " & IIf(iCountOrganisation > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If
        End If
        g.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Page, dgResult)
        ' The grid is hidden whenever DGPaging hides the paging panel.
        dgResult.Visible = pnlPaging.Visible
        ' This assignment overwrites the label, which is why the DELETE command saves its message
        ' before calling LoadData.
        If dgResult.Items.Count = 0 Then lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
    End Sub

    Private Sub dgResult_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Context.Items lives only for this request, so LastPID starts empty and the first row
            ' always shows its links. Only consecutive rows are compared, so the name, edit and
            ' delete links appear once per run of rows for the same person.
            DirectCast(e.Item.FindControl("lbnDispName"), RedirectLinkButton).Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")
            DirectCast(e.Item.FindControl("lbnEdit"), RedirectLinkButton).Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")
            CType(e.Item.FindControl("lbnDelete"), ConfirmationLinkButton).Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")
            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                ' The class flips only when the person changes. Example: for persons A, A, B the
                ' rows get dgItem, dgItem, dgAltItem.
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If
            e.Item.CssClass = CType(Context.Items("LastItemClass"), String)

            Dim lbnMergeSub As LinkButton = CType(e.Item.FindControl("lbnMergeSub"), LinkButton)
            Dim lbnMergeMain As ConfirmationLinkButton = CType(e.Item.FindControl("lbnMergeMain"), ConfirmationLinkButton)
            ' Set by the MERGESUB command. While it is positive, every row offers "merge into
            ' this" instead of "pick as source".
            Dim iSelectedSub As Integer = NZInt(ViewState("MergeSubRoleID"), 0)
            If iSelectedSub > 0 Then
                lbnMergeSub.Visible = False
                ' The chosen source row hides its own merge-main link so a role cannot be merged
                ' into itself.
                If NZInt(lbnMergeMain.CommandArgument, 0) = iSelectedSub Then
                    lbnMergeMain.Visible = False
                    lbnMergeMain.ConfirmationMessage = ""
                Else
                    lbnMergeMain.Visible = True
                    ' Builds the confirmation from the stored source description and the row's
                    ' existing message, with <br/> replaced by spaces.
                    lbnMergeMain.ConfirmationMessage = "Please confirm merging records\n\nRemove: " & ViewState("MergeSubRoleDesc") & "\nKeep: " & Replace(lbnMergeMain.ConfirmationMessage, "<br/>", " ") & "\n\nNote: You have to merge all roles for a record to be completely removed."
                End If
            Else
                lbnMergeSub.Visible = True
                lbnMergeMain.Visible = False
                lbnMergeMain.ConfirmationMessage = ""
            End If
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column toggles the direction, and a new column starts at ASC.
        ' Example: DisplayName ASC clicked again becomes DESC.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub dgResult_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgResult.ItemCommand
        Select Case UCase(e.CommandName)
            Case "MERGESUB"
                ' The rebind with RegenGridOnly keeps the counts and lets ItemDataBound switch
                ' every row to merge-main mode.
                ViewState("MergeSubRoleID") = NZInt(e.CommandArgument, 0)
                ViewState("MergeSubRoleDesc") = NZStr(ExecSQLScalar("SELECT ISNULL(DisplayName,'') + ', ' + ISNULL(Organisation,'Personal') + ' (' + CAST(vwCtcPRoles.RoleID AS nvarchar) + ')' + ISNULL(' ' + Department + ' ' + Designation,ISNULL(' ' + Department,ISNULL(' ' + Designation,''))) FROM vwCtcPRoles WHERE RoleID=" & NZInt(e.CommandArgument, 0), 240, False, ""), "")
                LoadData(DGPaging.Paging.RegenGridOnly)
            Case "MERGEMAIN"
                Dim iRoleSub As Integer = NZInt(ViewState("MergeSubRoleID"), 0)
                Dim iRoleMain As Integer = NZInt(e.CommandArgument, 0)
                ' Runs the merge only when both role ids are positive and differ. The message
                ' below is still appended when the merge does not run.
                If iRoleSub > 0 And iRoleMain > 0 And iRoleSub <> iRoleMain Then ExecSQLNonQuery("EXEC dbo.spMain_MergeRecords " & GetCurrentLoginID() & ", 'RoleID', " & SQLQuotes(iRoleMain, DBType.DBStringN) & ", " & SQLQuotes(iRoleSub, DBType.DBStringN), 240, False, "")
                ' Clears the selection so the next bind shows the source-picking links again.
                ViewState("MergeSubRoleID") = ""
                LoadData(DGPaging.Paging.RegenGridOnly)
                lblError.Text &= "Merge records executed."
            Case "DELETE"
                ' The argument is expected as "PersonID,RoleID". Any other shape leaves both ids
                ' at their default of 0.
                Dim arr As String() = Split(CType(e.CommandArgument, String), ",")
                Dim iPersonID As Integer, iRoleID As Integer
                If arr.Length = 2 Then
                    iPersonID = NZInt(arr(0), 0)
                    iRoleID = NZInt(arr(1), 0)
                End If
                DeletePersonContact(iPersonID, lblError.Text)
                lblError.Text &= "Delete record executed."
                ' The message is saved and the label cleared because LoadData may overwrite the
                ' label. Appending afterwards keeps both texts.
                Dim strDeleteMsg As String = lblError.Text
                lblError.Text = ""
                ' RegenPaging is used because deleting changes the row counts and may change the
                ' page count.
                LoadData(DGPaging.Paging.RegenPaging)
                lblError.Text &= strDeleteMsg
        End Select
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlExport.SelectedIndexChanged
        ' Any failure is logged, a message is shown, and the list is reset.
        On Error GoTo L0
        ' The shared export handler runs first. When it reports the choice handled, the method
        ' returns without resetting the list.
        If SearchExport_ProcessExport(ddlExport, Page) Then Exit Sub
        Dim dT As New DataTable
        If ddlExport.SelectedValue = "ExcelExportResult" Then
            ' Row No is 'R' followed by the role id, so RoleID 42 becomes "R42".
            ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dT, 240, False, "")
            If dT.Rows.Count > 0 Then SendXLSX(dT, "ContactSearchResult.xlsx") Else lblError.Text &= "<br/>Unable to export results into excel file."
        ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
            ' Uses the login's shortlist rows stored under SearchID 0 rather than the current
            ' search.
            ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dT, 240, False, "")
            If dT.Rows.Count > 0 Then SendXLSX(dT, "ContactSearchShortlist.xlsx") Else lblError.Text &= "<br/>Unable to export results into excel file."
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
            ' Adds three empty columns to the sheet, to be filled in by the user.
            ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")", dT, 240, False, "")
            If dT.Rows.Count > 0 Then SendXLSX(dT, "TransferListResult.xlsx") Else lblError.Text &= "<br/>Unable to export results into excel file."
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
            ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")", dT, 240, False, "")
            If dT.Rows.Count > 0 Then SendXLSX(dT, "TransferListShortlist.xlsx") Else lblError.Text &= "<br/>Unable to export results into excel file."
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
            ' This list is not filtered by login.
            ExecSQLDR("SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName", dT, 240, False, "")
            If dT.Rows.Count > 0 Then SendXLSX(dT, "TransferGroupList.xlsx") Else lblError.Text &= "<br/>Unable to export results into excel file."
        End If
        ' Resetting to the first entry lets the same export be chosen again, since re-selecting
        ' the current item raises no change event.
        ddlExport.SelectedIndex = 0
        Exit Sub
' Logs the error number and description, then falls through to the same message and reset as a
' failed export.
L0:     ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Each paging link only passes its DGPaging option to LoadData.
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

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Changing the page dropdown rebinds the grid without recounting totals.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

End Class

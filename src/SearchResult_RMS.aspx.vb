' Shows the current login's shortlisted contact roles for the search id in the query string, in a
' paged, sortable grid, with row actions to merge two roles or delete a person and a dropdown of
' Excel exports. The first request stores the search id and default sort in ViewState and calls
' LoadData. Every later handler (sort, paging links, page dropdown, merge, delete) updates
' ViewState and calls LoadData again, passing a paging option that says how much the pager
' regenerates. Merging takes two clicks: MergeSub stores the role to remove in ViewState, then
' MergeMain on another row runs the merge and clears that stored role. Rows are styled and linked
' per person, so only the first row of each PersonID run shows name, edit and delete.
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports iControls

Public Class SearchResult_admin_RMS
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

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

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so messages never carry over from a previous postback; later
        ' code only appends to it.
        lblError.Text = ""

        If Not IsPostBack Then
            SearchExport_PopulateOptions(ddlExport, True, False)

            ' With no csid on the first request, nothing is stored and the grid is never loaded.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    ' Writes the search id into the hidden hCSID field of the parent's SearchBar
                    ' frame, only when the id is positive.
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If
                ViewState("strOrderBy") = "DisplayName"
                ViewState("strOrderDir") = " ASC"
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        Else
            'Recheck for control (for EnableViewState=False case)
            HighlightRowOnHover(Page, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Builds the pager's query from ViewState (search id, sort column, direction) and the current
    ''' login, then lets DGPaging fill the grid and paging panel. For example, the defaults give the
    ''' order "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC".
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim objPaging As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        Dim IndividualResultCount As Integer
        Dim OrganisationResultCount As Integer

        objPaging.strFields = "SR.*"
        objPaging.strFrom = "vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        objPaging.strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID()
        objPaging.strKeyField = "SR.RoleID"
        ' PersonID and RoleID break ties in the same direction, so rows with equal sort values keep a fixed
        ' order across pages.
        objPaging.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")

        ' Counts are only requeried when paging is regenerated, not on page moves or merge
        ' refreshes.
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            ' Counts distinct persons, not roles. A null EntityType counts as an individual, and
            ' only 'O' counts as an organisation. These counts read vwCtcSearchResults while the
            ' grid reads vwCtcSearchResultsAdmin.
            IndividualResultCount = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            OrganisationResultCount = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)

            If IndividualResultCount > 0 Then
                ' A count of 1 gives "1 Individual" and 3 gives "3 Individuals". A count of 0
                ' hides the label instead.
                lblIndividualResultCount.Text = IndividualResultCount & " " & IIf(IndividualResultCount > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If

            If OrganisationResultCount > 0 Then
                lblOrganisationResultCount.Text = OrganisationResultCount & " " & IIf(OrganisationResultCount > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If
        End If

        objPaging.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Page, dgResult)

        'To handle NoDataPanelVisible = False case
        dgResult.Visible = pnlPaging.Visible

        ' Set after GenGrid, so it follows anything the pager wrote to lblError.
        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
        End If
    End Sub

    ''' <summary>
    ''' Context.Items lives only for this request, so the last PersonID and row style carry from one
    ''' bound row to the next. Rows of one person are grouped only while they come out adjacent,
    ''' which the PersonID tie-break gives when their main sort value is equal.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnDelete"), ConfirmationLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                ' Toggles once per new person, not per row. LastItemClass starts empty, so the
                ' first person gets "dgItem", the second "dgAltItem", and so on.
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If
            e.Item.CssClass = Context.Items("LastItemClass")
            Dim lnkMergeSub As LinkButton = CType(e.Item.FindControl("lbnMergeSub"), LinkButton)
            Dim lnkMergeMain As ConfirmationLinkButton = CType(e.Item.FindControl("lbnMergeMain"), ConfirmationLinkButton)

            ' A positive value means a MergeSub click is pending and this bind shows merge targets
            ' instead of merge sources.
            Dim intMergeSub As Integer = NZInt(ViewState("MergeSubRoleID"), 0)

            If intMergeSub > 0 Then
                lnkMergeSub.Visible = False

                ' Hides the target link on the pending role's own row, so a role is never offered
                ' a merge into itself.
                If NZInt(lnkMergeMain.CommandArgument, 0) = intMergeSub Then
                    lnkMergeMain.Visible = False
                    lnkMergeMain.ConfirmationMessage = ""
                Else
                    lnkMergeMain.Visible = True
                    ' The "Keep" text reuses the link's existing message with <br/> turned into
                    ' spaces, because the confirmation is a single line of text with \n breaks.
                    lnkMergeMain.ConfirmationMessage = "Please confirm merging records\n\n" & _
                        "Remove: " & ViewState("MergeSubRoleDesc") & "\nKeep: " & Replace(lnkMergeMain.ConfirmationMessage, "<br/>", " ") & _
                        "\n\nNote: You have to merge all roles for a record to be completely removed."
                End If
            Else
                ' With no pending merge, every row offers MergeSub and no row offers MergeMain.
                lnkMergeSub.Visible = True
                lnkMergeMain.Visible = False
                lnkMergeMain.ConfirmationMessage = ""
            End If
        End If
    End Sub

#Region " Paging Control "

    ''' <summary>
    ''' Clicking the current column flips its direction. A new column starts at " ASC". For example,
    ''' DisplayName ASC clicked again gives DisplayName DESC. RegenPaging then rebuilds paging and
    ''' counts.
    ''' </summary>
    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Private Sub dgResult_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgResult.ItemCommand
        Dim intRoleID As Integer
        Dim intPersonID As Integer

        Select Case UCase(e.CommandName)
            Case "MERGESUB"
                ' Stores the role to remove, plus a description for the later confirmation. A null
                ' Organisation reads "Personal". For DisplayName "X", no organisation, RoleID 42,
                ' Department "Sales" and no Designation, the description is "X, Personal (42)
                ' Sales".
                ViewState("MergeSubRoleID") = NZInt(e.CommandArgument, 0)
                ViewState("MergeSubRoleDesc") = NZStr(ExecSQLScalar( _
                    "SELECT ISNULL(DisplayName,'') + ', ' + " & _
                    "ISNULL(Organisation,'Personal') + ' (' + " & _
                    "CAST(vwCtcPRoles.RoleID AS nvarchar) + ')' + " & _
                    "ISNULL(' ' + Department + ' ' + Designation," & _
                    "ISNULL(' ' + Department,ISNULL(' ' + Designation,''))) " & _
                    "FROM vwCtcPRoles WHERE RoleID=" & NZInt(e.CommandArgument, 0), 240, False, ""), "")
                ' Only re-binds the grid so the merge links switch over; counts are unchanged.
                LoadData(DGPaging.Paging.RegenGridOnly)

            Case "MERGEMAIN"
                Dim intSubRoleID As Integer = NZInt(ViewState("MergeSubRoleID"), 0)
                Dim intMainRoleID As Integer = NZInt(e.CommandArgument, 0)

                ' Runs only with a pending source role, a valid target, and two different roles.
                If intSubRoleID > 0 And intMainRoleID > 0 And intSubRoleID <> intMainRoleID Then
                    ExecSQLNonQuery("EXEC dbo.spMain_MergeRecords " & Main.GetCurrentLoginID() & ", 'RoleID', " & _
                        SQLQuotes(intMainRoleID, DBType.DBStringN) & ", " & _
                        SQLQuotes(intSubRoleID, DBType.DBStringN), 240, False, "")
                End If

                ' Cleared whether or not the merge ran, so the re-bind returns to showing MergeSub
                ' links.
                ViewState("MergeSubRoleID") = ""

                LoadData(DGPaging.Paging.RegenGridOnly)

                lblError.Text &= "Merge records executed."

            Case "DELETE"
                ' The argument is expected as "PersonID,RoleID". Any other shape leaves both ids
                ' at 0. Only the PersonID is used for the delete.
                Dim strCommand() As String = Split(e.CommandArgument, ",")
                If strCommand.Length = 2 Then
                    intPersonID = NZInt(strCommand(0), 0)
                    intRoleID = NZInt(strCommand(1), 0)
                End If

                DeletePersonContact(intPersonID, lblError.Text)

                lblError.Text &= "Delete record executed."
                ' The message is set aside while LoadData runs, then appended after it.
                ' RegenPaging is used because the row count and page count may have changed.
                Dim strDeleteMsg As String = lblError.Text
                lblError.Text = ""
                LoadData(DGPaging.Paging.RegenPaging)
                lblError.Text &= strDeleteMsg

        End Select
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlExport.SelectedIndexChanged
        ' Any runtime error below jumps to Err_Handler, skipping the rest of the normal path.
        On Error GoTo Err_Handler

        Dim dt As New DataTable

        ' The page handles its own five export options only when this call returns False.
        If Not SearchExport_ProcessExport(ddlExport, Page) Then

            If ddlExport.SelectedValue = "ExcelExportResult" Then
                ' The file is sent only when the fill reports more than zero. Each row gets a "Row
                ' No" built from its RoleID; RoleID 42 becomes "R42".
                If NZInt(ExecSQLDR( _
                        "SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* " & _
                        "FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID " & _
                        "WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & _
                        " ORDER BY SR.DisplayName, SR.PersonID", _
                        dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "ContactSearchResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
                ' Same columns as the result export, but read from the shortlist stored under
                ' SearchID 0 instead of the current search.
                If NZInt(ExecSQLDR( _
                        "SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* " & _
                        "FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID " & _
                        "WHERE SL.SearchID = 0 AND SL.LoginID = " & Main.GetCurrentLoginID() & _
                        " ORDER BY SR.DisplayName, SR.PersonID", _
                        dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "ContactSearchShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
                ' Three empty columns are added for the user to fill in the spreadsheet.
                If NZInt(ExecSQLDR( _
                        "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] " & _
                        "FROM dbo.tfCtc_GetTransferSearchlist(" & Main.GetCurrentLoginID() & ")", _
                        dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferListResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
                If NZInt(ExecSQLDR( _
                        "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] " & _
                        "FROM dbo.tfCtc_GetTransferShortlist(" & Main.GetCurrentLoginID() & ")", _
                        dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferListShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
                ' This list is not filtered by login; it is ordered by group, then role name.
                If NZInt(ExecSQLDR( _
                        "SELECT * FROM vwCtcGetTransferGrouplist " & _
                        "ORDER BY FullGroupName, RoleName", _
                        dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferGroupList.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            End If
        End If

        ' Resetting to the first entry lets the same export be picked again and still raise
        ' SelectedIndexChanged. Errors jump past this reset; the handler logs them, shows a message and resets.
        ddlExport.SelectedIndex = 0

        ' Keeps the normal path from falling into the error handler.
        Exit Sub

Err_Handler:
        ' Logs the error number and description only; the user sees the generic export message
        ' below.
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & _
            ", Description: " & Err.Description, SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Each paging link passes its own movement option; counts are not requeried.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Uses RegenGridOnly, so the grid is rebound without recounting results.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

#End Region

End Class

' Shows the contacts shortlisted under one saved search, taken from the csid query string, for the
' current login in a paged, sortable grid. It also shows separate counts of individuals and
' organisations, lets the user tick or untick rows to add or remove roles in the working shortlist
' (SearchID 0), and exports several lists to Excel. Page_Load stores the search id and default
' sort in ViewState, then calls LoadData, which builds a DGPaging query from that state. The sort
' and paging handlers change ViewState or pick a paging mode and call LoadData again. Row binding
' groups consecutive rows of the same person using per-request Context.Items state.
Imports System.Data
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports draraVel.DGPaging

Public Class SearchResult_Seltano
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so a message from an earlier postback does not linger; LoadData
        ' and the export handler set or append to it later.
        lblError.Text = ""
        If Not IsPostBack Then

            SearchExport_PopulateOptions(ddlExport, False, False)

            ' Without a csid value nothing is bound on first load, and the count labels are left
            ' untouched.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    ' Writes the id into hCSID in the frame named SearchBar, so the page only
                    ' works as intended inside a frameset that has that frame.
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If
                ViewState("strOrderBy") = "DisplayName"
                ' The direction keeps its leading space because LoadData concatenates it straight
                ' after a column name.
                ViewState("strOrderDir") = " ASC"
                ' RegenPaging is needed here so the individual and organisation counts are
                ' computed.
                LoadData(Paging.RegenPaging)
            End If
        Else
            ' On postbacks the highlight helper is called with no grid; LoadData calls it again
            ' with dgResult whenever it rebinds.
            HighlightRowOnHover(Me.Page, Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Hands DGPaging the select, from, where, key and order-by fragments; DGPaging then pages and
    ''' binds dgResult. The two count queries run only when the paging mode is RegenPaging.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As Paging = Paging.RegenPaging)

        '20141202
        'Add exception for EntityType='O'
        'we want to have a separate total figure for Organisations?  Just put a figure above that option e.g. Total Individuals: 65, Total Organisations: 19

        Dim DG As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))

        ' SL is 1 when the row's RoleID is also in this login's SearchID 0 shortlist, otherwise 0.
        DG.strFields = "CASE WHEN SR.RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)) THEN 1 ELSE 0 END AS SL, SR.*"
        ' The inner join limits rows to roles that have a shortlist entry; the table alias SL is
        ' separate from the SL column above.
        DG.strFrom = "vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        DG.strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
        ' slChanged reads dgResult.DataKeys by row index to get the RoleID it inserts or deletes.
        DG.strKeyField = "SR.RoleID"

        ' PersonID and RoleID are added in the same direction as tie-breakers so paging order stays stable,
        ' e.g. "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC".
        DG.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")

        ' Page moves skip both counts; the labels keep their earlier text and visibility.
        If PagingOpt = Paging.RegenPaging Then
            ' Counts distinct PersonID, so a person with several roles counts once; a NULL
            ' EntityType is counted as an individual.
            Dim strSQL As String = "SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'"

            Dim TotalIndividuals As Integer = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)

            Dim strSQL_Org As String = "SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'"
            Dim TotalOrganisations As Integer = NZInt(ExecSQLScalar(strSQL_Org, 240, False, ""), 0)

            ' For example, 1 gives "1 Individual" and 65 gives "65 Individuals"; a zero count
            ' hides the label.
            If TotalIndividuals > 0 Then
                lblIndividualResultCount.Text = TotalIndividuals & " " & IIf(TotalIndividuals > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If
            If TotalOrganisations > 0 Then
                lblOrganisationResultCount.Text = TotalOrganisations & " " & IIf(TotalOrganisations > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If


        End If

        DG.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Me.Page, dgResult)

        ' The grid's visibility follows pnlPaging, whose state DGPaging sets.
        dgResult.Visible = pnlPaging.Visible

        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
        End If


    End Sub

    ''' <summary>
    ''' Context.Items lasts one request, so LastPID and LastItemClass start empty on each bind. Only
    ''' the first of consecutive rows with the same PersonID shows the name and edit links, and the
    ''' class flips only when PersonID changes. For PersonIDs 5, 5, 7, the first row gets "dgItem"
    ''' with links, the second gets "dgItem" without links, and the third gets "dgAltItem" with
    ''' links.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        'Shade every other row same as Chrome

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton).Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")
            CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton).Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")

            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If

            e.Item.CssClass = Context.Items("LastItemClass")

        End If
    End Sub

    ''' <summary>
    ''' Items are recreated on postbacks as well, so this attaches the handler before the checkbox
    ''' change events are raised.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'Add onchange handler to make it unnecessary for user to hit Add
            AddHandler CType(e.Item.FindControl("cbxSL"), CheckBox).CheckedChanged, AddressOf slChanged
        End If

    End Sub

    Private Sub slChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim blnChecked As Boolean = CType(sender, CheckBox).Checked
        ' Parent.Parent climbs from the checkbox through its cell to the DataGridItem; ItemIndex
        ' is the position on the current page, matching the DataKeys index.
        Dim intRow As Integer = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex
        Dim strSQL As String

        If blnChecked Then
            strSQL = "INSERT INTO tblCtcShortlist (LoginID, RoleID) VALUES(" & GetCurrentLoginID() & "," & dgResult.DataKeys(intRow) & ")"
            ExecSQLNonQuery(strSQL, 240, False, "")
        Else
            ' The delete is limited to SearchID 0, so the saved search's own rows stay. The grid
            ' is not reloaded here.
            strSQL = "DELETE FROM tblCtcShortlist Where (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND RoleID = " & dgResult.DataKeys(intRow)
            ExecSQLNonQuery(strSQL, 240, False, "")
        End If

    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column flips the direction, for example DisplayName ASC
        ' becomes DESC; a new column starts at ASC.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        ' The default RegenPaging recomputes the counts and paging for the new order.
        LoadData()
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlExport.SelectedIndexChanged
        ' Any runtime error jumps to localerror.
        On Error GoTo localerror

        ' When SearchExport_ProcessExport returns True, the selection has been handled there and
        ' the branches below are skipped.
        If SearchExport_ProcessExport(ddlExport, Me.Page) Then
            'ExportData = Handled by ccExport control
            Exit Sub
        End If

        Dim tbl As New DataTable
        If ddlExport.SelectedValue = "ExcelExportResult" Then
            ' Row No is the RoleID prefixed with "R", and rows are ordered by name, then PersonID.
            Dim strSQL As String = "SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID"
            ' An Excel file is sent only when ExecSQLDR's result reads as a positive number;
            ' otherwise the message is appended.
            If NZInt(ExecSQLDR(strSQL, tbl, 240, False, ""), 0) > 0 Then
                SendXLSX(tbl, "ContactSearchResult.xlsx")
            Else
                lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
            ' Uses SearchID 0 whatever CSID the page shows.
            Dim strSQL As String = "SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID"
            If NZInt(ExecSQLDR(strSQL, tbl, 240, False, ""), 0) > 0 Then
                SendXLSX(tbl, "ContactSearchShortlist.xlsx")
            Else
                lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
            End If

        ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
            ' Three empty columns are appended to each row of the function's output.
            Dim strSQL As String = "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")"
            If NZInt(ExecSQLDR(strSQL, tbl, 240, False, ""), 0) > 0 Then
                SendXLSX(tbl, "TransferListResult.xlsx")
            Else
                lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
            End If

        ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
            Dim strSQL As String = "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")"
            If NZInt(ExecSQLDR(strSQL, tbl, 240, False, ""), 0) > 0 Then
                SendXLSX(tbl, "TransferListShortlist.xlsx")
            Else
                lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
            End If

        ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
            ' This query has no login or search filter.
            Dim strSQL As String = "SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName"
            If NZInt(ExecSQLDR(strSQL, tbl, 240, False, ""), 0) > 0 Then
                SendXLSX(tbl, "TransferGroupList.xlsx")
            Else
                lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
            End If
        End If

        ' Resetting to the first entry lets the same option be chosen again, because
        ' SelectedIndexChanged fires only when the selection changes.
        ddlExport.SelectedIndex = 0

        Exit Sub

' Errors are logged, the user sees a message and the export selection is reset.
localerror:
        ' The log text names SearchResult.aspx, not this page's file name.
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text = lblError.Text & "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0


    End Sub

#Region "Advanced Paging Control Handlers"

    ''' <summary>
    ''' Each paging button passes its mode to LoadData; none of these modes reruns the count
    ''' queries.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' RegenGridOnly also skips the counts and only rebuilds the grid.
        LoadData(Paging.RegenGridOnly)
    End Sub


#End Region

End Class

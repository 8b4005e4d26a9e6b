' Shows a paged, sortable grid of contact roles shortlisted under a saved search, whose ID comes
' from the query string. The user can tick roles on or off a working shortlist and export several
' lists to Excel. The search ID, sort column and sort direction live in ViewState. Every grid
' refresh goes through LoadData, which hands query fragments to the DGPaging helper. First load
' fills the export dropdown, echoes the search ID into a sibling frame and builds the grid with
' fresh counts; sort and paging postbacks call LoadData again with the matching paging option.
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports IGWebAppSecure

Public Class SearchResult_CCS
    Inherits System.Web.UI.Page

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
        ' Cleared on every request so an error message appears only for the request that produced
        ' it.
        lblError.Text = ""

        'Put user code to initialize the page here
        If Not IsPostBack Then
            SearchExport_PopulateOptions(ddlExport, False, False)

            ' Without csid on first load, nothing is stored and no grid is built; later LoadData
            ' calls then fall back to search ID 0 through NZInt.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")

                ' Only a positive numeric ID is written into the hCSID field of the SearchBar
                ' frame, through a script block registered for this render.
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If

                ' The direction keeps a leading space because it is appended straight after column
                ' names, e.g. "DisplayName" & " ASC".
                ViewState("strOrderBy") = "DisplayName"
                ViewState("strOrderDir") = " ASC"
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        Else
            ' On postbacks the hover highlight is registered without a grid; LoadData passes
            ' dgResult when it rebinds.
            HighlightRowOnHover(Page, Nothing)
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        ' A new connection is created per call; DGPaging fills dgResult, shows or hides pnlPaging
        ' and reports into lblError.
        Dim paging As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))

        ' SL is 1 when the row's role also sits in this login's SearchID 0 list, otherwise 0.
        paging.strFields = "CASE WHEN SR.RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)) THEN 1 ELSE 0 END AS SL, SR.*"
        paging.strFrom = "vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        ' Only rows shortlisted under this search for this login are shown; a missing or
        ' non-numeric CSID becomes 0, which selects the SearchID 0 list itself.
        paging.strWhere = "SL.SearchID = " & NZInt(Me.ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
        paging.strKeyField = "SR.RoleID"
        ' PersonID and RoleID break ties in the same direction so pages stay stable when names repeat, e.g.
        ' "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC".
        paging.strOrderBy = Me.ViewState.Item("strOrderBy") & Me.ViewState("strOrderDir") & ", SR.PersonID" & Me.ViewState("strOrderDir") & ", SR.RoleID" & Me.ViewState("strOrderDir")

        ' Counts are recomputed only on RegenPaging, so page navigation keeps the labels' earlier
        ' text.
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            ' Distinct PersonID values are counted, so a person with three roles counts once;
            ' ISNULL makes a null EntityType count as an individual, and 'O' counts as an
            ' organisation.
            Dim NumIndiv = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(Me.ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            Dim NumOrg = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(Me.ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)

            If NumIndiv > 0 Then
                ' For example, 1 gives "1 Individual" and 3 gives "3 Individuals"; a count of 0
                ' hides the label.
                lblIndividualResultCount.Text = NumIndiv & " " & IIf(NumIndiv > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If

            If NumOrg > 0 Then
                lblOrganisationResultCount.Text = NumOrg & " " & IIf(NumOrg > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If
        End If

        paging.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Page, dgResult)

        ' Grid visibility follows whatever GenGrid set on the paging panel.
        dgResult.Visible = pnlPaging.Visible
        If dgResult.Items.Count = 0 Then lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
    End Sub

    ''' <summary>
    ''' Context.Items carries the previous row's PersonID and CSS class across rows of one request.
    ''' The name and edit links show only when PersonID differs from the row before. The class flips
    ''' only at such a change, so adjacent rows of one person share a shade. Trace for PersonIDs 5,
    ''' 5, 7: the start value is Nothing, so row one becomes dgAltItem with links, row two stays
    ''' dgAltItem without links, and row three becomes dgItem with links.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lbnDispName As RedirectLinkButton = e.Item.FindControl("lbnDispName")
            lbnDispName.Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")

            Dim lbnEdit As RedirectLinkButton = e.Item.FindControl("lbnEdit")
            lbnEdit.Visible = Context.Items("LastPID") <> e.Item.DataItem("PersonID")

            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If

            e.Item.CssClass = Context.Items("LastItemClass")
        End If
    End Sub

    ''' <summary>
    ''' ItemCreated also runs when rows are rebuilt on postback, so attaching the handler here lets
    ''' CheckedChanged reach slChanged for each data row.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim CBX As CheckBox = e.Item.FindControl("cbxSL")
            AddHandler CBX.CheckedChanged, AddressOf slChanged
        End If
    End Sub

    Private Sub slChanged(ByVal sender As Object, ByVal e As EventArgs)
        Dim SL As Boolean = CBool(CType(sender, CheckBox).Checked)
        ' The checkbox sits in a table cell whose parent is the DataGridItem, and its ItemIndex
        ' selects that row's entry in DataKeys.
        Dim RowIdx As Integer = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex
        Dim SQL As String

        ' Ticking inserts a row for this login and role. Unticking deletes only the SearchID 0
        ' row, so the saved search's own rows remain.
        If SL Then
            SQL = "INSERT INTO tblCtcShortlist (LoginID, RoleID) VALUES(" & GetCurrentLoginID() & "," & dgResult.DataKeys(RowIdx) & ")"
            ExecSQLNonQuery(SQL, 240, False, "")
        Else
            SQL = "DELETE FROM tblCtcShortlist Where (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0) AND RoleID = " & dgResult.DataKeys(RowIdx)
            ExecSQLNonQuery(SQL, 240, False, "")
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current column toggles the direction, so DisplayName ASC becomes DESC;
        ' clicking another column restarts at ASC. The grid and counts are then rebuilt.
        If Me.ViewState("strOrderBy") = e.SortExpression Then
            Me.ViewState("strOrderDir") = IIf(Me.ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            Me.ViewState("strOrderBy") = e.SortExpression
            Me.ViewState("strOrderDir") = " ASC"
        End If
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlExport.SelectedIndexChanged
        ' Any runtime error jumps to ErrorHandler, which logs it and resets the dropdown.
        On Error GoTo ErrorHandler

        ' SearchExport_ProcessExport returns True when it has handled the chosen option itself;
        ' only otherwise are the local options below tried.
        If SearchExport_ProcessExport(ddlExport, Page) Then
            'Already processed.
        Else
            Dim dtData As New DataTable
            If ddlExport.SelectedValue = "ExcelExportResult" Then
                ' The results export uses the current search ID, and the shortlist export below
                ' uses SearchID 0. Each row is labelled 'R' plus its RoleID. A file is sent only
                ' when the ExecSQLDR result, through NZInt, is positive.
                If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(Me.ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dtData, 240, False, ""), 0) > 0 Then
                    SendXLSX(dtData, "ContactSearchResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
                If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dtData, 240, False, ""), 0) > 0 Then
                    SendXLSX(dtData, "ContactSearchShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
                ' Three blank columns are appended so the exported sheet has room for movement
                ' entries.
                Dim strSQL As String = "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")"
                If NZInt(ExecSQLDR(strSQL, dtData, 240, False, ""), 0) > 0 Then
                    SendXLSX(dtData, "TransferListResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
                Dim strSQL As String = "SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")"
                If NZInt(ExecSQLDR(strSQL, dtData, 240, False, ""), 0) > 0 Then
                    SendXLSX(dtData, "TransferListShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
                Dim strSQL As String = "SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName"
                If NZInt(ExecSQLDR(strSQL, dtData, 240, False, ""), 0) > 0 Then
                    SendXLSX(dtData, "TransferGroupList.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            End If
        End If

        ' Resetting to the first entry lets the same option raise SelectedIndexChanged again next
        ' time.
        ddlExport.SelectedIndex = 0
        Exit Sub

ErrorHandler:
        ' An error is logged, a message is shown, and the selection is reset.
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The paging buttons pass navigation options rather than RegenPaging, so the result counts are
    ''' not recomputed.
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
        ' RegenGridOnly rebinds the grid for the page chosen in cmbPage, without recomputing the
        ' counts.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

End Class

' Shows the current login's saved contact search results in a paged DataGrid, lets the user tick
' roles onto or off their shortlist, and offers Excel exports. On the first request the csid query
' value, the sort column and the sort direction are stored in ViewState. Every later reload reads
' them back from there. LoadData is the single entry point for filling the grid, and Page_Load,
' the sort handler and the paging controls each call it with a different paging option. While rows
' are bound, Context.Items carries the previous row's person through the request so that each
' person's roles are drawn as one visual group.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports IGWebAppSecure.Main

Public Class SearchResult
    Inherits System.Web.UI.Page

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The grid is filled here only on the first request and only when csid is present. On
    ''' postbacks the event handlers call LoadData instead. lblError is cleared first, so export and
    ''' empty-result messages last for one round trip only.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        If Not IsPostBack Then
            'Populate export options combobox
            SearchExport_PopulateOptions(ddlExport, False, False)

            ' Without csid nothing is loaded, and ViewState CSID stays unset.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                ' The script is registered only for a positive id. It writes the id into the hCSID
                ' element of the parent window's SearchBar frame.
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    'Force the search bar to pick up various ID, embedded within an a client script to ensure it runs after the page is fully loaded
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If

                ' strOrderDir keeps a leading space because LoadData appends it directly to a
                ' column name, e.g. "DisplayName" & " ASC".
                ViewState("strOrderBy") = "DisplayName"
                ViewState("strOrderDir") = " ASC"
                LoadData(DGPaging.Paging.RegenPaging)
            End If
        Else
            HighlightRowOnHover(Me.Page, Nothing)
        End If
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        'Load Searchlist
        Dim pDG As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        ' SL is 1 when the role also sits in the current login's own shortlist (SearchID 0),
        ' otherwise 0.
        pDG.strFields = "CASE WHEN SR.RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE (LoginID = " & Main.GetCurrentLoginID & " AND SearchID = 0)) THEN 1 ELSE 0 END AS SL, SR.*"
        pDG.strFrom = "vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        ' An unset CSID gives "SL.SearchID = 0", which selects the shortlist itself.
        pDG.strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
        ' The ORDER BY built next repeats the direction on every column. For DisplayName DESC it
        ' becomes "DisplayName DESC, SR.PersonID DESC, SR.RoleID DESC". This keeps each person's
        ' roles adjacent, which the grouping in dgResult_ItemDataBound depends on.
        pDG.strKeyField = "SR.RoleID"

        'Sort within each individual grouped by Role
        pDG.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")

        ' Counts are recomputed only on RegenPaging, so page moves keep the previous label text.
        ' Each query counts distinct people. Rows with EntityType 'O' count as organisations, and
        ' all others, including NULL, count as individuals.
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            'Count the entries
            Dim intCount As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            Dim intCountOrg As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)
            ' For example, a count of 1 shows "1 Individual", 3 shows "3 Individuals", and 0 hides
            ' the label.
            If intCount > 0 Then
                lblIndividualResultCount.Text = intCount & " " & CStr(IIf(intCount > 1, "Individuals", "Individual"))
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If
            If intCountOrg > 0 Then
                lblOrganisationResultCount.Text = intCountOrg & " " & CStr(IIf(intCountOrg > 1, "Organisations", "Organisation"))
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If
        End If

        pDG.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Me.Page, dgResult)
        ' The grid's visibility follows whatever state pnlPaging was left in by GenGrid.
        dgResult.Visible = pnlPaging.Visible

        ' This tests only the items on the page just generated.
        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
        End If
    End Sub

    ''' <summary>
    ''' Context.Items lives for one request, so LastPID and LastItemClass start as Nothing on every
    ''' bind. The CSS class flips only when PersonID changes. For PersonIDs 5, 5, 7, the first row
    ''' flips from Nothing to "dgAltItem", the second keeps "dgAltItem", and the third becomes
    ''' "dgItem".
    ''' </summary>
    Private Sub dgResult_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        Dim pLink As RedirectLinkButton
        Dim pHyperLink As HyperLink

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'Show the person name/link only on 1st row
            pLink = CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton)
            ' This check and the next one must run before LastPID is updated below. Otherwise the
            ' first row of each person would also hide its links.
            pLink.Visible = CType(Context.Items("LastPID"), Object) <> e.Item.DataItem("PersonID")

            'Show only the edit link for the person name 1st time round
            pLink = CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton)
            pLink.Visible = CType(Context.Items("LastPID"), Object) <> e.Item.DataItem("PersonID")

            'Define custom logic to determine, which row style do we need
            If CType(Context.Items("LastPID"), Object) <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                Context.Items("LastItemClass") = CType(IIf(CType(Context.Items("LastItemClass"), [Object]) = "dgItem", "dgAltItem", "dgItem"), [Object])
            End If

            'Set the item style for the current item
            e.Item.CssClass = CStr(Context.Items("LastItemClass"))
        End If
    End Sub

    ''' <summary>
    ''' ItemCreated also fires when the grid is rebuilt on postback. That lets the handler be
    ''' attached before checkbox change events are raised.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'Hook onto the CheckChanged event for the Shortlist checkbox
            Dim pCheckBox As CheckBox = CType(e.Item.FindControl("cbxSL"), CheckBox)
            AddHandler pCheckBox.CheckedChanged, AddressOf slChanged
        End If
    End Sub

    ''' <summary>
    ''' Parent.Parent expects the checkbox to sit directly in a cell of its DataGridItem. ItemIndex
    ''' is a position on the current page and is used to index dgResult.DataKeys.
    ''' </summary>
    Private Sub slChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim pChecked As Boolean = CType(sender, CheckBox).Checked
        Dim pIndex As Integer = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex
        Dim pSQLCmd As String
        Dim pSQLStatus As String

        'When a user checks a checkbox add searched person into shortlist
        If pChecked = True Then
            ' The key is concatenated into the statement, so the shortlist row is added
            ' immediately without reloading the grid.
            pSQLCmd = "INSERT INTO tblCtcShortlist (LoginID, RoleID) VALUES(" & Main.GetCurrentLoginID & "," & dgResult.DataKeys.Item(pIndex) & ")"
            ExecSQLNonQuery(pSQLCmd, 240, False, "")
        Else
            'When the user unchecks a checkbox then remove searched person from shortlist
            pSQLCmd = "DELETE FROM tblCtcShortlist Where (LoginID = " & Main.GetCurrentLoginID & " AND SearchID = 0) AND RoleID = " & dgResult.DataKeys.Item(pIndex)
            ExecSQLNonQuery(pSQLCmd, 240, False, "")
        End If
    End Sub

    ''' <summary>
    ''' Clicking the same column twice gives " ASC" then " DESC". A new column always restarts at "
    ''' ASC".
    ''' </summary>
    Private Sub dgResult_SortCommand(source As Object, e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        'Toggle sort direction only if sortexpression equals to previous sortexpression
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        ' RegenPaging also refreshes the count labels.
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlExport.SelectedIndexChanged
        ' Any error jumps past ReloadPage to the handler, which logs it, shows a message and
        ' resets the dropdown.
        On Error GoTo ErrorHandler

        'Check for export code
        If SearchExport_ProcessExport(ddlExport, Me.Page) Then GoTo ReloadPage

        ' The Select below fills pdt from one query per export choice. It sends the workbook when
        ' the returned value is positive, and otherwise appends a message.
        Dim pdt As New DataTable
        Dim pResult As Integer
        Dim pstrError As String

        Select Case ddlExport.SelectedValue
            Case "ExcelExportResult"
                'Export searchlist into excel
                pResult = NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", pdt, 240, False, ""), 0)
                If pResult > 0 Then
                    SendXLSX(pdt, "ContactSearchResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            Case "ExcelExportShortlist"
                'Export shortlist into excel
                pResult = NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", pdt, 240, False, ""), 0)
                If pResult > 0 Then
                    SendXLSX(pdt, "ContactSearchShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            Case "ExcelExportTransferResult"
                'Export transferlist (searchresult) into excel
                pResult = NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")", pdt, 240, False, ""), 0)
                If pResult > 0 Then
                    SendXLSX(pdt, "TransferListResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            Case "ExcelExportTransferShortlist"
                'Export transferlist (shortlist) into excel
                pResult = NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")", pdt, 240, False, ""), 0)
                If pResult > 0 Then
                    SendXLSX(pdt, "TransferListShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            Case "ExcelExportTransferGrouplist"
                'Export grouplist into excel
                pResult = NZInt(ExecSQLDR("SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName", pdt, 240, False, ""), 0)
                If pResult > 0 Then
                    SendXLSX(pdt, "TransferGroupList.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
        End Select
' This point is reached both when SearchExport_ProcessExport handled the choice and after the
' Select.
ReloadPage:
        'Force combobox back to first item again
        ddlExport.SelectedIndex = 0
        Exit Sub

ErrorHandler:
        ' Err is logged with its number and description before the user sees a generic message.
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to complete the export."
        ddlExport.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Each paging control passes its own option to LoadData. Only sorting and the first load use
    ''' RegenPaging, which recounts.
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

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' RegenGridOnly rebuilds the grid without recomputing the count labels.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub


End Class

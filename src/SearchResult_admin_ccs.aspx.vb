' Shows the current login's shortlisted contact roles for one search, chosen by the csid query
' string, in a paged, sortable grid, and lets the user merge roles, delete people and export lists
' to Excel. On the first request Page_Load stores the search id and a default sort in ViewState
' and calls LoadData. LoadData builds the query pieces for a DGPaging helper and, when paging is
' regenerated, recounts individuals and organisations. Every sort, paging and item command changes
' ViewState first and then calls LoadData again. Row binding uses per-request Context.Items to
' group rows by person, and merging takes two clicks whose state is kept in ViewState.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports System.Data.SqlClient
Imports iControls
Imports System.Web

''' <summary>
''' State kept across postbacks lives in ViewState: CSID, strOrderBy and strOrderDir always, and
''' MergeSubRoleID with MergeSubRoleDesc while a merge is in progress.
''' </summary>
Public Class SearchResult_admin_ccs
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Handlers append to lblError with &=, so clearing it here stops messages from an earlier
        ' postback from showing again.
        lblError.Text = ""
        If Not IsPostBack Then
            SearchExport_PopulateOptions(ddlExport, True, False)

            ' Without a csid the first request binds nothing, and the grid stays empty until a
            ' postback loads it.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")

                ' Only a positive search id is written into the hCSID field of the parent window's
                ' SearchBar frame.
                If NZInt(ViewState("CSID"), 0) > 0 Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")

                ' dgResult_SortCommand later toggles or replaces these defaults.
                ViewState("strOrderBy") = "DisplayName"
                ViewState("strOrderDir") = " ASC"

                LoadData()
            End If
        Else
            ' Postbacks pass Nothing for the grid here, while LoadData passes dgResult after each
            ' bind.
            HighlightRowOnHover(Me.Page, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The default RegenPaging recounts the result labels and rebuilds paging. The other options
    ''' move between pages or redraw rows without recounting.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim pg As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        Dim strSQL As String
        Dim intIndiCount, intOrgCount As Integer

        With pg
            .strFields = "SR.*"
            .strFrom = "vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
            ' Rows are limited to the shortlist entries of this search for the current login, and
            ' a missing CSID falls back to SearchID 0.
            .strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
            .strKeyField = "SR.RoleID"
            ' PersonID then RoleID break ties in the same direction as the chosen column, so a
            ' person's roles stay together and paging stays stable. For example "DisplayName"
            ' with " ASC" gives "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC". The
            ' direction values carry their own leading space.
            .strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")

            If PagingOpt = DGPaging.Paging.RegenPaging Then
                ' The counts read vwCtcSearchResults, not the admin view used by the grid, and
                ' count distinct people rather than roles. A NULL EntityType counts as an
                ' individual.
                strSQL = "SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'"
                intIndiCount = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)

                strSQL = "SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'"
                ' For example, three shortlisted people of whom one has EntityType 'O' give
                ' intIndiCount 2 and intOrgCount 1.
                intOrgCount = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)

                If intIndiCount > 0 Then
                    ' With those numbers the labels read "2 Individuals" and "1 Organisation", and
                    ' a count of zero hides its label.
                    lblIndividualResultCount.Text = intIndiCount & " " & IIf(intIndiCount > 1, "Individuals", "Individual")
                    lblIndividualResultCount.Visible = True
                Else
                    lblIndividualResultCount.Visible = False
                End If

                If intOrgCount > 0 Then
                    lblOrganisationResultCount.Text = intOrgCount & " " & IIf(intOrgCount > 1, "Organisations", "Organisation")
                    lblOrganisationResultCount.Visible = True
                Else
                    lblOrganisationResultCount.Visible = False
                End If
            End If

            .GenGrid(PagingOpt, False)
            HighlightRowOnHover(Me.Page, dgResult)

            ' The grid is shown only when the paging helper has left the paging panel visible.
            dgResult.Visible = pnlPaging.Visible
            ' This assigns rather than appends, which is why the delete handler saves its own
            ' message before reloading.
            If dgResult.Items.Count = 0 Then lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
        End With
    End Sub

    ''' <summary>
    ''' The grouping below needs a person's roles to arrive next to each other, which the PersonID
    ''' tie-break in strOrderBy provides. Context.Items lasts only for one request, so each binding
    ''' starts with no previous person.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' The name, edit and delete links appear only on a person's first row, so they act
            ' once per person.
            CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnDelete"), ConfirmationLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))

            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                ' Row style alternates per person, not per row. For people A, A, B the first
                ' comparison of an empty LastItemClass with "dgItem" fails, giving dgItem, dgItem,
                ' dgAltItem.
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If
            e.Item.CssClass = Context.Items("LastItemClass")

            Dim lbnMergeSub As LinkButton = CType(e.Item.FindControl("lbnMergeSub"), LinkButton)
            Dim lbnMergeMain As ConfirmationLinkButton = CType(e.Item.FindControl("lbnMergeMain"), ConfirmationLinkButton)
            Dim intMergeSubRoleID As Integer = NZInt(ViewState("MergeSubRoleID"), 0)

            ' In merge mode the pick-to-remove links are hidden, and every row except the chosen
            ' one offers a keep link. Its confirmation joins the stored description with the row's
            ' own message, with <br/> turned into spaces.
            If intMergeSubRoleID > 0 Then
                lbnMergeSub.Visible = False

                If NZInt(lbnMergeMain.CommandArgument, 0) = intMergeSubRoleID Then
                    lbnMergeMain.Visible = False
                    lbnMergeMain.ConfirmationMessage = ""
                Else
                    lbnMergeMain.Visible = True
                    lbnMergeMain.ConfirmationMessage = "Please confirm merging records\n\nRemove: " & ViewState("MergeSubRoleDesc") & "\nKeep: " & Replace(lbnMergeMain.ConfirmationMessage, "<br/>", " ") & "\n\nNote: You have to merge all roles for a record to be completely removed."
                End If
            Else
                ' Outside merge mode only the pick-to-remove link shows, and no confirmation text
                ' is left on the hidden keep link.
                lbnMergeSub.Visible = True
                lbnMergeMain.Visible = False
                lbnMergeMain.ConfirmationMessage = ""
            End If
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column again flips between " ASC" and " DESC". A different
        ' column starts at " ASC". LoadData then runs with RegenPaging.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        LoadData()
    End Sub

    Private Sub dgResult_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgResult.ItemCommand
        ' UCase makes the command names match regardless of case.
        Select Case UCase(e.CommandName)
            Case "MERGESUB"
                ViewState("MergeSubRoleID") = NZInt(e.CommandArgument, 0)
                ' The description reads like "Name, Organisation (RoleID) Department Designation".
                ' A missing organisation shows as 'Personal' and missing department or designation
                ' parts are dropped.
                ViewState("MergeSubRoleDesc") = NZStr(ExecSQLScalar("SELECT ISNULL(DisplayName,'') + ', ' + ISNULL(Organisation,'Personal') + ' (' + CAST(vwCtcPRoles.RoleID AS nvarchar) + ')' + ISNULL(' ' + Department + ' ' + Designation,ISNULL(' ' + Department,ISNULL(' ' + Designation,''))) FROM vwCtcPRoles WHERE RoleID=" & NZInt(e.CommandArgument, 0), 240, False, ""), "")

                ' RegenGridOnly redraws the rows in merge mode without recounting or changing the
                ' page.
                LoadData(DGPaging.Paging.RegenGridOnly)
            Case "MERGEMAIN"
                Dim intSubRoleID As Integer = NZInt(ViewState("MergeSubRoleID"), 0)
                Dim intMainRoleID As Integer = NZInt(e.CommandArgument, 0)

                ' The merge runs only when both role ids are positive and different. It passes the
                ' login id, the role to keep, then the role to remove.
                If intSubRoleID > 0 And intMainRoleID > 0 And intSubRoleID <> intMainRoleID Then ExecSQLNonQuery("EXEC dbo.spMain_MergeRecords " & GetCurrentLoginID() & ", 'RoleID', " & SQLQuotes(intMainRoleID, DBType.DBStringN) & ", " & SQLQuotes(intSubRoleID, DBType.DBStringN), 240, False, "")
                ' Clearing the stored id makes NZInt return 0, so the grid leaves merge mode on
                ' this reload.
                ViewState("MergeSubRoleID") = ""

                LoadData(DGPaging.Paging.RegenGridOnly)

                lblError.Text &= "Merge records executed."
            Case "DELETE"
                ' CommandArgument is expected as "PersonID,RoleID". Any other shape leaves both
                ' ids at 0.
                Dim DeleteArgument As String() = Split(e.CommandArgument, ",")
                Dim intRoleID As Integer
                Dim intPersonID As Integer

                If DeleteArgument.Length = 2 Then
                    intPersonID = NZInt(DeleteArgument(0), 0)
                    intRoleID = NZInt(DeleteArgument(1), 0)
                End If

                DeletePersonContact(intPersonID, lblError.Text)
                lblError.Text &= "Delete record executed."
                ' The delete message is saved and restored after LoadData, so LoadData's "No
                ' matching records" assignment cannot wipe it out.
                Dim strDeleteMsg As String = lblError.Text
                lblError.Text = ""
                LoadData(DGPaging.Paging.RegenPaging)
                lblError.Text &= strDeleteMsg
        End Select
    End Sub

    Protected Sub ddlExport_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlExport.SelectedIndexChanged
        On Error GoTo ErrHandler
        Dim myDT As DataTable

        ' When SearchExport_ProcessExport returns True the handler stops here, and the Excel
        ' options below never run.
        If SearchExport_ProcessExport(ddlExport, Me.Page) Then Exit Sub
        myDT = New DataTable

        If ddlExport.SelectedValue = "ExcelExportResult" Then
            ' A positive ExecSQLDR return sends the table as an .xlsx file, and anything else
            ' shows the failure message. [Row No] prefixes the role id, so RoleID 42 becomes
            ' "R42".
            If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", myDT), 0) > 0 Then
                SendXLSX(myDT, "ContactSearchResult.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
            ' The shortlist export reads the entries stored under SearchID 0 for the current
            ' login, whatever search is open.
            If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", myDT), 0) > 0 Then
                SendXLSX(myDT, "ContactSearchShortlist.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
            ' The transfer exports add three empty columns, Remove From, Add To and Movement
            ' Remarks, for the user to fill in the spreadsheet.
            If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")", myDT), 0) > 0 Then
                SendXLSX(myDT, "TransferListResult.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
            If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")", myDT), 0) > 0 Then
                SendXLSX(myDT, "TransferListShortlist.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
            ' The group list is read with no login or search filter.
            If NZInt(ExecSQLDR("SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName", myDT), 0) > 0 Then
                SendXLSX(myDT, "TransferGroupList.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        End If

        ' Resetting the selection lets the same option fire SelectedIndexChanged again. An error
        ' resets it in the handler below.
        ddlExport.SelectedIndex = 0

        ' Exit Sub keeps a successful run from falling into the error handler below.
        Exit Sub
' Errors are logged and a message is shown on the page.
ErrHandler:
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description)
        lblError.Text &= "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        ' Each paging button passes its DGPaging option to LoadData, which keeps the current sort
        ' and search.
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
        ' Choosing a page from cmbPage redraws the grid with RegenGridOnly, leaving the counts
        ' unchanged.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub
End Class

' Shows an admin grid of the contact roles on the current login's shortlist for one saved search,
' with paging, sorting, role merging, contact deletion and Excel exports. On first request
' Page_Load copies the search id from the query string into ViewState, sets the default sort and
' calls LoadData, which builds a DGPaging query filtered by that search id and the current login.
' The sort, paging and grid command handlers change ViewState and then call LoadData again, so
' ViewState carries the search id, sort column, sort direction and any pending merge role across
' postbacks. A merge takes two clicks: the first stores the role to remove, and the second runs
' the merge procedure and clears the stored role.
Option Explicit On

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports draraVel.modData
Imports draraVel.modUtils
Imports iControls
Imports IGWebAppSecure
Imports draraVel.modExport

Public Class SearchResult_admin_Seltano
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so that only messages added by this request's handlers are
        ' shown; event handlers run after Load.
        lblError.Text = ""

        ' Data loads only on first request; on postback the event handler that fired calls
        ' LoadData.
        If Not IsPostBack Then
            'populate export dropdownlist 
            SearchExport_PopulateOptions(ddlExport, True, False)

            'check if user requesting to reload previous search result
            If Request.QueryString("csid") <> "" Then
                ' Kept in ViewState so every later LoadData and export uses the same search id; it
                ' is always read through NZInt with a default of 0.
                ViewState("CSID") = Request.QueryString("csid")

                ' Only a positive id is pushed into the hCSID field of the parent SearchBar frame,
                ' so that frame tracks the search being shown.
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    'force upward into search bar
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If

                ViewState("strOrderBy") = "DisplayName"
                ' The direction has a leading space because LoadData appends it directly to the
                ' column name, e.g. "DisplayName" & " ASC".
                ViewState("strOrderDir") = " ASC"

                LoadData()
            End If
        Else
            ' Called with no grid here; each LoadData call registers hover highlighting again for
            ' dgResult.
            HighlightRowOnHover(Me.Page, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' The default RegenPaging recounts results and rebuilds paging; the other options only move
    ''' between pages or rebind the current page.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim objPage As New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))

        objPage.strFields = "SR.*"
        objPage.strFrom = "vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID"
        ' Restricts rows to roles that the current login has shortlisted under this search id.
        objPage.strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID()
        objPage.strKeyField = "SR.RoleID"
        ' PersonID and RoleID in the same direction break ties, so rows with equal sort values keep a stable
        ' order across pages, e.g. "DisplayName ASC, SR.PersonID ASC, SR.RoleID ASC".
        objPage.strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")

        ' Counts run only when paging is regenerated, so page navigation and RegenGridOnly reloads
        ' skip these two queries.
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            ' Counts distinct people, not roles, so a person with three shortlisted roles counts
            ' once. ISNULL turns a NULL EntityType into '', so NULL counts as an individual and
            ' only 'O' counts as an organisation.
            Dim intIndividualCount As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            Dim intOrganisationCount As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)

            If intIndividualCount > 0 Then
                ' For example, 1 gives "1 Individual" and 5 gives "5 Individuals"; a count of zero
                ' hides the label.
                lblIndividualResultCount.Text = intIndividualCount & " " & IIf(intIndividualCount > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If

            If intOrganisationCount > 0 Then
                lblOrganisationResultCount.Text = intOrganisationCount & " " & IIf(intOrganisationCount > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If
        End If

        ' GenGrid runs the query and binds dgResult, which raises dgResult_ItemDataBound for each
        ' row.
        objPage.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Me.Page, dgResult)
        dgResult.Visible = pnlPaging.Visible

        ' This assigns rather than appends, which is why the command handlers add their own
        ' messages only after LoadData returns.
        If dgResult.Items.Count = 0 Then lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
    End Sub

    ''' <summary>
    ''' Context.Items lasts for one request, so LastPID and LastItemClass start empty on each bind.
    ''' A person's roles sit next to each other only when the sort column has the same value for all
    ''' of them, as with the default DisplayName. For PersonIDs 7, 7, 9 the classes come out as
    ''' dgItem, dgItem, dgAltItem, so the row colour changes per person and not per row.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Name, edit and delete links appear only on the first row of each consecutive run of
            ' the same PersonID.
            CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            CType(e.Item.FindControl("lbnDelete"), ConfirmationLinkButton).Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))

            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If

            e.Item.CssClass = Context.Items("LastItemClass")

            'customized processing of merge sub roles and merge main roles
            Dim lbnMergeSub As LinkButton = CType(e.Item.FindControl("lbnMergeSub"), LinkButton) 'left column
            Dim lbnMergeMain As ConfirmationLinkButton = CType(e.Item.FindControl("lbnMergeMain"), ConfirmationLinkButton) 'right column

            ' A positive value means the first merge click has chosen a role to remove.
            Dim intMergeSubRoleID As Integer = NZInt(ViewState("MergeSubRoleID"), 0)

            If intMergeSubRoleID > 0 Then
                'merging is active, remove left column merge sub icon
                lbnMergeSub.Visible = False

                ' The merge-main CommandArgument is the role id, as MERGEMAIN reads it, so hiding
                ' the link on the chosen row prevents merging a role into itself.
                If NZInt(lbnMergeMain.CommandArgument, 0) = intMergeSubRoleID Then
                    'this is the same role, disable merge main option
                    lbnMergeMain.Visible = False
                    lbnMergeMain.ConfirmationMessage = ""
                Else
                    'this is different role, prompt an alert for selecting main role
                    lbnMergeMain.Visible = True
                    ' Rebuilt on each bind from the message the row carries at binding time, with
                    ' <br/> replaced by spaces and the stored description of the role being
                    ' removed.
                    lbnMergeMain.ConfirmationMessage = "Please confirm merging records\n\nRemove: " & ViewState("MergeSubRoleDesc") & "\nKeep: " & Replace(lbnMergeMain.ConfirmationMessage, "<br/>", " ") & "\n\nNote: You have to merge all roles for a record to be completely removed."
                End If
            Else
                'merging is not initialised 
                lbnMergeSub.Visible = True

                ' With no merge pending, only the merge-sub link shows, so the first click must
                ' pick the role to remove.
                lbnMergeMain.Visible = False
                lbnMergeMain.ConfirmationMessage = ""
            End If

        End If
    End Sub

    ''' <summary>
    ''' Clicking the current column toggles the direction; a new column starts ascending. For
    ''' example, DisplayName ASC clicked again becomes DESC, while clicking Organisation gives
    ''' Organisation ASC.
    ''' </summary>
    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        ' Uses the default RegenPaging, so counts and paging are rebuilt under the new order.
        LoadData()
    End Sub

    Private Sub dgResult_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles dgResult.ItemCommand
        ' UCase makes command names case-insensitive.
        Select Case UCase(e.CommandName)
            Case "MERGESUB" 'remember which role to be removed
                ViewState("MergeSubRoleID") = NZInt(e.CommandArgument, 0)
                ' Builds the description shown in the merge confirmation, e.g. "Name, Personal
                ' (42) Sales Manager". A NULL Organisation becomes "Personal". A NULL Department
                ' or Designation makes the first ISNULL branch NULL, so the chain falls back to
                ' whichever one is present, or to nothing.
                ViewState("MergeSubRoleDesc") = NZStr(ExecSQLScalar("SELECT ISNULL(DisplayName,'') + ', ' + ISNULL(Organisation,'Personal') + ' (' + CAST(vwCtcPRoles.RoleID AS nvarchar) + ')' + ISNULL(' ' + Department + ' ' + Designation,ISNULL(' ' + Department,ISNULL(' ' + Designation,''))) FROM vwCtcPRoles WHERE RoleID=" & NZInt(e.CommandArgument, 0), 240, False, ""), "")
                ' Rebinds the current page so that ItemDataBound can show the merge targets.
                LoadData(DGPaging.Paging.RegenGridOnly)
            Case "MERGEMAIN" 'merging to main role
                Dim intSubRoleID As Integer = NZInt(ViewState("MergeSubRoleID"), 0)
                Dim intMainRoleID As Integer = NZInt(e.CommandArgument, 0)

                'perform merging
                If intSubRoleID > 0 And intMainRoleID > 0 And intSubRoleID <> intMainRoleID Then
                    ' The main (kept) role id is passed before the sub (removed) role id.
                    ExecSQLNonQuery("EXEC dbo.spMain_MergeRecords " & Main.GetCurrentLoginID() & ", 'RoleID', " & SQLQuotes(intMainRoleID, DBType.DBStringN) & ", " & SQLQuotes(intSubRoleID, DBType.DBStringN), 240, False, "")
                End If

                'RESET merge sub role id as followup actions is expected to be by right column
                ViewState("MergeSubRoleID") = ""
                ' The pending role is cleared whether or not the merge ran, and the message is
                ' appended after LoadData so that LoadData's assignment cannot overwrite it.
                LoadData(DGPaging.Paging.RegenGridOnly)
                lblError.Text &= "Merge records executed."
            Case "DELETE" 'delete investor
                ' CommandArgument is read as "PersonID,RoleID", e.g. "12,34". Any other shape
                ' leaves both ids at 0.
                Dim arrPids As String() = Split(e.CommandArgument, ",")
                Dim strRoleID As Integer
                Dim strPID As Integer

                If arrPids.Length = 2 Then
                    strPID = NZInt(arrPids(0), 0)
                    strRoleID = NZInt(arrPids(1), 0)
                End If

                DeletePersonContact(strPID, lblError.Text)
                lblError.Text &= "Delete record executed."
                ' The message is held aside because LoadData may assign lblError.Text; it is added
                ' back after the reload.
                Dim strDeleteMsg As String = lblError.Text
                lblError.Text = ""
                ' RegenPaging, because a deletion changes the counts and the page count.
                LoadData(DGPaging.Paging.RegenPaging) 'load latest data
                lblError.Text &= strDeleteMsg
        End Select
    End Sub

    ''' <summary>
    ''' Any runtime error jumps to ErrHandler. SearchExport_ProcessExport returns True when it has
    ''' already handled the choice; otherwise the Excel options below build a DataTable and send it
    ''' only when ExecSQLDR's result, read through NZInt, is positive.
    ''' </summary>
    Protected Sub ddlExport_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ddlExport.SelectedIndexChanged
' Errors are logged, a message is shown and the dropdown is reset.
On Error GoTo ErrHandler
        'first check if user choose to export to module
        If SearchExport_ProcessExport(ddlExport, Me.Page) Then
            'NO REFRESH REQUIRED, save a trip to the database
        Else
            Dim dt As New DataTable

            If ddlExport.SelectedValue = "ExcelExportResult" Then
                ' Uses the same filter as the grid but a fixed DisplayName, PersonID order,
                ' whatever the grid's sort. Row No prefixes the role id, e.g. role 42 gives "R42".
                If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & Main.GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "ContactSearchResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
                ' SearchID 0 is fixed here, so this exports the login's shortlist whatever the
                ' current search id is.
                If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResultsAdmin SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & Main.GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "ContactSearchShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
                ' Adds three empty columns to the exported sheet.
                If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & Main.GetCurrentLoginID() & ")", dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferListResult.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then
                If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & Main.GetCurrentLoginID() & ")", dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferListShortlist.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
                ' This export is not filtered by login.
                If NZInt(ExecSQLDR("SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName", dt, 240, False, ""), 0) > 0 Then
                    SendXLSX(dt, "TransferGroupList.xlsx")
                Else
                    lblError.Text &= "<br/>Unable to export results into excel file."
                End If
            End If
        End If

        ' Resetting the dropdown lets a user pick the same option again, because
        ' SelectedIndexChanged fires only when the selection changes.
        ddlExport.SelectedIndex = 0
        ' Keeps the success path out of the error handler below.
        Exit Sub
ErrHandler:
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & Err.Number & ", Description: " & Err.Description, SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to export results into excel file."
        ddlExport.SelectedIndex = 0
    End Sub

#Region " Paging event "

    ''' <summary>
    ''' Each navigation button passes its own DGPaging option, so the counts are not queried again.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    ''' <summary>
    ''' Rebinds with RegenGridOnly, so the result counts are not queried again.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

#End Region

End Class

' Shows a paged grid of contact roles shortlisted under the search ID given in the query string,
' and lets the user sort it, page through it, tick or untick roles on their own shortlist and
' export lists to Excel. The search ID, the sort column and direction, and the extra field joins
' built from hOD are kept in ViewState, so each postback rebuilds the same query. Page_Load must
' set the search ID and the default sort before the first LoadData call. Row binding reads the
' join count that LoadData saved, and the checkbox handler takes its role key from the grid's
' DataKeys.
Imports IGWebAppSecure

''' <summary>
''' Each sort, paging or selection postback calls LoadData again with its own paging option instead
''' of rebinding stored data.
''' </summary>
Public Class SearchResultRMS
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
        ' Clears any message from the previous request so only this request's errors show.
        lblError.Text = ""
        If Not IsPostBack Then
            SearchExport_PopulateOptions(ddlExport, False, False)

            ' A missing csid parameter also compares equal to an empty string in VB, so without it
            ' nothing loads and the count labels and grid are never filled.
            If Not Request.QueryString("csid") = "" Then
                ViewState("CSID") = Request.QueryString("csid")
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    ' Only a positive search ID is written into the parent frameset's search bar
                    ' field hCSID.
                    ClientScript.RegisterClientScriptBlock(Me.GetType(), "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                End If

                ' The default sort is DisplayName ascending; the leading space in " ASC" lets the
                ' direction be appended straight after the column name.
                ViewState("strOrderBy") = "DisplayName"
                ViewState("strOrderDir") = " ASC"
                LoadData()
            End If

        Else
            HighlightRowOnHover(Me.Page, Nothing)
        End If

    End Sub
    ''' <summary>
    ''' Builds the query, hands it to DGPaging and renders one page. The default RegenPaging also
    ''' recounts individuals and organisations, while the page buttons pass options that skip the
    ''' count.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim objPaging As DGPaging
        Dim strFields As String = ""
        Dim strFrom As String = ""

        ' The extra field joins are built only once per page and cached in ViewState, so later
        ' changes to hOD are not picked up until the page is opened again.
        If Len(ViewState("strFields")) > 0 And Len(ViewState("strFrom")) > 0 Then
            strFields = ViewState("strFields")
            strFrom = ViewState("strFrom")
        Else
            Dim strVal() As String
            Dim iCounter As Integer = 0

            ' For example, "Skill»Region" gives two joins, FD1 and FD2, with columns FD1, FN1, FD2
            ' and FN2, and iCounter ends at 2.
            strVal = Split(hOD.Value, "»")
            For Each strV As String In strVal
                iCounter += 1
                strFields = strFields & ", FD" & iCounter & ".FieldData AS FD" & iCounter & ", FD" & iCounter & ".FieldName AS FN" & iCounter
                ' LEFT OUTER keeps roles that lack a given field, and their FDn column comes back
                ' NULL. Row binding skips those NULL columns.
                strFrom = strFrom & " LEFT OUTER JOIN tblCtcRoleData FD" & iCounter & " ON FD" & iCounter & ".RoleID = SR.RoleID AND FD" & iCounter & ".FieldName = " & SQLQuotes2(strV, DBType.DBStringN)
            Next
            ViewState("strFields") = strFields
            ViewState("strFrom") = strFrom
            ' The join count is stored so dgResult_ItemDataBound knows how many FDn/FNn column
            ' pairs to read.
            ViewState("iCounter") = iCounter
        End If

        objPaging = New DGPaging(dgResult, pnlPaging, lblError, New Data.SqlClient.SqlConnection(ConnStr))
        With objPaging
            ' SL is 1 when the role is on the current login's own shortlist (SearchID 0),
            ' whichever search is being shown.
            .strFields = "CASE WHEN SR.RoleID IN (SELECT RoleID FROM tblCtcShortlist WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)) THEN 1 ELSE 0 END AS SL, SR.*" & strFields
            .strFrom = "vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID" & strFrom
            ' Limits rows to shortlist entries saved under this search ID for the current login. A
            ' missing or non-numeric ID becomes 0 through NZInt.
            .strWhere = "SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID()
            .strKeyField = "SR.RoleID"
            ' PersonID and RoleID are added as tiebreakers in the same direction, e.g. "DisplayName ASC,
            ' SR.PersonID ASC, SR.RoleID ASC". This keeps page boundaries stable when sort values tie.
            .strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", SR.PersonID" & ViewState("strOrderDir") & ", SR.RoleID" & ViewState("strOrderDir")
        End With
        If PagingOpt = DGPaging.Paging.RegenPaging Then
            'Count the number of individuals and organisations
            Dim iIndividual As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')<>'O'", 240, False, ""), 0)
            Dim iOrganisation As Integer = NZInt(ExecSQLScalar("SELECT COUNT(DISTINCT SR.PersonID) FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " AND ISNULL(EntityType,'')='O'", 240, False, ""), 0)
            If iIndividual > 0 Then
                ' For example, 1 gives "1 Individual" and 3 gives "3 Individuals". A zero count
                ' hides the label.
                lblIndividualResultCount.Text = iIndividual & " " & IIf(iIndividual > 1, "Individuals", "Individual")
                lblIndividualResultCount.Visible = True
            Else
                lblIndividualResultCount.Visible = False
            End If
            If iOrganisation > 0 Then
                lblOrganisationResultCount.Text = iOrganisation & " " & IIf(iOrganisation > 1, "Organisations", "Organisation")
                lblOrganisationResultCount.Visible = True
            Else
                lblOrganisationResultCount.Visible = False
            End If

        End If
        objPaging.GenGrid(PagingOpt, False)

        HighlightRowOnHover(Me.Page, dgResult)
        ' The grid is shown or hidden together with the paging panel, which GenGrid has just set.
        dgResult.Visible = pnlPaging.Visible

        If dgResult.Items.Count = 0 Then
            lblError.Text = "No matching records found.<br/>Please refine your search.<br/>"
        End If


    End Sub


    ''' <summary>
    ''' Adds the extra field lines to each data row and groups consecutive rows of the same person.
    ''' The name and edit links show only on the first row of a run, and the row shade changes only
    ''' when PersonID changes. Context.Items lasts one request, so the grouping starts fresh on each
    ''' render. It compares only with the previous row, so it depends on the sort keeping a person's
    ''' roles together. For example, PersonIDs 5, 5, 7 give shades dgItem, dgItem, dgAltItem, with
    ''' links on the first and third rows.
    ''' </summary>
    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        Dim intCounter As Integer

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim lit As Literal = e.Item.FindControl("litOD")

            ' This must match the FDn/FNn column pairs that LoadData added to the query.
            intCounter = ViewState("iCounter")
            For i As Integer = 1 To intCounter
                If Not IsDBNull(e.Item.DataItem("FD" & i)) Then
                    ' Both the field name and its value are HTML-encoded before they go into the
                    ' literal.
                    lit.Text &= "<div>" & Server.HtmlEncode(NZStr(e.Item.DataItem("FN" & i), "")) & ": " & Server.HtmlEncode(NZStr(e.Item.DataItem("FD" & i), "")) & "</div>"
                End If
            Next

            With CType(e.Item.FindControl("lbnDispName"), RedirectLinkButton)
                .Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            End With
            With CType(e.Item.FindControl("lbnEdit"), RedirectLinkButton)
                .Visible = (Context.Items("LastPID") <> e.Item.DataItem("PersonID"))
            End With
            If Context.Items("LastPID") <> e.Item.DataItem("PersonID") Then
                Context.Items("LastPID") = e.Item.DataItem("PersonID")
                Context.Items("LastItemClass") = IIf(Context.Items("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
            End If
            e.Item.CssClass = Context.Items("LastItemClass")


        End If
    End Sub
    ''' <summary>
    ''' ItemCreated runs whenever grid items are rebuilt, including on postback, so each checkbox
    ''' has its handler attached before its CheckedChanged event is raised.
    ''' </summary>
    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            With CType(e.Item.FindControl("cbxSL"), CheckBox)
                AddHandler .CheckedChanged, AddressOf slChanged
            End With
        End If
    End Sub
    Private Sub slChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim blnChecked As Boolean = CType(sender, CheckBox).Checked
        ' The checkbox sits in a cell inside the grid item, so Parent.Parent is the DataGridItem.
        ' Its index selects the RoleID from DataKeys, whose key field LoadData set to SR.RoleID.
        Dim intGridIndex As Integer = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex
        Dim strSQL As String
        ' Ticking inserts the role for the current login, and unticking deletes only the SearchID
        ' 0 entry, so saved search shortlists are left alone. The grid is not reloaded here.
        If blnChecked Then
            strSQL = "INSERT INTO tblCtcShortlist (LoginID, RoleID) VALUES(" & IGWebAppSecure.Main.GetCurrentLoginID() & "," & dgResult.DataKeys(intGridIndex) & ")"
            ExecSQLNonQuery(strSQL, 240, False, "")
        Else
            strSQL = "DELETE FROM tblCtcShortlist Where (LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND SearchID = 0) AND RoleID = " & dgResult.DataKeys(intGridIndex)
            ExecSQLNonQuery(strSQL, 240, False, "")
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column again flips its direction, for example DisplayName ASC
        ' becomes DESC. A different column always starts ascending.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If

        LoadData()


    End Sub


    Protected Sub ddlExport_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlExport.SelectedIndexChanged
        On Error GoTo L0
        ' The shared export routine handles its own options first, and a True result means nothing
        ' is left to do here.
        If SearchExport_ProcessExport(ddlExport, Me.Page) Then
            Exit Sub
        End If

        Dim dt As New DataTable

        ' Each export sends a file only when the query returns at least one row. Otherwise it
        ' appends the same failure message.
        If ddlExport.SelectedValue = "ExcelExportResult" Then
            'Excel export here
            If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = " & NZInt(ViewState("CSID"), 0) & " AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dt, 240, False, ""), 0) > 0 Then
                modExport.SendXLSX(dt, "ContactSearchResult.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportShortlist" Then
            ' The shortlist export reads the login's SearchID 0 entries rather than the search
            ' being shown.
            If NZInt(ExecSQLDR("SELECT 'R'+CAST(SR.RoleID AS nvarchar) AS [Row No], SR.* FROM vwCtcSearchResults SR INNER JOIN tblCtcShortlist SL ON SL.RoleID = SR.RoleID WHERE SL.SearchID = 0 AND SL.LoginID = " & GetCurrentLoginID() & " ORDER BY SR.DisplayName, SR.PersonID", dt, 240, False, ""), 0) > 0 Then
                modExport.SendXLSX(dt, "ContactSearchShortlist.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferResult" Then
            ' The transfer exports add three empty columns, Remove From, Add To and Movement
            ' Remarks.
            If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferSearchlist(" & GetCurrentLoginID() & ")", dt, 240, False, ""), 0) > 0 Then
                modExport.SendXLSX(dt, "TransferListResult.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferShortlist" Then

            If NZInt(ExecSQLDR("SELECT *,'' AS [Remove From],'' AS [Add To],'' AS [Movement Remarks] FROM dbo.tfCtc_GetTransferShortlist(" & GetCurrentLoginID() & ")", dt, 240, False, ""), 0) > 0 Then
                modExport.SendXLSX(dt, "TransferListShortlist.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        ElseIf ddlExport.SelectedValue = "ExcelExportTransferGrouplist" Then
            If NZInt(ExecSQLDR("SELECT * FROM vwCtcGetTransferGrouplist ORDER BY FullGroupName, RoleName", dt, 240, False, ""), 0) > 0 Then
                modExport.SendXLSX(dt, "TransferGroupList.xlsx")
            Else
                lblError.Text &= "<br/>Unable to export results into excel file."
            End If
        End If

L1:
        ' Resetting to the first entry lets the same export be picked again, because
        ' SelectedIndexChanged fires only when the selection changes.
        ddlExport.SelectedIndex = 0
        Exit Sub
L0:
        ' Any error is logged and shown, and the code then continues at L1 so the dropdown is still
        ' reset.
        ModuleLog("SearchResult.aspx ddlExport_SelectedIndexChanged: " & CStr(Err.Number) & ", Description: " & Err.Description, modLogging.SeverityLvl.ErrorLogOnly, False, False)
        lblError.Text &= "<br/>Unable to export results into excel file."
        GoTo L1

    End Sub

    ''' <summary>
    ''' Each page button keeps the current query and sort and only moves the page, so the count
    ''' labels are not recalculated.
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
        ' Choosing a page from the dropdown redraws the grid only, which also leaves the counts as
        ' they were.
        LoadData(DGPaging.Paging.RegenGridOnly)

    End Sub

End Class

' Shows scheduled contact events in a paged grid, filtered by medium, by a date window and by
' event type. Page_Load sets the date formats on every request. On the first request it also fills
' default filter values and the two dropdowns, then loads the grid. After that, the grid reloads
' only when hRefresh is positive or when a button or paging handler calls LoadData. LoadData turns
' the filter controls into SQL fragments for DGPaging, which fills dgEventsStatus and pnlPaging.
' ItemDataBound then rewrites each row's DateMod offset as readable text.
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls

Public Class EventListing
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
        'Put user code to initialize the page here
        txtToDate.xDateTimeFormatInfo = DTFI
        txtFromDate.xDateTimeFormatInfo = DTFI
        lblError.Text = ""

        If Not IsPostBack Then
            ' The default window starts a month back plus one day and ends now, e.g. now 15 Mar
            ' gives 16 Feb to 15 Mar.
            txtFromDate.xDate = Now.AddDays(1).AddMonths(-1)
            txtToDate.xDate = Now
            ddlMedium.ConnectionString = ConnStr
            ' "-1" marks "Any" for medium; LoadData turns it into a LIKE '%' wildcard.
            ddlMedium.Populate(True, "Any", "-1")
            ddlSpecialDates.ConnectionString = ConnStr
            ' "Any" has an empty value here, and LoadData adds no event condition when the value
            ' is empty.
            ddlSpecialDates.Populate(True, "Any", "")

            LoadData()
        Else
            ' An empty or non-numeric hRefresh gives 0 through NZInt, so the postback keeps the
            ' grid without querying.
            If NZInt(hRefresh.Value, 0) > 0 Then
                LoadData()
            End If
        End If
        HighlightRowOnHover(Page)
    End Sub

    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        ' The filter panel is hidden after every load and only lbnFilter shows it again.
        pnlFilter.Visible = False
        Dim objPaging As New DGPaging(dgEventsStatus, pnlPaging, lblError, New SqlConnection(ConnStr))
        objPaging.strFields = "tblCtcSpecialDates.ContactID, vwCtcEvents.Description as Events, lk2.Description AS Frequency, DateFrom, DateTo, DateMod, Medium, lk.Description AS Status, Subject, OStatus"
        ' The LEFT JOIN key is TableName, then "|FieldName" and "|Cond" only when those are
        ' non-empty. Rows with no matching view entry still appear, with a null Events value.
        objPaging.strFrom = "tblCtcSpecialDates INNER JOIN tblCtcContact ON tblCtcSpecialDates.ContactID = tblCtcContact.ContactID " + _
                            "INNER JOIN tblCtcLookup lk ON lk.LookupKey = OStatus AND lk.LookupCat = 'Status' " + _
                            "INNER JOIN tblCtcLookup lk2 ON lk2.LookupCat = 'Frequency' AND lk2.LookupKey = tblCtcSpecialDates.RepeatType " + _
                            "LEFT OUTER JOIN vwCtcEvents ON vwCtcEvents.LookupKey = (tblCtcSpecialDates.TableName + CASE WHEN LEN(ISNULL(tblCtcSpecialDates.FieldName,'')) = 0 THEN '' ELSE '|' + tblCtcSpecialDates.FieldName END + CASE WHEN LEN(ISNULL(tblCtcSpecialDates.Cond,'')) = 0 THEN '' ELSE '|' + tblCtcSpecialDates.Cond END)"
        ' The date condition is added only when both dates are filled. It keeps events that end on
        ' or after From, or have no end, and that start before one day past To. This way an event
        ' starting during the To day still counts.
        objPaging.strWhere = "Medium LIKE " + SQLQuotes2(IIf(ddlMedium.SelectedValue = "-1", "%", ddlMedium.SelectedItem.Text), DBType.DBStringN) & _
                                IIf(txtFromDate.xIsEmpty Or txtToDate.xIsEmpty, "", " AND (DateTo >= " + SQLQuotes2(txtFromDate.xDate, DBType.DBDateTime) + " OR DateTo IS NULL) AND DateFrom  < " + SQLQuotes2(txtToDate.xDate.AddDays(1), DBType.DBDateTime)) & _
                                IIf(Len(ddlSpecialDates.SelectedValue) > 0, " AND vwCtcEvents.Description LIKE " + SQLQuotes2("%" + ddlSpecialDates.SelectedItem.Text + "%", DBType.DBStringN), "")
        objPaging.strKeyField = "tblCtcSpecialDates.ContactID"
        objPaging.strOrderBy = "tblCtcSpecialDates.ContactID DESC"
        ' PagingOpt is passed through unchanged, so the paging handlers below reuse this same
        ' query and only change which page is shown.
        objPaging.GenGrid(PagingOpt, False)
        HighlightRowOnHover(Page, dgEventsStatus)
        ' The grid and its panel take their visibility from pnlPaging as GenGrid left it.
        dgEventsStatus.Visible = pnlPaging.Visible
        pnEventsStatus.Visible = pnlPaging.Visible

        ' This builds a readable summary of the active filters, with each part present only under
        ' the same test that added it to the WHERE clause.
        lblFilterString.Text = _
            IIf(txtFromDate.xIsEmpty Or txtToDate.xIsEmpty, "", " From: " + Format(txtFromDate.xDate, "d MMM yyyy") + " To: " + Format(txtToDate.xDate, "d MMM yyyy")) & _
            IIf(ddlMedium.SelectedValue <> -1, " Medium: " + ddlMedium.SelectedItem.Text, "") & _
            IIf(Len(ddlSpecialDates.SelectedValue) > 0, " Event: " + ddlSpecialDates.SelectedItem.Text, "")
    End Sub

    Private Sub btnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRefresh.Click
        ' Reversed dates are swapped, so a From later than To still gives a usable window.
        If txtToDate.xDate < txtFromDate.xDate Then
            Dim dtTo As Date = txtToDate.xDate
            txtToDate.xDate = txtFromDate.xDate
            txtFromDate.xDate = dtTo
        End If
        LoadData()
    End Sub

    Private Sub lbnFilter_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnFilter.Click
        pnlFilter.Visible = True
    End Sub

    Private Sub dgEventsStatus_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgEventsStatus.ItemCommand
        If e.CommandName = "Cancel" Then
            ' A non-numeric command argument gives 0.
            Dim nSSDID As Integer = NZInt(e.CommandArgument, 0)
            Dim strOStatus As String = "X"
            Dim strMsg As String = ""
            ' Only the status argument is given, as "X". A positive return counts as success, and
            ' the grid reloads before the alert so the row shows its new status.
            If UpdateContact2(nSSDID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strOStatus, Nothing, strMsg) > 0 Then
                LoadData()
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "DeleteSuccess", "<script>alert('Message cancelled successfully.');</script>")
            Else
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "DeleteFail", "<script>alert('Error updating into tblCtcContact.');</script>")
            End If
        End If
    End Sub

    Private Sub dgEventsStatus_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgEventsStatus.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            'Display the send time in format hour, minute or day etc.
            Dim nMod As Integer = Math.Abs(NZInt(e.Item.DataItem("DateMod"), 0))
            ' The absolute DateMod is split into minutes, hours, days and weeks, and zero parts
            ' are skipped. For example, 1570 gives 10 minutes and 26 left, then 2 hours and 1
            ' left, then 1 day. The result is "1 day(s) 2 hour(s) 10 minute(s)".
            Dim strText As String = String.Empty
            For nIndex As Integer = 1 To 4
                Select Case nIndex
                    Case 1
                        If (nMod Mod 60) <> 0 Then strText = (nMod Mod 60) & " minute(s)"
                        nMod = Math.Floor(nMod / 60)
                    Case 2
                        If (nMod Mod 24) <> 0 Then strText = (nMod Mod 24) & " hour(s) " & strText
                        nMod = Math.Floor(nMod / 24)
                    Case 3
                        If (nMod Mod 7) <> 0 Then strText = (nMod Mod 7) & " day(s) " & strText
                        nMod = Math.Floor(nMod / 7)
                    Case 4
                        If nMod > 0 Then strText = nMod & " week(s) " & strText
                        Exit For
                End Select
            Next
            'Add Before and After
            e.Item.Cells(3).Text = Trim(strText)

            ' The sign, lost by Math.Abs above, picks the suffix. Zero or a non-numeric value
            ' replaces the whole text with "Immediately".
            If NZInt(e.Item.DataItem("DateMod"), 0) > 0 Then
                e.Item.Cells(3).Text &= " After"
            ElseIf NZInt(e.Item.DataItem("DateMod"), 0) < 0 Then
                e.Item.Cells(3).Text &= " Before"
            Else
                e.Item.Cells(3).Text = "Immediately"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Each paging button rebuilds the same query and asks DGPaging for a different page.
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
        ' Choosing a page from the dropdown uses RegenGridOnly rather than the default
        ' RegenPaging.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub
End Class

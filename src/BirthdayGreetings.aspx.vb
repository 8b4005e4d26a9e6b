' Shows one month's birthday-greeting records from vwCtc_BirthdayGreet in a paged grid and exports
' chosen subsets as XLSX downloads. Every filter or paging event goes through RefreshData, which
' can first rebuild the day and GenNo lists from the selected period, and then LoadData, which
' builds a WHERE clause from the controls and hands it to DGPaging. The export handlers build
' their own SQL from the same month, day and GenNo filters; the two Post exports add an UPDATE to
' the same batch that marks the matching Pending Post rows as Processed. The Testing flag is read
' from TestOnly on every request, and UpdatePostActivityLog checks it.
Imports draraVel.modData
Imports draraVel.modLogging
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.Strings

Public Class BirthdayGreetings
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Page_Load sets this on every request, and UpdatePostActivityLog reads it, so it never
    ''' carries over from an earlier postback.
    ''' </summary>
    Private Testing As Boolean = False

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Testing is on only when NZInt turns TestOnly.Value into exactly 1; any other result,
        ' including the default 0, leaves it off.
        Testing = (modData.NZInt(TestOnly.Value, 0) = 1)
        lblStatus.Text = ""
        If Testing Then
            lblStatus.Text = "(Testing - will not update Comm History)"
        Else
            lblStatus.Text = ""
        End If
        ' Allows up to 3600 seconds, so a long export or recalculation can finish before the
        ' request is cut off.
        Server.ScriptTimeout = 3600 'Set Script execution timeout for 1 hours
        ' The three periods are added only on the first request, so postbacks do not append the
        ' same months again.
        If Me.Page.IsPostBack = False Then
            ' Adds next month, the current month and the previous month, in that order, each as a
            ' three-letter month name followed by a four-digit year; GetYearMthDt later parses
            ' this text back.
            ddlPeriod.Items.Add(Format(DateAdd(DateInterval.Month, 1, Today), "MMM yyyy"))
            ddlPeriod.Items.Add(Format(Today, "MMM yyyy"))
            ddlPeriod.Items.Add(Format(DateAdd(DateInterval.Month, -1, Today), "MMM yyyy"))
            ' Selects the current month by its text, which matches the second item added just
            ' above because each item's value is its text.
            ddlPeriod.SelectedValue = Format(Today, "MMM yyyy")
            ' Builds the day and GenNo lists for the selected period before the first grid load.
            RefreshData(True, True)
        End If

    End Sub

    Private Sub RegenFromToDays()
        On Error GoTo Err_Handler
        ' Finds the number of days by stepping to the first of the next month and back one day;
        ' for February in a non-leap year that lands on the 28th, so DaysInMth is 28.
        Dim DaysInMth As Integer = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, GetYearMthDt)).Day
        Dim iDay As Integer

        ddlFromDay.Items.Clear()
        ddlToDay.Items.Clear()
        For iDay = 1 To DaysInMth
            ddlFromDay.Items.Add(iDay)
            ddlToDay.Items.Add(iDay)
        Next
        ' The default range covers the whole month, so the grid and the exports start with every
        ' day included.
        ddlFromDay.SelectedValue = "1"
        ddlToDay.SelectedValue = DaysInMth
        Exit Sub
Err_Handler:
        ModuleLog("Err " & Err.Number & " in BirthdayGreetings.aspx RegenFromToDays: " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

    ''' <summary>
    ''' Rebuilds the GenNo choices from the data stored for the selected month; the leading '- All
    ''' -' entry is the one that leaves GenNo unfiltered, because LoadData and the exports add a
    ''' GenNo condition only when the value converts to a number above 0.
    ''' </summary>
    Private Sub RegenGenNo()
        On Error GoTo Err_Handler
        Dim RowReq As DataTable = Nothing

        ddlGenNo.Items.Clear()
        ddlGenNo.Items.Add("- All -")
        ' ExecSQLDR fills RowReq with the distinct GenNo values present for the month key, and
        ' each one becomes a list item.
        ExecSQLDR("SELECT DISTINCT GenNo FROM tblCtc_MiscBirthdayGreetings WHERE YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN), RowReq, , False)
        Dim row As DataRow
        For Each row In RowReq.Rows
            ddlGenNo.Items.Add(NZStr(row(0), ""))
        Next
        Exit Sub
Err_Handler:
        ModuleLog("Err " & Err.Number & " in BirthdayGreetings.aspx RegenFromToDays: " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

    ''' <summary>
    ''' Turns the period text into the first day of that month by putting "1 " in front of it; the
    ''' day count, the month key and the activity label all come from this date.
    ''' </summary>
    Private Function GetYearMthDt() As Date
        On Error GoTo Err_Handler
        Return CDate("1 " & ddlPeriod.SelectedValue)
Err_Handler:
        ModuleLog("Err " & Err.Number & " in BirthdayGreetings.aspx RegenFromToDays: " & Err.Description, SeverityLvl.ErrorNotify)
    End Function
    Private Function GetYearMth() As String
        On Error GoTo Err_Handler
        ' Produces the six-digit key of four year digits followed by two month digits, which every
        ' query compares against YearMth.
        Return Format(GetYearMthDt, "yyyyMM")
Err_Handler:
        ModuleLog("Err " & Err.Number & " in BirthdayGreetings.aspx RegenFromToDays: " & Err.Description, SeverityLvl.ErrorNotify)
    End Function
    ''' <summary>
    ''' RegenListBoxValues resets the day range to the full month and reloads GenNo, which is needed
    ''' when the month changes; RefreshPagingNCounts chooses between recomputing pages and counts
    ''' and rebinding only the current page.
    ''' </summary>
    Private Sub RefreshData(ByVal RegenListBoxValues As Boolean, ByVal RefreshPagingNCounts As Boolean)
        If RegenListBoxValues Then
            RegenFromToDays()
            RegenGenNo()
        End If
        If RefreshPagingNCounts Then
            LoadData(DGPaging.Paging.RegenPaging)
        Else
            LoadData(DGPaging.Paging.RegenGridOnly)
        End If
    End Sub

    ''' <summary>
    ''' Each call builds a fresh DGPaging on a new connection from the current control values, so
    ''' the grid always reflects the filters as they are at that moment.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        On Error GoTo Err_Handler
        Dim objDGPaging As New DGPaging(dgGrid, pnlPaging, lblNoRecords, New Data.SqlClient.SqlConnection(modData.ConnStr))
        Dim SendVia As String
        Dim Status As String

        objDGPaging.strFields = "BG_ID, YearMth, GenNo, EntityID, OtherID, FullName, " &
            "Salutation, Surname, PrintedName, Gender, BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, " &
            "Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4, Country, PostCode, LangCode, ExclCode, " &
            "RDAmount, ToDateRD, ToDateOTD, RecentOTD, " &
            "SendVia, Status, StatusDate"

        objDGPaging.strFrom = "vwCtc_BirthdayGreet"
        ' Both day bounds are inclusive; if the From day is later than the To day, no rows match.
        objDGPaging.strWhere = "YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            objDGPaging.strWhere = objDGPaging.strWhere & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If
        objDGPaging.strOrderBy = "BirthdayDD, Country, LangCode"

        SendVia = ""
        ' The channel list is built with a leading comma on each entry; with Email and Post
        ' checked it becomes ",'Email','Post'", and Mid then strips it to "'Email','Post'".
        If chkEmail.Checked Then SendVia = SendVia + ",'Email'"
        If chkPost.Checked Then SendVia = SendVia + ",'Post'"
        If chkInvalid.Checked Then SendVia = SendVia + ",'Invalid'"
        If Len(SendVia) > 0 Then
            SendVia = Mid(SendVia, 2) ' remove the first char ','
            objDGPaging.strWhere = objDGPaging.strWhere & " AND SendVia IN (" & SendVia & ")"
        Else
            objDGPaging.strWhere = objDGPaging.strWhere & " AND BG_ID=-1" 'kill the query to avoid returning all but no result
        End If

        Status = ""
        ' Status filtering follows the same pattern as channels: checking only Pending gives
        ' "'Pending'" after the first comma is dropped, and checking neither box falls back to an
        ' impossible key.
        If chkPending.Checked Then Status = Status + ",'Pending'"
        If chkProcessed.Checked Then Status = Status + ",'Processed'"
        If Len(Status) > 0 Then
            Status = Mid(Status, 2) ' remove the first char ','
            objDGPaging.strWhere = objDGPaging.strWhere & " AND Status IN (" & Status & ")"
        Else
            objDGPaging.strWhere = objDGPaging.strWhere & " AND BG_ID=-2" 'kill the query to avoid returning all but no result
        End If

        ' BG_ID is the key DGPaging uses to identify grid rows.
        objDGPaging.strKeyField = "BG_ID"

        objDGPaging.strOrderBy = "EntityID"
        ' PagingOpt chooses whether DGPaging recomputes the page set, jumps to a page, or only
        ' redraws the grid.
        objDGPaging.GenGrid(PagingOpt, False)

        ' The paging controls appear only when cmbPage lists more than one entry, and the grid
        ' appears only when it lists any entry at all.
        pnlPaging.Visible = (cmbPage.Items.Count > 1)
        pnGrid.Visible = (cmbPage.Items.Count > 0)
        dgGrid.Visible = pnGrid.Visible
        Exit Sub

Err_Handler:
        ModuleLog("Err " & Err.Number & " in BirthdayGreetings.aspx LoadData: " & Err.Description, SeverityLvl.ErrorNotify)
    End Sub

    ''' <summary>
    ''' Navigation rebuilds the query from the current filters and only changes which page DGPaging
    ''' shows.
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

    ''' <summary>
    ''' Choosing a page from cmbPage redraws just that page and keeps the existing page list.
    ''' </summary>
    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' Sends one batch that first selects the Pending Post rows for the month, day range and GenNo,
    ''' then marks those same rows Processed; the Email, Post, Invalid, Pending and Processed
    ''' checkboxes do not affect it.
    ''' </summary>
    Protected Sub btnExportPost_Click(sender As Object, e As EventArgs) Handles btnExportPost.Click
        Dim strSQL As String
        Dim RowReq As DataTable
        Dim RowCnt As Integer

        strSQL = "SELECT BG_ID, YearMth, GenNo, EntityID, OtherID, FullName, " &
            "Salutation, Surname, PrintedName, Gender, BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, " &
            "Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4, Country, PostCode, LangCode, ExclCode, " &
            "RDAmount, ToDateRD, ToDateOTD, RecentOTD, " &
            "SendVia, Status, StatusDate" &
            " FROM vwCtc_BirthdayGreet" &
            " WHERE Status='Pending' AND SendVia='Post' AND YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND " &
            "BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            strSQL = strSQL & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If
        strSQL = strSQL & " ORDER BY BirthdayDD, Country, LangCode"

        ' The SELECT comes before the UPDATE in the batch, so the exported rows still show their
        ' Pending status and the matching set is read before it changes.
        strSQL = strSQL & ";" & vbCrLf &
        "UPDATE vwCtc_BirthdayGreet" & " SET Status='Processed', StatusDate=GETDATE()" &
            " WHERE Status='Pending' AND SendVia='Post' AND YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND " &
            "BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            strSQL = strSQL & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If

        ModuleLog("Birthday btnExportPost_Click():" & strSQL, SeverityLvl.DebugInfo)
        RowReq = Nothing
        ' RowCnt is whatever ExecSQLDR reports for the batch, and it alone decides whether a file
        ' is sent.
        RowCnt = modData.ExecSQLDR(strSQL, RowReq)

        ' Runs whether or not any rows came back.
        UpdatePostActivityLog()

        ' Refreshes without rebuilding the lists, so the user's day range and GenNo stay selected
        ' while the grid picks up the new statuses.
        If RowCnt > 0 Then
            'Rebind data for display if there is something changed
            RefreshData(False, True)

            ModuleLog("Rows exported: " & CStr(RowCnt), SeverityLvl.DebugInfo)
            lblStatus.Text = "Exported " & CStr(RowCnt) & " 'Pending' Post items for days " & ddlFromDay.SelectedValue & " to " & ddlToDay.SelectedValue &
                IIf(modData.NZInt(ddlGenNo.SelectedValue, 0) > 0, " and GenNo=" & ddlGenNo.SelectedValue & "<br />Comm History updated.", "")

            ' The file name carries the month key and the day range, for example "... Day 1 to Day
            ' 31.xlsx" for a full 31-day month.
            modExport.SendXLSX(RowReq, "Export Birthday Post " & GetYearMth() & " Day " & modData.NZInt(ddlFromDay.SelectedValue, 0) & " to Day " & modData.NZInt(ddlToDay.SelectedValue, 0) & ".xlsx")
        Else
            RefreshData(False, True)
            lblStatus.Text = "No records exported"
            draraVel.ModuleLog(lblStatus.Text, SeverityLvl.DebugInfo)
        End If
    End Sub
    ''' <summary>
    ''' Unlike the Pending-only export, its SELECT includes Post rows of every status, while the
    ''' UPDATE still changes only rows that are Pending.
    ''' </summary>
    Protected Sub btnExportPostAll_Click(sender As Object, e As EventArgs) Handles btnExportPostAll.Click
        Dim strSQL As String
        Dim RowReq As DataTable
        Dim RowCnt As Integer

        strSQL = "SELECT BG_ID, YearMth, GenNo, EntityID, OtherID, FullName, " &
            "Salutation, Surname, PrintedName, Gender, BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, " &
            "Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4, Country, PostCode, LangCode, ExclCode, " &
            "RDAmount, ToDateRD, ToDateOTD, RecentOTD, " &
            "SendVia, Status, StatusDate" &
            " FROM vwCtc_BirthdayGreet" &
            " WHERE SendVia='Post' AND YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND " &
            "BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            strSQL = strSQL & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If
        strSQL = strSQL & " ORDER BY BirthdayDD, Country, LangCode"

        strSQL = strSQL & ";" & vbCrLf &
        "UPDATE vwCtc_BirthdayGreet" & " SET Status='Processed', StatusDate=GETDATE()" &
            " WHERE Status='Pending' AND SendVia='Post' AND YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND " &
            "BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            strSQL = strSQL & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If

        ModuleLog("Birthday btnExportPostAll_Click():" & strSQL, SeverityLvl.DebugInfo)
        RowReq = Nothing
        RowCnt = modData.ExecSQLDR(strSQL, RowReq)

        UpdatePostActivityLog()

        If RowCnt > 0 Then
            'Rebind data for display if there is something changed
            RefreshData(False, True)

            ModuleLog("Rows exported: " & CStr(RowCnt), SeverityLvl.DebugInfo)
            lblStatus.Text = "Exported " & CStr(RowCnt) & " (ALL) Post items for days " & ddlFromDay.SelectedValue & " to " & ddlToDay.SelectedValue &
                IIf(modData.NZInt(ddlGenNo.SelectedValue, 0) > 0, " and GenNo=" & ddlGenNo.SelectedValue & "<br />Comm History updated.", "")

            modExport.SendXLSX(RowReq, "Export Birthday Post All " & GetYearMth() & " Day " & modData.NZInt(ddlFromDay.SelectedValue, 0) & " to Day " & modData.NZInt(ddlToDay.SelectedValue, 0) & ".xlsx")
        Else
            RefreshData(False, True)
            lblStatus.Text = "No records exported"
            draraVel.ModuleLog(lblStatus.Text, SeverityLvl.DebugInfo)
        End If
    End Sub

    ''' <summary>
    ''' Exports every channel and status in the month, day and GenNo range and changes no rows; it
    ''' does not call UpdatePostActivityLog.
    ''' </summary>
    Protected Sub btnExportAll_Click(sender As Object, e As EventArgs) Handles btnExportAll.Click
        Dim strSQL As String
        Dim RowReq As DataTable
        Dim RowCnt As Integer

        strSQL = "SELECT BG_ID, YearMth, GenNo, EntityID, OtherID, FullName, " &
            "Salutation, Surname, PrintedName, Gender, BirthdayDD, BirthdayMM, BirthdayYY, Email, AddressType, " &
            "Company, AddrLine1, AddrLine2, AddrLine3, AddrLine4, Country, PostCode, LangCode, ExclCode, " &
            "RDAmount, ToDateRD, ToDateOTD, RecentOTD, " &
            "SendVia, Status, StatusDate" &
            " FROM vwCtc_BirthdayGreet" &
            " WHERE YearMth=" & SQLQuotes(GetYearMth, DBType.DBStringN) & " AND " &
            "BirthdayDD>=" & modData.NZInt(ddlFromDay.SelectedValue, 0) & " AND BirthdayDD<=" & modData.NZInt(ddlToDay.SelectedValue, 0)
        If modData.NZInt(ddlGenNo.SelectedValue, 0) > 0 Then
            strSQL = strSQL & " AND GenNo=" & modData.NZInt(ddlGenNo.SelectedValue, 0)
        End If
        strSQL = strSQL & " ORDER BY BirthdayDD, Country, LangCode"

        ModuleLog("Birthday btnExportAll_Click():" & strSQL, SeverityLvl.DebugInfo)
        RowReq = Nothing
        RowCnt = modData.ExecSQLDR(strSQL, RowReq)

        If RowCnt > 0 Then
            'Rebind data for display if there is something changed
            RefreshData(False, True)

            ModuleLog("Rows exported: " & CStr(RowCnt), SeverityLvl.DebugInfo)
            lblStatus.Text = "Exported " & CStr(RowCnt) & " (ALL) Email & Post items for days " & ddlFromDay.SelectedValue & " to " & ddlToDay.SelectedValue &
                IIf(modData.NZInt(ddlGenNo.SelectedValue, 0) > 0, " and GenNo=" & ddlGenNo.SelectedValue & "<br />Comm History NOT updated.", "")

            modExport.SendXLSX(RowReq, "Export Birthday ALL " & GetYearMth() & " Day " & modData.NZInt(ddlFromDay.SelectedValue, 0) & " to Day " & modData.NZInt(ddlToDay.SelectedValue, 0) & ".xlsx")
        Else
            RefreshData(False, True)
            lblStatus.Text = "No records exported"
            draraVel.ModuleLog(lblStatus.Text, SeverityLvl.DebugInfo)
        End If
    End Sub

    ''' <summary>
    ''' Reloads the grid with the current filters and keeps the list selections.
    ''' </summary>
    Protected Sub lbnRefresh_Click(sender As Object, e As EventArgs) Handles lbnRefresh.Click
        RefreshData(False, True)
    End Sub

    ''' <summary>
    ''' Only a period change rebuilds the lists, because the number of days and the GenNo values
    ''' depend on the month; the day range goes back to the full month.
    ''' </summary>
    Protected Sub ddlPeriod_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlPeriod.SelectedIndexChanged
        RefreshData(True, True)
    End Sub

    ''' <summary>
    ''' A new day bound recomputes pages and counts, since the number of matching rows can change.
    ''' </summary>
    Protected Sub ddlFromDay_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFromDay.SelectedIndexChanged
        RefreshData(False, True)
    End Sub

    Protected Sub ddlToDay_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlToDay.SelectedIndexChanged
        RefreshData(False, True)
    End Sub

    Protected Sub ddlGenNo_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlGenNo.SelectedIndexChanged
        RefreshData(False, True)
    End Sub

    ''' <summary>
    ''' Each channel or status checkbox reloads with paging recomputed; LoadData rebuilds the IN
    ''' lists from all the checkboxes together.
    ''' </summary>
    Protected Sub chkEmail_CheckedChanged(sender As Object, e As EventArgs) Handles chkEmail.CheckedChanged
        RefreshData(False, True)
    End Sub

    Protected Sub chkPost_CheckedChanged(sender As Object, e As EventArgs) Handles chkPost.CheckedChanged
        RefreshData(False, True)
    End Sub

    Protected Sub chkInvalid_CheckedChanged(sender As Object, e As EventArgs) Handles chkInvalid.CheckedChanged
        RefreshData(False, True)
    End Sub

    Protected Sub chkPending_CheckedChanged(sender As Object, e As EventArgs) Handles chkPending.CheckedChanged
        RefreshData(False, True)
    End Sub

    Protected Sub chkProcessed_CheckedChanged(sender As Object, e As EventArgs) Handles chkProcessed.CheckedChanged
        RefreshData(False, True)
    End Sub

    ''' <summary>
    ''' Called after both Post exports; it builds an activity label from the selected period's year
    ''' only when Testing is off.
    ''' </summary>
    Private Sub UpdatePostActivityLog()
        Dim Activity As String

        If Not Testing Then
            Activity = "Birthday Greetings " & Format(GetYearMthDt, "yyyy")

        End If

    End Sub

    ''' <summary>
    ''' Runs spCtc_RecalcBirthdayGreetings for the selected month key and the current login ID, and
    ''' logs the affected-row count from ExecSQLNonQuery.
    ''' </summary>
    Protected Sub btnRecalc_Click(sender As Object, e As EventArgs) Handles btnRecalc.Click
        Dim strSQL As String

        strSQL = ""
        strSQL = "EXEC [dbo].[spCtc_RecalcBirthdayGreetings] " & SQLQuotes(GetYearMth(), DBType.DBStringN) & _
            ", " & IGWebAppSecure.Main.GetCurrentLoginID & ";"
        ModuleLog("Birthday RecalcData() SQL:" & strSQL, SeverityLvl.DebugInfo)
        ModuleLog("Rows affected: " & modData.ExecSQLNonQuery(strSQL), SeverityLvl.DebugInfo)

        lblStatus.Text = "Birthday info recalculated!"

        ' Rebuilds the lists as well as the grid so that the GenNo choices come from the data
        ' after the procedure has run; this also resets the day range to the full month.
        RefreshData(True, True)
    End Sub

End Class

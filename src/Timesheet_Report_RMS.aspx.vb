Imports Telerik.Web.UI
Imports System.Web.UI.WebControls

Public Class TimesheetReportRMS
    Inherits System.Web.UI.Page


    'Summary (0)	From Date	To Date	Time	Staff member	Organisation	Contact	Communication	Category	Duration	Trf+ or Prep- arat'n time	Travel	Comments	Requested By	Official Invoice No	Notes
    Private ColOrg1 As Short = 0      'org1	Billing for:
    Private ColCtc1 As Short = 1      'ctc1	Personal Services
    Private ColOrg2 As Short = 2      'org2	Recipient of Services
    Private ColCtc2 As Short = 3      'ctc2
    Private ColOrg3 As Short = 4      'org3
    Private ColCtc3 As Short = 5      'ctc3
    Private ColHrs As Short = 15      'How many hours - show both for communications and general time entries
    Private ColPartThereof As Short = 16
    Private ColOthDetails As Short = 17

    Dim TotalHrs As Double
    Dim TotalWholeHrs As Integer

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Defaults are set only on the first request, so the user's filters survive postbacks.
        If Not Page.IsPostBack Then
            InitPageControls()
        End If
    End Sub

    Private Sub InitPageControls()
        LoadCategories()

        dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, Today)
        dtEndDate.SelectedDate = Today
    End Sub

    Private Sub LoadCategories()
        Dim dt As DataTable = Nothing

        Call GetCategoriesForScope("E", dt)
        If dt IsNot Nothing Then

            iddlFilterBy.DataSource = dt
            iddlFilterBy.DataTextField = "Category"
            iddlFilterBy.DataValueField = "CategoryID"
            iddlFilterBy.DataBind()
            iddlFilterBy.Items.Insert(0, New ListItem("Any", "%"))
        End If
    End Sub

    Function FirstDayOfQuarter(ByVal DateIn As Date) As Date
        Dim NoQuarter As Integer
        ' Quarter number 1 to 4, e.g. May gives (5 - 1) \ 3 + 1 = 2, and FirstDayOfQuarter then
        ' uses month 3 * 2 - 2 = 4, so 1 Apr.
        NoQuarter = (Month(DateIn) - 1) \ 3 + 1
        Return DateSerial(Year(DateIn), 3 * NoQuarter - 2, 1)
    End Function

    Function LastDayOfQuarter(ByVal DateIn As Date) As Date
        Dim NoQuarter As Integer
        NoQuarter = (Month(DateIn) - 1) \ 3 + 1
        ' Day 0 of a month is the last day of the month before, so Q4 asks for month 13, which
        ' rolls into next January, and day 0 gives 31 Dec.
        Return DateSerial(Year(DateIn), 3 * NoQuarter + 1, 0)
    End Function

    Private Sub btnShow_Click(sender As Object, e As EventArgs) Handles btnShow.Click
        LoadSvcReport()
    End Sub

    Private Sub lbnExportToExcel_Click(sender As Object, e As EventArgs) Handles lbnExportToExcel.Click
        Dim SQL As String

        ' The export reuses the grid's query and its filters, so the file matches what is shown.
        SQL = GenSQL(False)
        SendXLSX(SQL, "Export Timesheet.xlsx", "")
    End Sub

    Private Sub ddlQuickPeriodSelect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlQuickPeriodSelect.SelectedIndexChanged
        SetDatePeriod(NZStr(ddlQuickPeriodSelect.SelectedValue, ""), False)
    End Sub

    Private Sub SetDatePeriod(ByVal QuickSelectInterval As String, Optional ByVal SetDDLSelectedValue As Boolean = False)
        Select Case UCase(QuickSelectInterval)
            Case "M"
                dtStartDate.SelectedDate = "1 " + Format(Today, "MMM yyyy")
                ' Start plus one month less one day gives the month's last day, e.g. 1 Feb gives
                ' 28 or 29 Feb.
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "LM"
                dtStartDate.SelectedDate = DateAdd(DateInterval.Month, -1, CDate("1 " + Format(Today, "MMM yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "Q"
                dtStartDate.SelectedDate = FirstDayOfQuarter(Today)
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "LQ"
                ' Going back three months always lands in the previous quarter, including Q4 of
                ' last year when today is in Q1.
                dtStartDate.SelectedDate = FirstDayOfQuarter(DateAdd(DateInterval.Month, -3, Today))
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "Y"
                dtStartDate.SelectedDate = "1 Jan " + Format(Today, "yyyy")
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))
            Case "LY"
                dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, CDate("1 Jan " + Format(Today, "yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))

        End Select

        If SetDDLSelectedValue Then
            ddlQuickPeriodSelect.SelectedValue = QuickSelectInterval
        End If
    End Sub

    Private Function GenSQL(ByVal Summary As Boolean) As String

        'Summary                                (0)	From Date	To Date	Time	Staff member	Organisation	Contact	Communication	Category	Duration	Trf+ or Prep- arat'n time	Travel	Comments	Requested By	Official Invoice No	Notes
        'Set Org1=<Billing for:>                (1)
        'Set Ctc1=<Personal Services>           (2)
        'Set Ctc2=<Personal Services>
        'Set Org2 = <Recipient of Services 4>  (3)
        'Set Or3 = Personnel No CtcID or Not valid
        'Set Ctc3 =                         (4&5)

        Dim SQL As String
        Dim Filt1 As String
        Dim Org As String
        Dim Ctc As String

        ModuleLog("GenSQL dtStartDate.SelectedDate:" & dtStartDate.SelectedDate, SeverityLvl.ErrorNotify, False, False)
        ModuleLog("GenSQL dtEndDate.SelectedDate:" & dtEndDate.SelectedDate, SeverityLvl.ErrorNotify, False, False)

        ' Keeps every entry whose span overlaps the chosen range. The end date is moved one day on
        ' so entries timed during the end day still count. An empty end date leaves the range
        ' open at the end.
        Filt1 = "[From Date] < " & SQLQuotes(DateAdd(DateInterval.Day, 1, NZDate(dtEndDate.SelectedDate, Date.MaxValue.Date.AddDays(-1))), DBType.DBDate) & " AND [To Date] >= " & SQLQuotes(dtStartDate.SelectedDate, DBType.DBDate)
        ' "%" is the "Any" item added in LoadCategories, and it means no category filter.
        If Len(iddlFilterBy.SelectedValue) > 0 AndAlso iddlFilterBy.SelectedValue <> "%" Then
            Filt1 = Filt1 & " AND Category = " & SQLQuotes(iddlFilterBy.SelectedValue, DBType.DBStringN)
        End If

        If txtNewRecipient.RoleID > 0 Then
            ' The picked role is turned into its organisation name and matched as a substring, so
            ' other organisations whose names contain it also match. An empty name adds no filter.
            Org = NZStr(ExecSQLScalar("SELECT Organisation FROM tblCtcRoles WHERE RoleID=" & txtNewRecipient.RoleID, 240, False, ""), "")
            If Len(Org) > 0 Then
                Filt1 = Filt1 & " AND Organisation LIKE " & SQLQuotes("%" & Org & "%", DBType.DBStringN)
            End If

        End If
        If txtPNewRecipient.RoleID > 0 Then
            ' Staff are matched on a substring of the display name, so similar names are included
            ' too.
            Ctc = NZStr(ExecSQLScalar("SELECT P.DisplayName FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON R.PersonID=P.PersonID WHERE R.RoleID=" & txtPNewRecipient.RoleID, 240, False, ""), "")
            If Len(Ctc) > 0 Then
                Filt1 = Filt1 & " AND [Staff Contact] LIKE " & SQLQuotes("%" & Ctc & "%", DBType.DBStringN)
            End If
        End If

        If Len(txtProjectPicker.ProjectID) > 0 Then
            Filt1 = Filt1 & " AND ProjectID = " & SQLQuotes(txtProjectPicker.ProjectID, DBType.DBStringN)
        End If

        If Summary Then
            ' Returns one text line. ISNULL makes a range with no entries read as 0 instead of
            ' NULL.
            SQL = "SELECT N'Total Duration: ' + CONVERT(nvarchar(10), CONVERT(decimal(10,2), ISNULL(Sub.DH,0))) + N' Hrs / Part Thereof: ' + CONVERT(nvarchar(10), ISNULL(Sub.DHPT,0)) + N' Hrs' FROM " &
                    "(SELECT SUM(DurationHours) AS DH, SUM(DurationHoursOrPartThereof) AS DHPT FROM vwCtcTimesheet " &
                    "WHERE " & Filt1 & ") Sub"
        Else
            SQL = "SELECT * FROM vwCtcTimesheet WHERE " & Filt1 & " ORDER BY [From Date], ContactID"

        End If

        ModuleLog("GenSQL:" & SQL, SeverityLvl.DebugInfo, False, False)
        Return SQL

    End Function

    Private Sub LoadSvcReport()
        Dim dt As DataTable = Nothing
        Dim SQL As String
        Dim DR As Integer

        SQL = GenSQL(False)

        ' The total runs as its own query with the same filter, so it matches the grid rows.
        lblSummary.Text = NZStr(ExecSQLScalar(GenSQL(True), 240, False, ""), "")

        DR = ExecSQLDR(SQL, dt, 240, False, "")
        If DR <= 0 Then
            ModuleLog("TimesheetReport.aspx No Data SQL:" & SQL, SeverityLvl.DebugInfo, True, True)
        End If

        If dt IsNot Nothing Then
            dgEntries.AutoGenerateColumns = True
            dgEntries.DataSource = dt
            dgEntries.DataBind()

            ' The export link only shows when there are rows to send.
            lbnExportToExcel.Visible = dt.Rows.Count > 0
        End If

    End Sub

    Private Function GetOrgName(ByVal RoleID As Integer) As String
        GetOrgName = NZStr(ExecSQLScalar("SELECT Organisation FROM tblCtcRoles WHERE RoleID=" & RoleID, 240, False, ""), "")
    End Function


End Class

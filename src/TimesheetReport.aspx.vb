' Builds a timesheet report of calendar contacts in a date range, filtered by category and
' optionally by a client role, a staff role, person or organisation, and a project. The first
' request fills the category list and sets the range to the past year; the quick-period list
' resets the dates later. Show runs GenSQL, then LoadSvcReport folds the several rows each contact
' returns (one per participant) into its first row, sorting participants into client, staff and
' other columns. Binding the grid fires dgEntries_ItemDataBound, which works out hours per row and
' builds footer totals in page fields. Export puts the same SQL and organisation names in Session
' under keys ending in the login ID, then redirects.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Math
Imports IGWebAppSecure.SecurityScopes
Imports modTimeSheet
Imports draraVel.SettingsTableKeyNames


Public Class TimesheetReport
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

    ''' <summary>
    ''' Grid column indexes; cells and column visibility below are reached only through these, so
    ''' they must follow any reordering of dgEntries columns.
    ''' </summary>
    Dim ColOrg1 As Int16 = 0
    Dim ColCtc1 As Int16 = 1
    Dim ColOrg2 As Int16 = 2
    Dim ColCtc2 As Int16 = 3
    Dim ColOrg3 As Int16 = 4
    Dim ColCtc3 As Int16 = 5
    Dim ColHrs As Int16 = 15
    Dim ColPartThereof As Int16 = 16
    Dim ColOthDetails As Int16 = 17

    ''' <summary>
    ''' Footer totals. A new page object serves each request, so they start at zero and add up the
    ''' rows of one DataBind before its footer is bound.
    ''' </summary>
    Dim TotalHrs As Double, TotalWholeHrs As Integer

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' Only the first request sets defaults, so postbacks keep the user's dates and
            ' category.
            InitPageControls()
        End If
    End Sub

    Private Sub InitPageControls()
        LoadCategories()
        ' Default range runs from this day last year to today.
        dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, Today)
        dtEndDate.SelectedDate = Today
    End Sub

    Private Sub LoadCategories()
        Dim dt As DataTable = Nothing
        ' Scope "E" matches the scope of the category join in GenSQL's query.
        GetCategoriesForScope("E", dt)
        If Not dt Is Nothing Then
            iddlFilterBy.DataSource = dt
            iddlFilterBy.DataTextField = "Category"
            iddlFilterBy.DataValueField = "CategoryID"
            iddlFilterBy.DataBind()
            ' "%" is the value GenSQL treats as no category filter. If no table comes back, the
            ' list stays empty with no "Any" entry.
            iddlFilterBy.Items.Insert(0, New ListItem("Any", "%"))
        End If
    End Sub

    Function FirstDayOfQuarter(DateIn As Date) As Date
        Dim CrntQtr As Integer
        ' Quarter number from the month: August gives (8 - 1) \ 3 + 1 = 3, and 3 * 3 - 2 = 7 gives
        ' 1 July.
        CrntQtr = (Month(DateIn) - 1) \ 3 + 1
        Return (DateSerial(Year(DateIn), (3 * CrntQtr) - 2, 1))
    End Function

    Function LastDayOfQuarter(DateIn As Date) As Date
        Dim CrntQtr As Integer
        CrntQtr = (Month(DateIn) - 1) \ 3 + 1
        ' Day 0 of the month after the quarter is that quarter's last day: quarter 3 gives
        ' DateSerial(y, 10, 0) = 30 September. For quarter 4, month 13 rolls into next January and
        ' day 0 gives 31 December.
        Return (DateSerial(Year(DateIn), (3 * CrntQtr) + 1, 0))
    End Function

    Private Sub btnShow_Click(sender As Object, e As EventArgs) Handles btnShow.Click
        LoadSvcReport()

    End Sub

    Private Sub dgEntries_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgEntries.ItemDataBound
        Dim MinDiff As Integer
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            ' Minutes from TargetDate to EndDate, with a missing date replaced by the #12:00:00
            ' AM# value; 09:00 to 10:20 gives 80.
            MinDiff = DateDiff(DateInterval.Minute, NZDate(CType(e.Item.DataItem, Object)("TargetDate"), #12:00:00 AM#), NZDate(CType(e.Item.DataItem, Object)("EndDate"), #12:00:00 AM#))
            ' The footer adds up the rounded row values, not the raw minutes. Math.Round rounds
            ' halves to even, so 75 minutes shows 1.2, not 1.3.
            TotalHrs = TotalHrs + Round(MinDiff / 60, 1)
            ' Any part of an hour counts as a whole one: 80 minutes gives 2, and 0 minutes gives
            ' 0.
            TotalWholeHrs = TotalWholeHrs + Ceiling(MinDiff / 60)
            e.Item.Cells(ColHrs).Text = Format(Round(MinDiff / 60, 1), "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = Format(Ceiling(MinDiff / 60), "###, ###,##0")
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' DataGrid binds the footer after all items, so the totals are complete by now.
            e.Item.Cells(ColHrs).Text = Format(TotalHrs, "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = TotalWholeHrs
        End If
    End Sub

    Private Sub lbnExportToExcel_Click(sender As Object, e As EventArgs) Handles lbnExportToExcel.Click
        ' GenSQL is rebuilt from the controls as they stand now, so the export follows the current
        ' filters even if they changed since Show was last pressed.
        Session("CalendarAddONSQL" & CStr(GetCurrentLoginID)) = GenSQL()
        Session("CalendarAddONShowOthDetails" & CStr(GetCurrentLoginID)) = dgEntries.Columns(ColOthDetails).Visible
        Session("CalendarAddONClientOrg" & CStr(GetCurrentLoginID)) = GetOrgName(txtNewRecipient.RoleID)
        Session("CalendarAddONStaffOrg" & CStr(GetCurrentLoginID)) = GetOrgName(txtPNewRecipient.RoleID)
        Response.Redirect("TimesheetReportExport.aspx")
    End Sub

    Private Sub ddlQuickPeriodSelect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlQuickPeriodSelect.SelectedIndexChanged
        ' False because the dropdown already shows the chosen value.
        SetDatePeriod(NZStr(ddlQuickPeriodSelect.SelectedValue, ""), False)
    End Sub

    Private Sub SetDatePeriod(QuickSelectInterval As String, Optional ByVal SetDDLSelectedValue As Boolean = False)
        ' An unknown or empty code matches no case and leaves both dates as they are.
        Select Case UCase(QuickSelectInterval)
            Case "M"
                ' Start is the first of the current month, parsed from a "1 MMM yyyy" string. End
                ' is one month later less a day: in March this gives 1 to 31 March.
                dtStartDate.SelectedDate = "1 " & Format(Today, "MMM yyyy")
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "LM"
                ' Last month: the first of this month moved back one month, with the same
                ' month-end rule.
                dtStartDate.SelectedDate = DateAdd(DateInterval.Month, -1, CDate("1 " & Format(Today, "MMM yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "Q"
                dtStartDate.SelectedDate = FirstDayOfQuarter(Today)
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "LQ"
                ' Three months back always falls in the previous quarter: in February it gives
                ' November, so the range is 1 October to 31 December of last year.
                dtStartDate.SelectedDate = FirstDayOfQuarter(DateAdd(DateInterval.Month, -3, Today))
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "Y"
                ' Current calendar year, 1 January to 31 December.
                dtStartDate.SelectedDate = "1 Jan " & Format(Today, "yyyy")
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))
            Case "LY"
                ' Previous calendar year.
                dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, CDate("1 Jan " & Format(Today, "yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))
        End Select
        ' Lets a caller sync the dropdown when the period is set in code.
        If SetDDLSelectedValue Then ddlQuickPeriodSelect.SelectedValue = QuickSelectInterval
    End Sub

    Private Function GenSQL() As String
        Dim FilterDateAndCat As String, FilterFromMulti As String
        Dim strSQL As String

        ' The end date gets one extra day so entries starting on that day are included. Together
        ' with EndDate >= start, any entry overlapping the range matches. "Any" sends "%" to LIKE,
        ' which with the IS NULL clause also takes entries without a category.
        FilterDateAndCat = "(tcc.Category LIKE " & SQLQuotes(iddlFilterBy.SelectedValue, DBType.DBStringN) & IIf(iddlFilterBy.SelectedValue = "%", " OR tcc.Category IS NULL", "") & ")" _
            & " AND tcc.Medium = 'Calendar' AND tcc.TargetDate < " & SQLQuotes(DateAdd(DateInterval.Day, 1, NZDate(dtEndDate.SelectedDate, Date.MaxValue.Date.AddDays(-1))), DBType.DBDate) _
            & " AND tcc.EndDate >= " & SQLQuotes(dtStartDate.SelectedDate, DBType.DBDate)

        ' Each picked role adds a ContactID subquery that also applies the date and category
        ' filter, so a contact passes when any one of its participants matches. The client and
        ' staff conditions are joined with AND.
        FilterFromMulti = ""
        ' RoleID > 0 means a client was picked. With the same-org box ticked, any role in that
        ' role's organisation matches.
        If txtNewRecipient.RoleID > 0 Then
            If chkIncludeSameOrg.Checked Then
                FilterFromMulti = " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtNewRecipient.RoleID & "))"
            Else
                FilterFromMulti = " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.RoleID = " & txtNewRecipient.RoleID & ")"
            End If
        End If
        If txtPNewRecipient.RoleID > 0 Then
            ' Both staff boxes: contacts with the same person OR the same organisation. The
            ' organisation branch leaves out FilterDateAndCat, which the outer WHERE still
            ' applies.
            If chkPIncludeSameOrg.Checked And chkPIncludeSamePer.Checked Then
                FilterFromMulti = FilterFromMulti _
                                & " AND (tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.PersonID = " & GetPersonID(txtPNewRecipient.RoleID, Nothing) & ")" _
                                & " OR tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtPNewRecipient.RoleID & ")))"
            ElseIf chkPIncludeSamePer.Checked Then
                FilterFromMulti = FilterFromMulti _
                                & " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.PersonID = " & GetPersonID(txtPNewRecipient.RoleID, Nothing) & ")"
            ElseIf chkPIncludeSameOrg.Checked Then
                FilterFromMulti = FilterFromMulti _
                                & " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtPNewRecipient.RoleID & "))"
            Else
                FilterFromMulti = FilterFromMulti _
                                & " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc" _
                                & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID" _
                                & " WHERE " & FilterDateAndCat & " AND tcr.RoleID = " & txtPNewRecipient.RoleID & ")"
            End If
        End If
        ' Project filter is added only when a project is picked.
        If Len(txtProjectPicker.ProjectID) > 0 Then
            FilterFromMulti = FilterFromMulti & " AND tcc.ProjectID = " & SQLQuotes(txtProjectPicker.ProjectID, DBType.DBStringN)
        End If

        ' Returns one row per contact and participant role, with that participant in Org0/Ctc0.
        ' RowAction and Org1 to Ctc3 are empty slots that LoadSvcReport fills. Only contacts and
        ' participants with status 'P' take part. Ordering by TargetDate then ContactID keeps each
        ' contact's rows together, which the grouping loop depends on.
        strSQL = "SELECT DISTINCT tcc.ContactID, N'' AS RowAction, tcr.Organisation AS Org0, tcp.DisplayName AS Ctc0, N'' AS Org1, N'' AS Ctc1, N'' AS Org2, N'' AS Ctc2, N'' AS Org3, N'' AS Ctc3" _
            & ", TblCat.Category, tcc.ProjectID, pjt.Title, pjtS.Description AS ProjectStatus, tcc.Subject, tcc.Message AS Details, tcc.TargetDate, tcc.EndDate" _
            & ", tsl.DispName AS [EnteredBy], dbo.fnCtc_GetTimesheetOtherDetails(tcc.ContactID, tcc.ProjectID) AS OtherDetails FROM tblCtcContact tcc" _
            & " INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID AND tcci.Status = 'P' AND tcc.OStatus = 'P'" _
            & " LEFT OUTER JOIN (SELECT CategoryID, Category FROM tblCtcCategories WHERE Scope=N'E') TblCat ON tcc.Category = TblCat.CategoryID" _
            & " INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID INNER JOIN tblCtcPersons tcp ON tcp.PersonID = tcr.PersonID" _
            & " INNER JOIN tblSecLogins tsl ON tsl.LoginID = tcc.ContactPerson" _
            & " LEFT OUTER JOIN tblPJTProjects pjt ON tcc.ProjectID = pjt.ProjectID" _
            & " LEFT OUTER JOIN tblPJTLookup AS pjtS ON pjt.Status = pjtS.LookupKey AND pjtS.LookupCat = 'Status'" _
            & " WHERE " & FilterDateAndCat & FilterFromMulti _
            & " ORDER BY tcc.TargetDate, tcc.ContactID"

        GenSQL = strSQL
    End Function

    Private Sub LoadSvcReport()
        Dim SQL As String, dtRes As DataTable = Nothing, ClientOrg As String, StaffOrg As String, ErrMsg As String = ""
        SQL = GenSQL()
        ' A result of zero or less is logged with its SQL as debug info. A table that does come
        ' back is still processed.
        If ExecSQLDR(SQL, dtRes, 240, False, ErrMsg) <= 0 Then
            ModuleLog("TimesheetReport.aspx No Data SQL:" & SQL, modLogging.SeverityLvl.DebugInfo, True, True)
        End If
        If Not (dtRes Is Nothing) Then
            ClientOrg = GetOrgName(txtNewRecipient.RoleID)
            StaffOrg = GetOrgName(txtPNewRecipient.RoleID)
            ' -1 serves as "no contact yet", so the first row always starts a group.
            Dim PrvContactID As Integer = -1, FirstEntry As DataRow = Nothing, RowAdded As Boolean = False
            Dim iC1 As Int16 = 0, iC2 As Int16 = 0, iC3 As Int16 = 0
            Dim DetailRow As DataRow
            For Each DetailRow In dtRes.Rows
                ' A change of ContactID starts a new group. Every later row of the same contact
                ' feeds this first row.
                If PrvContactID <> NZInt(DetailRow("ContactID"), 0) Then
                    FirstEntry = DetailRow
                    PrvContactID = NZInt(DetailRow("ContactID"), 0)
                    iC1 = 0 : iC2 = 0 : iC3 = 0
                    ' Encoding comes before the <BR> swap, so the inserted tags are not escaped.
                    ' This runs once per kept row.
                    FirstEntry("OtherDetails") = Replace(Server.HtmlEncode(NZStr(FirstEntry("OtherDetails"), "")), vbCrLf, "<BR>")
                Else
                    ' Marks the row for removal after the loop.
                    DetailRow("RowAction") = "x"
                End If
                ' Participants are sorted by organisation, ignoring case: client organisation
                ' first, then staff organisation, else "other". For a contact with participants
                ' from client A, staff B and a third party C, the first row gets Org1 = A, Org2 =
                ' B and Org3 = C, and its other two rows are marked.
                If Len(ClientOrg) > 0 And StrComp(ClientOrg, NZStr(DetailRow("Org0"), ""), vbText) = 0 Then
                    ' Counters add <BR> only between entries, never before the first.
                    FirstEntry("Org1") = FirstEntry("Org1") & IIf(iC1 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Org0"), ""))
                    FirstEntry("Ctc1") = FirstEntry("Ctc1") & IIf(iC1 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Ctc0"), ""))
                    iC1 = iC1 + 1
                ElseIf Len(StaffOrg) > 0 And StrComp(StaffOrg, NZStr(DetailRow("Org0"), ""), vbText) = 0 Then
                    FirstEntry("Org2") = FirstEntry("Org2") & IIf(iC2 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Org0"), ""))
                    FirstEntry("Ctc2") = FirstEntry("Ctc2") & IIf(iC2 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Ctc0"), ""))
                    iC2 = iC2 + 1
                Else
                    FirstEntry("Org3") = FirstEntry("Org3") & IIf(iC3 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Org0"), ""))
                    FirstEntry("Ctc3") = FirstEntry("Ctc3") & IIf(iC3 > 0, "<BR>", "") & Server.HtmlEncode(NZStr(DetailRow("Ctc0"), ""))
                    iC3 = iC3 + 1
                    ' Set when any contact has an "other" participant; it decides if those columns
                    ' show.
                    RowAdded = True
                End If
            Next
            ' Going backwards keeps RemoveAt from shifting rows not yet checked.
            For ColIndex As Integer = dtRes.Rows.Count - 1 To 0 Step -1
                If Len(dtRes.Rows(ColIndex)("RowAction")) > 0 Then dtRes.Rows.RemoveAt(ColIndex)
            Next
            ' Client columns show only when a client role with an organisation was picked.
            If Len(ClientOrg) = 0 Then
                dgEntries.Columns(ColOrg1).Visible = False
                dgEntries.Columns(ColCtc1).Visible = False
            Else
                dgEntries.Columns(ColOrg1).Visible = True
                dgEntries.Columns(ColCtc1).Visible = True
            End If
            If Len(StaffOrg) = 0 Then
                dgEntries.Columns(ColOrg2).Visible = False
                dgEntries.Columns(ColCtc2).Visible = False
            Else
                dgEntries.Columns(ColOrg2).Visible = True
                dgEntries.Columns(ColCtc2).Visible = True
            End If
            ' "Other" columns show only when some participant fell outside both organisations.
            If Not RowAdded Then
                dgEntries.Columns(ColOrg3).Visible = False
                dgEntries.Columns(ColCtc3).Visible = False
            Else
                dgEntries.Columns(ColOrg3).Visible = True
                dgEntries.Columns(ColCtc3).Visible = True
            End If

            dgEntries.DataSource = dtRes
            dgEntries.DataBind()
            ' Export is offered only when rows remain.
            lbnExportToExcel.Visible = dtRes.Rows.Count > 0
        End If

    End Sub

    ''' <summary>
    ''' A null or empty result becomes an empty string, which LoadSvcReport reads as no organisation
    ''' chosen; an unpicked RoleID of 0 goes through the same query.
    ''' </summary>
    Private Function GetOrgName(RoleID As Integer) As String
        Dim SQL As String, ErrMsg As String = ""

        SQL = "SELECT Organisation FROM tblCtcRoles WHERE RoleID=" & RoleID
        Return NZStr(ExecSQLScalar(SQL, 240, False, ErrMsg), "")
    End Function

End Class

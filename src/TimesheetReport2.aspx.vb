' Builds a timesheet report of calendar entries and shows it in a data grid, with an hours total
' in the footer and a link to an export page. On the first request the page fills the category
' list and sets a one-year date range; the quick-period dropdown can reset the dates through
' SetDatePeriod. The Show button runs LoadSvcReport, which runs the query from GenSQL. It then
' folds all participant rows of each entry into that entry's first row, deletes the other rows,
' sets column visibility and binds the grid. dgEntries_ItemDataBound adds up hours in page fields
' during that bind. The export link stores the same query and settings in session keys tied to the
' login, then redirects.
Imports ClosedXML
Imports ClosedXML.Excel
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.HttpServerUtility
Imports AdvancedIntellect.Ssl
Imports System.Linq

Public Class TimesheetReport2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Indexes into dgEntries.Columns and item cells. LoadSvcReport toggles the Org/Ctc pairs,
    ''' ItemDataBound writes the two hour cells, and the export passes on the visibility of the
    ''' other-details column.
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
    ''' Running totals that only dgEntries_ItemDataBound fills during a bind. A new page instance
    ''' per request starts them at zero, but a second DataBind in the same request would add to the
    ''' old values.
    ''' </summary>
    Dim TotalHrs As Double
    Dim TotalWholeHrs As Integer
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ' Runs only on the first request, so postbacks keep the user's filter choices.
            InitPageControls()

        End If
    End Sub

    Private Sub InitPageControls()

        LoadCategories()

        ' The default window runs from one year ago through today.
        dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, Today)
        dtEndDate.SelectedDate = Today
    End Sub
    ''' <summary>
    ''' Fills the category filter with scope "E" categories. If no table comes back, the list stays
    ''' unbound and has no "Any" item either.
    ''' </summary>
    Private Sub LoadCategories()
        Dim dt As DataTable = Nothing

        CtcComms.GetCategoriesForScope("E", dt)
        If Not dt Is Nothing Then
            iddlFilterBy.DataSource = dt
            iddlFilterBy.DataTextField = "Category"
            iddlFilterBy.DataValueField = "CategoryID"
            iddlFilterBy.DataBind()
            ' "Any" goes in at index 0 with value "%", which GenSQL uses as a LIKE wildcard that
            ' also lets in uncategorised entries.
            iddlFilterBy.Items.Insert(0, New ListItem("Any", "%"))
        End If

    End Sub

    Public Function FirstDayOfQuarter(ByVal DateIn As DateTime) As DateTime
        ' Maps a month to its quarter by integer division. For August, (8-1)\3+1 = 3, so the start
        ' month is 3*3-2 = 7, giving 1 July.
        Dim CurrQuarter As Integer = (Month(DateIn) - 1) \ 3 + 1
        Return DateSerial(Year(DateIn), (3 * CurrQuarter) - 2, 1)
    End Function

    Public Function LastDayOfQuarter(ByVal DateIn As DateTime) As DateTime
        Dim CurrQuarter As Integer = (Month(DateIn) - 1) \ 3 + 1
        ' Day 0 of the month after the quarter is the last day of the quarter. Quarter 3 gives
        ' month 10, day 0, which is 30 September; quarter 4 asks for month 13, which DateSerial
        ' rolls into 31 December.
        Return DateSerial(Year(DateIn), (3 * CurrQuarter) + 1, 0)
    End Function

    Private Sub btnShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShow.Click
        LoadSvcReport()
    End Sub

    Private Sub dgEntries_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgEntries.ItemDataBound
        ' Only data rows add to the totals. The footer is bound after all items, so by then it
        ' shows the full sums.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim diff As Integer
            ' Minutes from the entry's start (TargetDate) to its end (EndDate).
            diff = DateDiff(DateInterval.Minute, NZDate(e.Item.DataItem("TargetDate"), Nothing), NZDate(e.Item.DataItem("EndDate"), Nothing), Microsoft.VisualBasic.FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1)
            ' Example: 95 minutes is 1.583 hours, so 1.6 is shown and added, while the ceiling
            ' adds 2 to the whole-hour total because a part of an hour counts as a full one. The
            ' footer sum matches the rounded figures shown in the rows.
            TotalHrs += Math.Round(diff / 60, 1)
            TotalWholeHrs = TotalWholeHrs + Math.Ceiling(diff / 60)
            e.Item.Cells(ColHrs).Text = Format(Math.Round(diff / 60, 1), "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = Format(Math.Ceiling(diff / 60), "###, ###,##0")
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            e.Item.Cells(ColHrs).Text = Format(TotalHrs, "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = TotalWholeHrs
        End If
    End Sub

    Private Sub lbnExportToExcel_Click(sender As Object, e As EventArgs) Handles lbnExportToExcel.Click
        Dim URL As String = "TimesheetReportExport.aspx"

        ' The query is rebuilt from the current control values, so it follows the filters on
        ' screen even if Show was never clicked. The login ID suffix keeps each login's values
        ' apart in the session.
        Session("CalendarAddONSQL" & IGWebAppSecure.Main.GetCurrentLoginID()) = GenSQL()
        Session("CalendarAddONShowOthDetails" & IGWebAppSecure.Main.GetCurrentLoginID()) = dgEntries.Columns(ColOthDetails).Visible
        Session("CalendarAddONClientOrg" & IGWebAppSecure.Main.GetCurrentLoginID()) = GetOrgName(txtNewRecipient.RoleID)
        Session("CalendarAddONStaffOrg" & IGWebAppSecure.Main.GetCurrentLoginID()) = GetOrgName(txtPNewRecipient.RoleID)

        Response.Redirect(URL)

    End Sub

    '------------------------------------------------------------------------
    Private Sub ddlQuickPeriodSelect_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlQuickPeriodSelect.SelectedIndexChanged
        ' The dropdown already holds this value, so it isn't set back.
        SetDatePeriod(NZStr(ddlQuickPeriodSelect.SelectedValue, ""), False)
    End Sub
    ''' <summary>
    ''' Codes: M/LM is this or last month, Q/LQ this or last quarter, Y/LY this or last year. Any
    ''' other code leaves both dates unchanged.
    ''' </summary>
    Private Sub SetDatePeriod(QuickSelectInterval As String, Optional SetDDLSelectedValue As Boolean = False)
        Select Case UCase(QuickSelectInterval)
            Case "M"
                dtStartDate.SelectedDate = "1 " & Format(Today, "MMM yyyy")
                ' The end date is the start plus one month minus one day, e.g. 1 April gives 30
                ' April.
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "LM"
                dtStartDate.SelectedDate = DateAdd(DateInterval.Month, -1, CDate("1 " & Format(Today, "MMM yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Month, 1, CDate(dtStartDate.SelectedDate)))
            Case "Q"
                dtStartDate.SelectedDate = FirstDayOfQuarter(Today)
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "LQ"
                ' Taking three months off today lands in the previous quarter, and in January that
                ' means October of the year before.
                dtStartDate.SelectedDate = FirstDayOfQuarter(DateAdd(DateInterval.Month, -3, Today))
                dtEndDate.SelectedDate = LastDayOfQuarter(dtStartDate.SelectedDate)
            Case "Y"
                dtStartDate.SelectedDate = "1 Jan " & Format(Today, "yyyy")
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))
            Case "LY"
                dtStartDate.SelectedDate = DateAdd(DateInterval.Year, -1, CDate("1 Jan " & Format(Today, "yyyy")))
                dtEndDate.SelectedDate = DateAdd(DateInterval.Day, -1, DateAdd(DateInterval.Year, 1, CDate(dtStartDate.SelectedDate)))
        End Select

        ' Only when the caller asks, the dropdown is set to match dates set from code.
        If SetDDLSelectedValue Then ddlQuickPeriodSelect.SelectedValue = QuickSelectInterval

    End Sub

    Private Function GenSQL() As String
        Dim SQL As String

        Dim sFilt As String
        ' sFilt is reused in the outer WHERE and inside every participant subquery, so all of them
        ' see the same category and date window.
        Dim sAdditFilt As String
        ' "%" from "Any" matches every category that is not NULL; the IS NULL clause adds the
        ' entries with no category.
        sFilt = "(tcc.Category LIKE " & SQLQuotes(iddlFilterBy.SelectedValue, DBType.DBStringN) &
                IIf(iddlFilterBy.SelectedValue = "%", " OR tcc.Category IS NULL", "") & ") " &
                "AND tcc.Medium = 'Calendar' " &
                "AND tcc.TargetDate < " & SQLQuotes(DateAdd(DateInterval.Day, 1, NZDate(dtEndDate.SelectedDate, Date.MaxValue.Date.AddDays(-1))), DBType.DBDate) & " " &
                "AND tcc.EndDate >= " & SQLQuotes(dtStartDate.SelectedDate, DBType.DBDate)

        'Filter by requested Client
        sAdditFilt = String.Empty
        ' A RoleID above 0 means a client was picked. The filter works on ContactID, so the outer
        ' query still returns every participant row of a matching entry, which LoadSvcReport needs
        ' to fill all of its column pairs.
        If txtNewRecipient.RoleID > 0 Then
            If chkIncludeSameOrg.Checked Then
                sAdditFilt = " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID WHERE " & sFilt & " AND tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtNewRecipient.RoleID & "))"
            Else
                sAdditFilt = " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID WHERE " & sFilt & " AND tcr.RoleID = " & txtNewRecipient.RoleID & ")"
            End If
        End If

        'Filter by requested Principle
        If txtPNewRecipient.RoleID > 0 Then
            ' With both boxes checked, an entry matches if any role of the principal's person took
            ' part, or anyone from the principal's organisation did. The outer WHERE still applies
            ' sFilt.
            If chkPIncludeSameOrg.Checked And chkPIncludeSamePer.Checked Then
                sAdditFilt &= " AND (tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID WHERE " & sFilt & " AND tcr.PersonID = " & GetPersonID(txtPNewRecipient.RoleID, Nothing) & ")" &
                    " OR tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID " &
                    "WHERE tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtPNewRecipient.RoleID & ")))"
            ElseIf chkPIncludeSamePer.Checked Then
                ' The match is by PersonID, so any role held by the same person counts.
                sAdditFilt &= " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID WHERE " & sFilt & " AND tcr.PersonID = " & GetPersonID(txtPNewRecipient.RoleID, Nothing) & ")"
            ElseIf chkPIncludeSameOrg.Checked Then
                sAdditFilt &= " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID " &
                    "WHERE " & sFilt & " AND tcr.Organisation = (SELECT Organisation FROM tblCtcRoles WHERE RoleID = " & txtPNewRecipient.RoleID & "))"
            Else
                ' With neither box checked, only the exact role picked matches.
                sAdditFilt &= " AND tcci.ContactID IN (SELECT DISTINCT tcc.ContactID FROM tblCtcContact tcc INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID WHERE " & sFilt & " AND tcr.RoleID = " & txtPNewRecipient.RoleID & ")"
            End If
        End If
        ' The project filter applies only when a project is picked.
        If Len(txtProjectPicker.ProjectID) > 0 Then
            sAdditFilt &= " AND tcc.ProjectID = " & SQLQuotes(txtProjectPicker.ProjectID, DBType.DBStringN)
        End If

        ' Org1..Ctc3 are empty placeholders that LoadSvcReport fills, and RowAction marks rows to
        ' remove. Ordering by TargetDate and then ContactID keeps each entry's rows next to each
        ' other, which the grouping in LoadSvcReport relies on. LEFT joins keep entries with no
        ' category or project.
        SQL = "SELECT DISTINCT tcc.ContactID, N'' AS RowAction, tcr.Organisation AS Org0, tcp.DisplayName AS Ctc0, " &
              "N'' AS Org1, N'' AS Ctc1, " &
              "N'' AS Org2, N'' AS Ctc2, " &
              "N'' AS Org3, N'' AS Ctc3, " &
              "TblCat.Category, tcc.ProjectID, pjt.Title, pjtS.Description AS ProjectStatus, " &
                "tcc.Subject, tcc.Message AS Details, tcc.TargetDate, tcc.EndDate, tsl.DispName AS [EnteredBy], dbo.fnCtc_GetTimesheetOtherDetails(tcc.ContactID, tcc.ProjectID) AS OtherDetails " &
        "FROM tblCtcContact tcc " &
        "INNER JOIN tblCtcContactInfo tcci ON tcc.ContactID = tcci.ContactID AND tcci.Status = 'P' AND tcc.OStatus = 'P' " &
        "LEFT OUTER JOIN (SELECT CategoryID, Category FROM tblCtcCategories WHERE Scope=N'E') TblCat ON tcc.Category = TblCat.CategoryID " &
        "INNER JOIN tblCtcRoles tcr ON tcr.RoleID = tcci.RoleID " &
        "INNER JOIN tblCtcPersons tcp ON tcp.PersonID = tcr.PersonID " &
        "INNER JOIN tblSecLogins tsl ON tsl.LoginID = tcc.ContactPerson " &
        "LEFT OUTER JOIN tblPJTProjects pjt ON tcc.ProjectID = pjt.ProjectID " &
        "LEFT OUTER JOIN tblPJTLookup AS pjtS ON pjt.Status = pjtS.LookupKey AND pjtS.LookupCat = 'Status' " &
        "WHERE " & sFilt & sAdditFilt & " " &
        "ORDER BY tcc.TargetDate, tcc.ContactID"

        Return SQL
    End Function


    Private Sub LoadSvcReport()
        Dim oDT As DataTable = Nothing
        Dim SQL As String = GenSQL()
        ' A count of zero or less only logs the query; binding still goes ahead if a table came
        ' back.
        If ExecSQLDR(SQL, oDT, 240, False, "") <= 0 Then
            ModuleLog("TimesheetReport.aspx No Data SQL:" & SQL, modLogging.SeverityLvl.DebugInfo, True, True)
        End If
        If Not oDT Is Nothing Then

            ' With no role picked, or no matching role, the name is an empty string, and the
            ' matching column pair is neither filled nor shown.
            Dim MyOrgName As String = GetOrgName(txtNewRecipient.RoleID)
            Dim MyPrincipalOrgName As String = GetOrgName(txtPNewRecipient.RoleID)
            'Stretch rows with different Org&Name combinations horizontally,
            'so that each row with same ContactID has all OrgName combinations in Cells 1..n 
            Dim dr0 As DataRow = Nothing
            ' -1 means the first row always starts a new group.
            Dim LastContactID As Integer = -1
            Dim OrgNameCombinations As Int16
            Dim OrgNameCombinationsP As Int16
            Dim OrgNameCombinationsExtra As Int16
            Dim HasDataInExtraCombination As Boolean = False
            For Each dr As DataRow In oDT.Rows
                ' The first row of each ContactID group becomes dr0 and collects every
                ' participant. Later rows of the group are marked "x" for removal.
                If LastContactID <> NZInt(dr("ContactID"), 0) Then
                    dr0 = dr
                    LastContactID = NZInt(dr("ContactID"), 0)
                    OrgNameCombinations = 0
                    OrgNameCombinationsP = 0
                    OrgNameCombinationsExtra = 0

                    ' OtherDetails is encoded once per group, and its line breaks become <BR> for
                    ' display.
                    dr0("OtherDetails") = Replace(HttpUtility.HtmlEncode(NZStr(dr0("OtherDetails"), "")), vbCrLf, "<BR>")

                Else
                    dr("RowAction") = "x"
                End If
                ' Each participant goes into a column pair by organisation, compared without
                ' regard to case: client organisation into pair 1, principal organisation into
                ' pair 2, anyone else into pair 3. If both organisations are the same, pair 1
                ' wins. Two client-organisation people in one entry show in Org1/Ctc1 joined by
                ' <BR>.
                If Len(MyOrgName) > 0 And StrComp(MyOrgName, NZStr(dr("Org0"), ""), CompareMethod.Text) = 0 Then
                    dr0("Org1") &= IIf(OrgNameCombinations > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Org0"), ""))
                    dr0("Ctc1") &= IIf(OrgNameCombinations > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Ctc0"), ""))
                    OrgNameCombinations += 1
                ElseIf Len(MyPrincipalOrgName) > 0 And StrComp(MyPrincipalOrgName, NZStr(dr("Org0"), ""), CompareMethod.Text) = 0 Then
                    dr0("Org2") &= IIf(OrgNameCombinationsP > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Org0"), ""))
                    dr0("Ctc2") &= IIf(OrgNameCombinationsP > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Ctc0"), ""))
                    OrgNameCombinationsP += 1
                Else
                    dr0("Org3") &= IIf(OrgNameCombinationsExtra > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Org0"), ""))
                    dr0("Ctc3") &= IIf(OrgNameCombinationsExtra > 0, "<BR>", "") & HttpUtility.HtmlEncode(NZStr(dr("Ctc0"), ""))
                    OrgNameCombinationsExtra += 1
                    HasDataInExtraCombination = True
                End If
            Next

            'Remove temporary "empty rows" that user is responsible for and that were not populated
            For i As Integer = oDT.Rows.Count - 1 To 0 Step -1
                ' Going backwards means RemoveAt doesn't shift the rows still to be visited.
                If Len(oDT.Rows(i)("RowAction")) > 0 Then oDT.Rows.RemoveAt(i)
            Next

            'Set column visibility
            If Len(MyOrgName) = 0 Then
                ' Each column pair is shown only when it can hold data: pairs 1 and 2 need an
                ' organisation to be picked, and pair 3 needs at least one row to have landed in
                ' it.
                dgEntries.Columns(ColOrg1).Visible = False
                dgEntries.Columns(ColCtc1).Visible = False
            Else
                dgEntries.Columns(ColOrg1).Visible = True
                dgEntries.Columns(ColCtc1).Visible = True
            End If
            If Len(MyPrincipalOrgName) = 0 Then
                dgEntries.Columns(ColOrg2).Visible = False
                dgEntries.Columns(ColCtc2).Visible = False
            Else
                dgEntries.Columns(ColOrg2).Visible = True
                dgEntries.Columns(ColCtc2).Visible = True
            End If
            If Not HasDataInExtraCombination Then
                dgEntries.Columns(ColOrg3).Visible = False     'Name combinations other than dev principals
                dgEntries.Columns(ColCtc3).Visible = False
            Else
                dgEntries.Columns(ColOrg3).Visible = True     'Name combinations other than dev principals
                dgEntries.Columns(ColCtc3).Visible = True
            End If

            dgEntries.DataSource = oDT
            dgEntries.DataBind()

            ' The export link appears only when rows are left to export.
            lbnExportToExcel.Visible = (oDT.Rows.Count > 0)


        End If

    End Sub

    ''' <summary>
    ''' Returns an empty string when no role matches, including for RoleID 0.
    ''' </summary>
    Private Function GetOrgName(RoleID As Integer) As String
        Dim sSQL As String = "SELECT Organisation FROM tblCtcRoles WHERE RoleID=" & RoleID
        Dim OrgName As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
        Return OrgName
    End Function

End Class

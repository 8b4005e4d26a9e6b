' Fills three repeaters when the page loads, each with up to five outgoing mass-send contacts:
' completed ones, pending ones whose start time has passed, and pending ones scheduled later. All
' three queries join the contact status view to persons and lookups, then keep only rows in the
' 'MassSend' lookup category, with direction 'O' and a RecCount other than 0 or 1. ExecSQLDR fills
' the DataTable, and a repeater is bound only when that call returns a nonzero result.
Partial Public Class CommsHome
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    Dim iColTitle As Int16 = 0
    Dim iColVer As Int16 = 1
    Dim iColCmd As Int16 = 4

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GenStats()
    End Sub

    Private Sub GenStats()
        ' The three lists are filled one after another with separate queries, so each list
        ' reflects the database at its own moment.
        GetRecentlyCompleted()
        GetRecentlyOutstanding()
        GetRecentlyUpcoming()

    End Sub

    Private Sub GetRecentlyCompleted()
        Dim sSQL As String = "SELECT TOP 5 ContactID, Subject, Medium, LastContactedOn AS Dated, DisplayName "
        sSQL += "FROM vwCtcContactStatus INNER JOIN "
        sSQL += "tblCtcPersons ON ContactPerson = LoginID INNER JOIN "
        sSQL += "tblCtcLookup ON vwCtcContactStatus.Medium = tblCtcLookup.Description "
        ' A completed contact is one with Pending = 0 and a recorded LastContactedOn, which is
        ' shown as Dated.
        sSQL += "WHERE LookupCat = 'MassSend' AND Direction = 'O' AND (RecCount > 1 OR RecCount < 0) AND Pending = 0 AND LastContactedOn IS NOT NULL"

        Dim dt As DataTable = Nothing
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            rptCompleted.DataSource = dt
            rptCompleted.DataBind()
        End If
    End Sub

    Private Sub GetRecentlyOutstanding()
        Dim sSQL As String = "SELECT TOP 5 ContactID, Subject, Medium, StartedOn AS Dated, DisplayName "
        sSQL += "FROM vwCtcContactStatus INNER JOIN "
        sSQL += "tblCtcPersons ON ContactPerson = LoginID INNER JOIN "
        sSQL += "tblCtcLookup ON vwCtcContactStatus.Medium = tblCtcLookup.Description "
        ' The clock is formatted as a quoted literal holding the day, abbreviated month, year and
        ' 24-hour time, so the database compares StartedOn against the web server's time.
        sSQL += "WHERE LookupCat = 'MassSend' AND Direction = 'O' AND (RecCount > 1 OR RecCount < 0) AND Pending > 1 AND StartedOn <= " & Format(Now(), "\'d MMM yyyy HH:mm:ss\'")

        Dim dt As DataTable = Nothing
        If ExecSQLDR(sSQL, dt, 240, False, "") Then
            rptOutstanding.DataSource = dt
            rptOutstanding.DataBind()
        End If
    End Sub

    Private Sub GetRecentlyUpcoming()
        Dim sSQL As String = "SELECT TOP 5 ContactID, Subject, Medium, StartedOn AS Dated, DisplayName "
        sSQL += "FROM vwCtcContactStatus INNER JOIN "
        sSQL += "tblCtcPersons ON ContactPerson = LoginID INNER JOIN "
        sSQL += "tblCtcLookup ON vwCtcContactStatus.Medium = tblCtcLookup.Description "
        ' Using > here and <= in the outstanding query puts each pending contact in only one of
        ' the two lists, split at the clock reading taken for each query.
        sSQL += "WHERE LookupCat = 'MassSend' AND Direction = 'O' AND (RecCount > 1 OR RecCount < 0) AND Pending > 1 AND StartedOn > " & Format(Now(), "\'d MMM yyyy HH:mm:ss\'")

        Dim dt As DataTable = Nothing
        If ExecSQLDR(sSQL, dt, 240, False, "") Then
            rptUpcoming.DataSource = dt
            rptUpcoming.DataBind()
        End If
    End Sub

End Class

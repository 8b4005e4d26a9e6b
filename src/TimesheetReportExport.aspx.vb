' Streams a timesheet report to the browser as an HTML table served as an Excel download. On the
' first request Page_Load sets the download headers, and LoadAdminPL takes a SQL query and filter
' settings that another page left in session under the current login ID. It runs the query, folds
' the several rows of each contact into one row and binds dgEntries. As the grid binds,
' dgEntries_ItemDataBound fills per-row and footer hour figures. Only the rendered grid HTML is
' then written and the response ended, so no other page markup is sent.
Imports IGWebAppSecure.Main
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class TimesheetReportExport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Indexes of dgEntries columns used to show, hide and fill cells; they must match the column
    ''' order of the grid, and columns 6 to 14 are not touched here.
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

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As System.Object, e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not Page.IsPostBack Then
            ' Clearing and buffering first means only the grid markup reaches the client, and
            ' headers stay changeable until the response ends.
            With System.Web.HttpContext.Current.Response
                .Clear()
                .Buffer = True
                .ContentEncoding = System.Text.Encoding.UTF8
                .Charset = ""
                .AddHeader("Content-Disposition",
                           "attachment; filename=TimesheetReport.xls")
                .ContentType = "application/vnd.ms-excel"

                ' Binding fires dgEntries_ItemDataBound for every row and the footer, so the hour
                ' totals are complete before the grid is rendered below.
                LoadAdminPL()
                With System.Web.HttpContext.Current
                    Dim oStringWriter As New System.IO.StringWriter
                    Dim oHtmlTextWriter As New System.Web.UI.HtmlTextWriter(oStringWriter)
                    ' Renders only the grid into a string, which is both written and measured
                    ' below.
                    dgEntries.RenderControl(oHtmlTextWriter)
                    .Response.Write(oStringWriter.ToString())

                    ' Buffering is on, so this header, added after the Write, still goes out ahead
                    ' of the body; the length is counted in UTF-8 bytes to match ContentEncoding,
                    ' not in characters.
                    .Response.AddHeader("Content-Length", CStr(System.Text.Encoding.UTF8.GetByteCount(oStringWriter.ToString())))
                    ' Ending here stops the normal page render from appending the rest of the form
                    ' to the file.
                    .Response.End()
                End With
            End With
        End If
    End Sub

    Private Sub LoadAdminPL()
        ' Session keys carry the login ID as a suffix, so each user reads only the values stored
        ' for them.
        Dim SQL As String = CStr(Session("CalendarAddONSQL" & CStr(GetCurrentLoginID())))
        Dim ClientOrg As String = CStr(Session("CalendarAddONClientOrg" & CStr(GetCurrentLoginID())))
        Dim StaffOrg As String = CStr(Session("CalendarAddONStaffOrg" & CStr(GetCurrentLoginID())))
        Dim bShowOthDetails As Boolean = CBool(Session("CalendarAddONShowOthDetails" & CStr(GetCurrentLoginID())))
        dgEntries.Columns(ColOthDetails).Visible = bShowOthDetails
        ' Removing the values makes each stored report single use; loading this page again no
        ' longer finds them.
        Session.Remove("CalendarAddONSQL" & CStr(GetCurrentLoginID()))
        Session.Remove("CalendarAddONClientOrg" & CStr(GetCurrentLoginID()))
        Session.Remove("CalendarAddONStaffOrg" & CStr(GetCurrentLoginID()))
        Session.Remove("CalendarAddONShowOthDetails" & CStr(GetCurrentLoginID()))

        Dim DT As DataTable = Nothing
        Call ExecSQLDR(SQL, DT, 240, False, "")
        If Not DT Is Nothing Then
            ' LastID starts at -1 so the first row opens a new group unless its ContactID is -1;
            ' DR is the group's first row and collects the organisations of the whole group.
            Dim LastID As Integer = -1, DR As DataRow = Nothing, bHasOrg3 As Boolean = False
            Dim i As Int16 = 0, i2 As Int16 = 0, i3 As Int16 = 0
            For Each ROW As DataRow In DT.Rows
                ' Grouping relies on rows of one ContactID arriving next to each other; a contact
                ' whose rows are split by another contact yields two output rows.
                If LastID <> NZInt(ROW("ContactID"), 0) Then
                    DR = ROW
                    LastID = NZInt(ROW("ContactID"), 0)
                    i = 0
                    i2 = 0
                    i3 = 0
                    ' Line breaks become <BR> so they show inside the Excel cell; only the kept
                    ' row needs this.
                    DR("OtherDetails") = Replace(NZStr(DR("OtherDetails"), ""), vbCrLf, "<BR>")
                Else
                    ' Marks a follow-on row for deletion after the loop; its organisation is still
                    ' merged into DR below.
                    ROW("RowAction") = "x"
                End If
                ' Each row's Org0/Ctc0 goes to the client pair (1), the staff pair (2) or the
                ' other pair (3), matched without regard to case; the counters add <BR> only
                ' between entries. Example: a contact with Org0 rows Acme, Beta, Gamma and
                ' ClientOrg Acme becomes one row with Acme appended to Org1 and Beta<BR>Gamma to
                ' Org3.
                If Len(ClientOrg) > 0 And StrComp(ClientOrg, NZStr(ROW("Org0"), ""), CompareMethod.Text) = 0 Then
                    With DR
                        .Item("Org1") &= IIf(i > 0, "<BR>", "") & ROW("Org0")
                        .Item("Ctc1") &= IIf(i > 0, "<BR>", "") & ROW("Ctc0")
                        i += 1
                    End With
                ElseIf Len(StaffOrg) > 0 And StrComp(StaffOrg, NZStr(ROW("Org0"), ""), CompareMethod.Text) = 0 Then
                    With DR
                        .Item("Org2") &= IIf(i2 > 0, "<BR>", "") & ROW("Org0")
                        .Item("Ctc2") &= IIf(i2 > 0, "<BR>", "") & ROW("Ctc0")
                        i2 += 1
                    End With
                Else
                    With DR
                        .Item("Org3") &= IIf(i3 > 0, "<BR>", "") & ROW("Org0")
                        .Item("Ctc3") &= IIf(i3 > 0, "<BR>", "") & ROW("Ctc0")
                        i3 += 1
                        bHasOrg3 = True
                    End With
                End If
            Next
            ' Walks backwards so removing a row does not shift the indexes still to be visited.
            For del As Integer = DT.Rows.Count - 1 To 0 Step -1
                If Len(DT.Rows(del)("RowAction")) > 0 Then DT.Rows.RemoveAt(del)
            Next
            ' The client and staff columns show only when that filter organisation was given; the
            ' third pair shows only when some row fell outside both.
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
            If Not bHasOrg3 Then
                dgEntries.Columns(ColOrg3).Visible = False
                dgEntries.Columns(ColCtc3).Visible = False
            Else
                dgEntries.Columns(ColOrg3).Visible = True
                dgEntries.Columns(ColCtc3).Visible = True
            End If

            dgEntries.DataSource = DT
            dgEntries.DataBind()

        End If
    End Sub

    ''' <summary>
    ''' Running totals over all item rows, read by the footer; a page object is created per request,
    ''' so they start at zero each time.
    ''' </summary>
    Dim TotalHrs As Double = 0
    Dim TotalWholeHrs As Integer = 0
    Private Sub dgEntries_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgEntries.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim diffKey As DateInterval = DateInterval.Minute
            Dim D0 As Date = NZDate(e.Item.DataItem("TargetDate"), Date.MinValue)
            Dim D1 As Date = NZDate(e.Item.DataItem("EndDate"), Date.MinValue)
            ' Length of the entry in whole minutes; a missing date is taken as Date.MinValue.
            Dim dif As Integer = CInt(DateDiff(diffKey, D0, D1))

            ' Example: 95 minutes gives 1.6 hours and 2 in the part-thereof column; the totals add
            ' these rounded values, so the footer matches the sum of the displayed cells.
            TotalHrs += Math.Round(dif / 60, 1)
            TotalWholeHrs += Math.Ceiling(dif / 60)
            e.Item.Cells(ColHrs).Text = Format(Math.Round(dif / 60, 1), "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = Format(Math.Ceiling(dif / 60), "###,###,##0")

        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' The footer is bound after all items, so the totals are final here.
            e.Item.Cells(ColHrs).Text = Format(TotalHrs, "###,###,##0.0")
            e.Item.Cells(ColPartThereof).Text = CStr(TotalWholeHrs)

        End If
    End Sub

End Class

' Shows one day of calendar events for a role resolved from the "RID" and "Cal" query values, with
' a person picker that can switch the view to another role. Page_Load reads the day from the
' "Date" query value on every request. On first load it then sets up the picker, the options
' cookie, the scroll position, the event list and the scope heading. On postbacks aimed at
' "ReloadSchd" or "ReloadTasks" it only reloads events. The picker and revert handlers call
' SetControlsForScopeAndDate and LoadEvents together, so the heading and the list follow the same
' role.
Imports DayPilot
Imports IGWebAppSecure
Imports System.Web
Imports System.Web.UI.WebControls
Public Class CalendarCommon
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

#Region " Local Global Variables"

    ''' <summary>
    ''' Format for lblDate: the day name, the day without a leading zero, the short month and a
    ''' four-digit year.
    ''' </summary>
    Private DteFmt As String = "dddd, d MMM yyyy"
    ''' <summary>
    ''' Index of the grid cell that dgTasks_ItemDataBound rewrites into a popup link; 0 is the first
    ''' column.
    ''' </summary>
    Private iColTskSubj As Integer = 0
    ''' <summary>
    ''' Set at the start of every request in Page_Load, so the day is in place before any method or
    ''' event handler reads it.
    ''' </summary>
    Private SelDate As Date

#End Region


#Region "Properties"

#End Region

#Region "page Events"

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SelDate = NZDate(Request.QueryString("Date"), Today)
        Dim blnLoaded As Boolean

        If Not IsPostBack Then ' first time load
            InitPageControlValues()
            InitScroll()
            LoadEvents()
            ' Uses the same role lookup as LoadEvents, so the heading matches the listed events.
            SetControlsForScopeAndDate(CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), Nothing), Request.QueryString("Cal")))
            blnLoaded = True

        Else ' postbacks
            ' __EventTarget holds the name passed to __doPostBack, so another window can refresh
            ' this list without resetting the picker or the heading.
            If Request("__EventTarget") = "ReloadSchd" Then
                LoadEvents()
                blnLoaded = True
            ElseIf Request("__EventTarget") = "ReloadTasks" Then
                LoadEvents()
            End If
        End If

    End Sub

#End Region

#Region "Private Subs and Functions"


    Private Sub InitPageControlValues()
        ' A missing RID gives -1, which the other methods treat as no picked person because they
        ' test RoleID > 0.
        ictcPersonPicker.RoleID = NZInt(Request.QueryString("RID"), -1)

        UserSettings()

    End Sub
    ''' <summary>
    ''' Makes sure a cookie named "CalOpts" plus the login ID exists. When Save is True or the
    ''' request brought no such cookie, it sets the expiry 50 years ahead and writes the cookie to
    ''' the response, with Add for a new cookie and Set for an existing one. It returns False if any
    ''' step raises an error.
    ''' </summary>
    Private Function UserSettings(Optional ByVal Save As Boolean = False) As Boolean
        On Error GoTo ErrHandler

        Dim blnNew As Boolean
        Dim MyCookie As HttpCookie = Request.Cookies("CalOpts" & Main.GetCurrentLoginID())
        '4.  Create Cookie at User Profile
        If Save Or MyCookie Is Nothing Then
            If MyCookie Is Nothing Then
                MyCookie = New HttpCookie("CalOpts" & Main.GetCurrentLoginID())
                blnNew = True
            End If

            ' Expiry is not sent back by browsers, so it must be set again before every resend or
            ' the cookie would become a session cookie.
            MyCookie.Expires = System.DateTime.Now.AddYears(50)
            If blnNew Then
                Response.Cookies.Add(MyCookie)
            Else
                Response.Cookies.Set(MyCookie)
            End If

        End If

        UserSettings = True
        GoTo CleanUp

ErrHandler:
        UserSettings = False
        GoTo CleanUp
CleanUp:
        MyCookie = Nothing

    End Function
    ''' <summary>
    ''' Runs only on first load, so later postbacks do not reset the hidden scroll value inside
    ''' ScrollMem1 to 320.
    ''' </summary>
    Private Sub InitScroll()

        ClientScript.RegisterStartupScript(Me.GetType, "initSchdBarScrll",
            "<script>" & _
            "document.getElementById('" & ScrollMem1.ClientID & "_hidScrollTop').value = 320;" & _
            "</script>")
    End Sub


    Private Sub LoadEvents()
        Dim myData As DataTable = Nothing
        Dim RID As Integer = CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), Nothing), Request.QueryString("Cal"))

        ' No calendar role resolved: the grid is left unbound and its date is left unchanged.
        If RID < 1 Then Exit Sub

        ' A positive picker role wins. For example, if the query resolves to 12 and the picker
        ' holds 40, the complete list for 40 is loaded with "ZFlag" clickable. If the picker holds
        ' -1, the plain event list for 12 is used.
        Dim PickerRID As Integer = IIf(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, RID)
        ' get list of items
        If PickerRID <> RID Then
            ' The window runs from SelDate to one day later, capped at 500 rows.
            CtcComms.GetCompleteEventCRList2(SelDate, DateAdd(DateInterval.Day, 1, SelDate), PickerRID, Nothing, "P", Nothing, Nothing, myData,
                                   CtcComms.SecurityModel.Submission, CtcComms.DateFilterType.ApplytoBoth,
                                         "tblCtcContact.TargetDate, tblCtcContact.CreatedDate",
                    500, lblErrMsgs.Text)
            CALdisplay.ClickableColumnName = "ZFlag"
        Else
            CtcComms.GetEventList2(SelDate, DateAdd(DateInterval.Day, 1, SelDate), PickerRID, "P", Nothing, Nothing, myData,
                                   "tblCtcContact.ContactID, tblCtcContact.TargetDate, tblCtcContact.EndDate, tblCtcContact.Subject, tblCtcContact.OStatus",
                               "ISNULL(tblCtcContact.TargetDate, tblCtcContact.CreatedDate)", 500, lblErrMsgs.Text)
            CALdisplay.ClickableColumnName = ""

        End If

        CALdisplay.Date = SelDate
        ' If the call left myData as Nothing, the grid keeps its earlier binding but still shows
        ' the new date.
        If Not myData Is Nothing Then
            CALdisplay.DataSource = myData
            CALdisplay.DataBind()
        End If

    End Sub
    ''' <summary>
    ''' A positive RoleID shows that person's name as the scope and the revert button. Otherwise the
    ''' scope reads "My" and the button is hidden. The role is also kept in hRID and in the
    ''' add-event link.
    ''' </summary>
    Private Sub SetControlsForScopeAndDate(ByVal RoleID As Integer)

        If RoleID > 0 Then
            Dim PersonID As Integer = draraVel.GetPersonID(RoleID)
            draraVel.GetPersonDetails(PersonID, Nothing, Nothing, Nothing, Nothing, Nothing, litScope.Text)
            lbnRevertToMyself.Visible = True
        Else
            litScope.Text = "My"
            lbnRevertToMyself.Visible = False
        End If

        hRID.Value = RoleID

        lblDate.Text = Format(SelDate, DteFmt)
        ' The link's date is SelDate plus CtcComms.StartHour hours. For example, a StartHour of 8
        ' gives 08:00 on the shown day.
        rblAddEvent.URL = "CalendarCommonDetails.aspx?Date=" & System.Web.HttpUtility.UrlEncode(DateAdd(DateInterval.Hour, CtcComms.StartHour, SelDate)) & "&RID=" & RoleID

    End Sub

    ''' <summary>
    ''' Only data rows are changed; header and footer rows are skipped. A missing ContactID becomes
    ''' 0, so ID 57 gives the URL "TaskDetails.aspx?CID=57" and the name "t57".
    ''' </summary>
    Private Sub dgTasks_ItemDataBound(sender As Object, e As DataGridItemEventArgs)
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim oCell As TableCell = e.Item.Cells(iColTskSubj)
            oCell.Text = Main.JSPopupWindowHTML("TaskDetails.aspx?CID=" & NZInt(e.Item.DataItem("ContactID"), 0),
                                         "t" & NZInt(e.Item.DataItem("ContactID"), 0),
                                         NZStr(e.Item.DataItem("Subject"), ""))
        End If

    End Sub
#End Region

    Private Sub ictcPersonPicker_OnChange(sender As Object, e As EventArgs) Handles ictcPersonPicker.OnChange
        Dim RID As Integer = CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), Nothing), Request.QueryString("Cal"))
        ' Same rule as LoadEvents: a positive picker role wins over the query role.
        SetControlsForScopeAndDate(If(ictcPersonPicker.RoleID > 0, ictcPersonPicker.RoleID, RID))
        LoadEvents()
    End Sub

    Private Sub lbnRevertToMyself_Click(sender As Object, e As EventArgs) Handles lbnRevertToMyself.Click
        ' -1 clears the picker, so both the heading and LoadEvents fall back to the query role.
        ictcPersonPicker.RoleID = -1
        SetControlsForScopeAndDate(CtcComms.getCommonCalenderRoleID(NZInt(Request.QueryString("RID"), Nothing), Request.QueryString("Cal")))
        LoadEvents()
    End Sub

    ''' <summary>
    ''' Reloads the events first, then writes the options cookie.
    ''' </summary>
    Private Sub lbnTaskFilter_Click(sender As Object, e As EventArgs)
        LoadEvents()
        ' save user settings
        UserSettings(True)
    End Sub

End Class

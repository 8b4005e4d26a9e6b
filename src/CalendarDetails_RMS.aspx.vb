Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iKnowledgeBase

''' <summary>
''' Serves a pop-up calendar event editor that works on a checked-out working copy, whose ID is kept
''' in ViewState("TempCID"), rather than on the stored event. The first load picks a mode from the
''' query string (CID edit, DCID duplicate, FCID follow-up, TCID resume, or new). It then checks out
''' or creates the copy and fills the main, reminder, details, registration, repeat and security
''' sections, or falls back to a read-only view of the stored record. Later postbacks change
''' attendees and reminders in the copy at once, but file deletions are only queued in ViewState and
''' applied on save. Saving validates, writes the form back, checks the copy in to get the real
''' contact ID, applies files, registration and repeat, then refreshes the opener and closes;
''' cancelling drops the copy and any newly uploaded files.
''' </summary>
Public Class CalendarDetails_RMS
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Mode chosen in PrepForEdit and kept in ViewState("EditMode"); LoadContactMainData branches
    ''' on it, and Page_Load keeps the lock refresh script running only in Edit.
    ''' </summary>
    Enum EditMode
        [New]
        Edit
        Duplicate
        Followup
    End Enum
    ''' <summary>
    ''' Indexes of the command columns in dgRecipients, dgReminders and dgFiles. DenyEdit hides
    ''' these columns, and the ItemDataBound handlers check their visibility to decide whether to
    ''' wire command arguments, so the indexes must match the grid layouts.
    ''' </summary>
    Dim iColAttdCmd As Int16 = 4
    Dim iColRmdrCmd As Int16 = 3
    Dim iColFileDel As Int16 = 5
    Dim iColFileUpd As Int16 = 6
    ''' <summary>
    ''' Set only by DenyEdit. As a plain field it is False again on every postback, and
    ''' dgSecurity_ItemDataBound reads it to make the target pickers read-only, so DenyEdit must run
    ''' before dgSecurity is bound.
    ''' </summary>
    Dim lockSecurity As Boolean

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
        ' Cleared first so that messages from an earlier request don't linger; the loaders below
        ' append their errors to it.
        lblErrMsg.Text = ""
        ' On the initial load the tab scripts and lookup lists come before PrepForEdit, so the
        ' category dropdown already has items when the stored category is selected.
        If Not Page.IsPostBack Then
            OverrideLbnClickJS()
            LoadCategories()
            LoadAttendanceType()
            ' PrepForEdit returns the working copy ID on success, 0 on failure, and -1 when an
            ' Edit checkout produced no copy, which switches the page to the read-only view.
            Select Case PrepForEdit()
                Case Is > 0 'Edit - Need to set value here, cos PrepForEdit loads data into fields and that triggers the category change event.
                    ' The reminder popup is pointed at the working copy through TCID, and the
                    ' close button is hidden on editable pages.
                    rlbtnAddReminder.URL = "Calendar_AddReminders.aspx?TCID=" & NZInt(ViewState("TempCID"))
                    btnClose.Visible = False
                Case 0 'Error
                    DenyAccess(lblErrMsg.Text)
                Case Is < 0 'Read Only
                    PrepForView()
            End Select
            ' Extra details stay hidden until the Appointment Details tab posts back.
            divMoreDetails.Visible = False
        Else
            ' Custom postback targets raised from client script through __doPostBack.
            ' ReloadReminders rebinds the reminder grid; LoadCatMod saves the form and jumps to
            ' the category's own page.
            Select Case Request("__EventTarget")
                Case "ReloadReminders"
                    LoadReminders()
                Case "LoadCatMod"
                    RedirectToModPage()
            End Select
        End If
        ' Runs on every request, postbacks included, so each rendered page restarts the client
        ' RefreshLock timer with the lock duration and the CID query value. Duplicates, follow-ups
        ' and new events never get the timer because their mode isn't Edit.
        If ViewState("EditMode") = EditMode.Edit AndAlso NZInt(ViewState("TempCID"), 0) > 0 Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "FlagAccess", "<script>RefreshLock(" & CtcComms.RecordLockDurationMSecs & ", " & NZInt(Request.QueryString("CID"), 0) & ")</script>")
    End Sub

#Region " Tab Navigation "
    ''' <summary>
    ''' Each tab handler records the chosen tab in hSTabLink, and only Appointment Details shows
    ''' divMoreDetails.
    ''' </summary>
    Private Sub lbnMain_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnMain.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = TabLink.Main
        OverrideLbnClickJS()
    End Sub
    ''' <summary>
    ''' Appointment Details is the only tab that needs server rendering, so it removes the
    ''' client-side overrides. The other tab links then post back, and their handlers hide
    ''' divMoreDetails and put the overrides back.
    ''' </summary>
    Private Sub lbnApptDetails_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnApptDetails.Click
        divMoreDetails.Visible = True
        hSTabLink.Value = TabLink.AppointmentDetails
        RestoreLbnClickJS()
    End Sub
    Private Sub lbnFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnFiles.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = TabLink.Files
        OverrideLbnClickJS()
    End Sub
    Private Sub lbnReg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnReg.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = TabLink.Registration
        OverrideLbnClickJS()
    End Sub
    Private Sub lbnRep_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnRep.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = TabLink.Repeat
        ' Reloaded so that the repeat option texts pick up the current start date through
        ' dteFormat.
        LoadEventRepeat()
        OverrideLbnClickJS()
    End Sub
    Private Sub lbnSec_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnSec.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = TabLink.Security
        OverrideLbnClickJS()
    End Sub
    ''' <summary>
    ''' Makes the tab links switch panes in the browser with toggleTab and return false, which
    ''' cancels their postback. lbnApptDetails gets no override, so it still posts back, and
    ''' toggleTab index 1 is left to it.
    ''' </summary>
    Private Sub OverrideLbnClickJS()
        lbnMain.Attributes("onclick") = "toggleTab(0);return false;"
        lbnFiles.Attributes("onclick") = "toggleTab(2);return false;"
        lbnReg.Attributes("onclick") = "toggleTab(3);return false;"
        lbnRep.Attributes("onclick") = "toggleTab(4);return false;"
        lbnSec.Attributes("onclick") = "toggleTab(5);return false;"
    End Sub
    ''' <summary>
    ''' Removing the attribute gives the link buttons back their normal postback behaviour.
    ''' </summary>
    Private Sub RestoreLbnClickJS()
        lbnMain.Attributes.Remove("onclick")
        lbnFiles.Attributes.Remove("onclick")
        lbnReg.Attributes.Remove("onclick")
        lbnRep.Attributes.Remove("onclick")
        lbnSec.Attributes.Remove("onclick")
    End Sub
#End Region

#Region "Data Handling"
    ''' <summary>
    ''' Chooses the mode from the first query key present, in the order CID, DCID, FCID, TCID, then
    ''' new, and puts a working copy ID into ViewState("TempCID"). For example, ?DCID=42 copies
    ''' record 42 with CheckoutCopyCR and hides the delete and follow-up buttons. A non-positive ID
    ''' in CID, DCID or FCID returns 0 at once. Error text from the CtcComms calls collects in
    ''' lblErrMsg.Text, which Page_Load passes to DenyAccess when 0 comes back.
    ''' </summary>
    Private Function PrepForEdit() As Integer
        Dim ContactID As Integer
        If Len(Request.QueryString("CID")) > 0 Then
            'Request to edit a record
            ContactID = NZInt(Request.QueryString("CID"))

            If ContactID > 0 Then
                ' Only the edit path fills hCID and captures the current start date on the client.
                hCID.Value = CStr(ContactID)
                'Create a shadow copy for edit and store CID for other CIDs
                ViewState("TempCID") = CtcComms.CheckoutCR(ContactID, 5, lblErrMsg.Text)
                ViewState("CID") = ContactID
                ViewState("EditMode") = EditMode.Edit
                hCurrentEventStartDate.Visible = True
                ' A startup script runs after the form's elements exist and copies the displayed
                ' start date into hCurrentEventStartDate.
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "StoreEventStartDate", "<script>document.getElementById('hCurrentEventStartDate').value = GetEventStartDate();</script>")
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                Return 0
            End If
        ElseIf Len(Request.QueryString("DCID")) > 0 Then
            'Request to duplicate a record
            ContactID = NZInt(Request.QueryString("DCID"))

            If ContactID > 0 Then
                'Create a shadow copy for edit and store CID for other CIDs
                ViewState("TempCID") = CtcComms.CheckoutCopyCR(ContactID, 0, lblErrMsg.Text)
                ViewState("CID") = ContactID
                ViewState("EditMode") = EditMode.Duplicate
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                Return 0
            End If
        ElseIf Len(Request.QueryString("FCID")) > 0 Then
            'Request to followup on a record
            ContactID = NZInt(Request.QueryString("FCID"))

            If ContactID > 0 Then
                'Create a shadow copy for edit and store CID for other CIDs
                ViewState("TempCID") = CtcComms.CheckoutCopyCR(ContactID, 0, lblErrMsg.Text)
                ViewState("CID") = ContactID
                ViewState("EditMode") = EditMode.Followup
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                Return 0
            End If
        Else
            ' TCID arrives when a category page redirects back (see RedirectToModPage). The
            ' existing working copy is reused without a new checkout and is treated as Edit.
            If Len(Request.QueryString("TCID")) > 0 Then
                'Load details by TCID
                ViewState("TempCID") = NZInt(Request.QueryString("TCID"))
                ViewState("EditMode") = EditMode.Edit
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            Else
                'Request to add a new record
                Dim NewTempCID As Integer
                ' CheckoutNewCR is given the DefaultEvent key to build the working copy for a new
                ' event.
                NewTempCID = CtcComms.CheckoutNewCR("DefaultEvent", 5, lblErrMsg.Text)
                ViewState("TempCID") = NewTempCID
                ViewState("EditMode") = EditMode.New
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            End If
        End If

        'See if we got a valid temp cid
        If NZInt(ViewState("TempCID")) < 1 Then
            ' A failed checkout falls back to read-only only in Edit mode, which includes TCID.
            ' Failures for new, duplicate and follow-up reach Return 0, and the page denies
            ' access.
            If ViewState("EditMode") = EditMode.Edit Then
                Return -1
            End If
        Else
            'New is set to Default and Dummy Contact ID is a Person Contact Info ID that cannot be deleted.
            'Remove any attendees and just add yourself as attendee.
            LoadContactMainData()

            'Load Temp Reminders
            LoadReminders()

            'Load temp data into more details
            LoadMoreDetails()

            'load registery
            LoadRegisteredEvent()

            ' Order matters here. LoadContactMainData fills txtSubject, dtStart and qafAdd.InfoID,
            ' which LoadReminders, LoadMoreDetails and this repeat loader then read.
            LoadEventRepeat()

            'Load temp data into security
            LoadSecurity()
            ' A positive result tells Page_Load that the page is editable, and the same value
            ' becomes the TCID in the reminder popup URL.
            Return NZInt(ViewState("TempCID"))
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Shows the stored record named by the CID query value read-only, without a working copy.
    ''' DenyEdit runs first because the grids check column visibility and lockSecurity while
    ''' binding, and rteComments must be hidden before the details section chooses the iframe.
    ''' </summary>
    Private Sub PrepForView()
        lblErrMsg.Text = ""
        'Block Edit
        DenyEdit()

        'Load ContactMain data
        If Not LoadViewContactMainData() Then
            ' A record that can't be read closes the window through DenyAccess and skips the
            ' remaining loaders.
            DenyAccess(lblErrMsg.Text)
            Return
        End If

        'Load Temp Reminders
        LoadViewReminders()

        'Load temp data into more details
        LoadViewMoreDetails()

        'Load temp data into security
        LoadViewSecurity()

        'load registery
        LoadRegisteredEvent()

        ' Registration and repeat settings come from ViewState("CID") when it is set, otherwise
        ' from the CID query value.
        LoadEventRepeat()

        'Check lock status
        CtcComms.CheckLock(NZInt(Request.QueryString("CID")), 0, lblErrMsg.Text)
    End Sub

    ''' <summary>
    ''' Returns False when the stored record can't be read, so that PrepForView can deny access;
    ''' attendees are loaded only after the fields succeed.
    ''' </summary>
    Private Function LoadViewContactMainData() As Boolean
        If Not LoadViewDataIntoFields() Then Return False
        LoadViewAttendees()
        Return True
    End Function
    ''' <summary>
    ''' Reads the stored record for the CID query value into the form. With IgnoreDates the dates
    ''' become today at midnight and 00:30 instead of the stored ones.
    ''' </summary>
    Private Function LoadViewDataIntoFields(Optional ByVal IgnoreDates As Boolean = False) As Boolean
        Dim dt As DataTable = Nothing
        Dim ContactID As Integer

        ContactID = NZInt(Request.QueryString("CID"))

        ' GetCR must report a positive result and fill dt; only row 0 is used.
        If CtcComms.GetCR(ContactID, dt, lblErrMsg.Text) > 0 AndAlso Not dt Is Nothing Then
            txtSubject.Text = NZStr(dt.Rows(0).Item("Subject"))
            dtStart.SelectedDate = IIf(IgnoreDates, Today, NZDate(dt.Rows(0).Item("TargetDate")))
            dtEnd.SelectedDate = IIf(IgnoreDates, DateAdd(DateInterval.Minute, 30, Today), NZDate(dt.Rows(0).Item("EndDate")))
            AssignDDLValue(NZStr(dt.Rows(0).Item("Category")), iddlCategory, True, NZStr(dt.Rows(0).Item("Category")))
            ' Message holds three fields joined by '•' (remarks, description, TransCnt). The save
            ' paths strip '•' from each field, so the split stays aligned. A message with no
            ' separator fills only remarks and clears the other two.
            Dim arrTemp() As String = NZStr(dt.Rows(0).Item("Message")).Split("•")
            txtRemarks.Text = arrTemp(0)
            If UBound(arrTemp) >= 1 Then txtDescription.Text = arrTemp(1) Else txtDescription.Text = ""
            If UBound(arrTemp) >= 2 Then txtTransCnt.Text = arrTemp(2) Else txtTransCnt.Text = ""
            txtProjectPicker.ProjectID = NZStr(dt.Rows(0).Item("ProjectID"))
            qafAdd.InfoID = NZInt(dt.Rows(0).Item("InfoID"), -1)
            ' An InfoID of 0 or null becomes -1, which LoadFiles treats as "no files" and skips.
            If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1 'Do this for backward compatibility sake
            LoadFiles(qafAdd.InfoID)
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Binds the stored record's contacts. If GetCRCtcInfo leaves dt as Nothing, the grid keeps its
    ''' earlier content.
    ''' </summary>
    Private Sub LoadViewAttendees()
        Dim dt As DataTable = Nothing
        Dim ContactID As Integer = NZInt(Request.QueryString("CID"))

        CtcComms.GetCRCtcInfo(ContactID, dt)

        If Not dt Is Nothing Then
            dgRecipients.DataSource = dt
            dgRecipients.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Binds the reminder rows of the stored record; the grid is hidden when nothing was bound.
    ''' </summary>
    Private Sub LoadViewReminders()
        Dim dt As DataTable = Nothing
        Dim ContactID As Integer

        ContactID = NZInt(Request.QueryString("CID"))

        CtcComms.GetCRsForParentCR(ContactID, dt)

        If Not dt Is Nothing Then
            dgReminders.DataSource = dt
            dgReminders.DataBind()
        End If
        dgReminders.Visible = dgReminders.Items.Count > 0
    End Sub
    ''' <summary>
    ''' In read-only mode, event.txt of the record's InfoID is shown through FileAccess.aspx in an
    ''' iframe instead of the editor.
    ''' </summary>
    Private Sub LoadViewMoreDetails()
        'Set up the right src in iFrame
        ifrOpenFile.Attributes("src") = CtcComms.GetAbsPath & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
    End Sub
    Private Sub LoadViewSecurity()
        Dim dt As DataTable = Nothing
        Dim ContactID As Integer

        ContactID = NZInt(Request.QueryString("CID"))

        ' Binds only when GetSecurity reports rows; otherwise dgSecurity stays as it was.
        If CtcComms.GetSecurity(ContactID, dt, True) > 0 Then
            dgSecurity.DataSource = dt
            dgSecurity.DataBind()
        End If
    End Sub

#Region " ContactMain Data Handling "
    ''' <summary>
    ''' Fills the form from the working copy according to the mode. Edit and Duplicate copy the
    ''' stored dates as they are, Followup shifts them forward, and New seeds attendees and default
    ''' values before the attendees are bound.
    ''' </summary>
    Private Sub LoadContactMainData()
        'Load Data
        Select Case CInt(ViewState("EditMode"))
            Case EditMode.Edit, EditMode.Duplicate
                LoadDataIntoFields()

                'Load attendee data
                LoadAttendees()
            Case EditMode.Followup
                LoadDataIntoFields(True)

                'Load attendee data
                LoadAttendees()
            Case EditMode.New
                'Add the Project ID and add attendees from the project
                ViewState("ProjectID") = NZStr(Request.QueryString("PJID"))
                If Len(ViewState("ProjectID")) > 0 Then
                    txtProjectPicker.ProjectID = ViewState("ProjectID")

                    'Add accepted + requested project members
                    CtcComms.AddAttendees(NZInt(ViewState("TempCID")), iProject.iProject.GetProjectRoles2(txtProjectPicker.ProjectID, "draraVel", lblErrMsg.Text), lblErrMsg.Text)
                Else
                    ' Without a project, the attendee is the RID query value when it is positive,
                    ' otherwise the current user's person role.
                    CtcComms.AddAttendee(NZInt(ViewState("TempCID")), IIf(NZInt(Request.QueryString("RID"), 0) > 0, NZInt(Request.QueryString("RID"), 0), draraVel.GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson)), lblErrMsg.Text)
                End If

                'Load default fields
                LoadDefaultIntoFields()

                'Load attendee data
                LoadAttendees()
        End Select
    End Sub
    ''' <summary>
    ''' Copies the working copy's stored values into the form. AfterEndDate, used for follow-ups,
    ''' moves start and end forward by a step taken from the intvl query value. If intvl matches no
    ''' DayInterval member, DateDifference stays 0 and neither date control is set here.
    ''' </summary>
    Private Sub LoadDataIntoFields(Optional ByVal AfterEndDate As Boolean = False)
        Dim arrTemp() As String
        Dim dt As DataTable = Nothing
        Dim TempCID As Integer

        TempCID = NZInt(ViewState("TempCID"))

        If CtcComms.TempGetCR(TempCID, dt, lblErrMsg.Text) > 0 AndAlso Not dt Is Nothing Then
            txtSubject.Text = NZStr(dt.Rows(0).Item("Subject"))
            'New code after EventEndDate>EventStartDate
            If AfterEndDate Then
                'Retrieve all the value
                Dim StartDate = NZDate(dt.Rows(0).Item("TargetDate"))
                Dim EndDate As Date = NZDate(dt.Rows(0).Item("EndDate"))
                Dim Interval = NZInt(Request.QueryString("intvl"))
                Dim DateDifference As Integer
                'Calculate the difference between start and end date
                If Format(StartDate, "dd MMM yyyy") = Format(EndDate, "dd MMM yyyy") Then
                    Select Case Interval
                        Case DayInterval.Daily, DayInterval.Weekly
                            DateDifference = Interval
                        Case DayInterval.Monthly, DayInterval.Quadarly, DayInterval.Yearly
                            DateDifference = 1
                        Case DayInterval.Bimonthly, DayInterval.SemiAnnually
                            DateDifference = 2
                    End Select
                Else
                    Select Case Interval
                        Case DayInterval.Daily
                            ' Counts calendar days from the start date to the end date plus
                            ' Interval. For a start of 3 Mar 10:00 and an end of 5 Mar 11:00 this
                            ' gives 2 + Interval, so the copy starts Interval days after the old
                            ' end date.
                            DateDifference = DateDiff(DateInterval.Day, NZDate(Format(StartDate, "dd MMM yyyy")), DateAdd(DateInterval.Day, Interval, EndDate))
                        Case DayInterval.Weekly
                            ' Rounds the day span down to a multiple of Interval and adds one more
                            ' Interval. A 9-day span with an Interval of 7 gives 9 \ 7 * 7 + 7 =
                            ' 14.
                            DateDifference = DateDiff(DateInterval.Day, StartDate, EndDate) \ Interval * Interval + Interval
                        Case DayInterval.Monthly
                            ' Counts months from the start date to one month past the end. A start
                            ' of 30 Jan and an end of 2 Mar give Jan to Apr = 3, so the copy
                            ' starts 30 Apr.
                            DateDifference = DateDiff(DateInterval.Month, NZDate(Format(StartDate, "dd MMM yyyy")), DateAdd(DateInterval.Month, 1, EndDate))
                        Case DayInterval.Bimonthly
                            ' The month span is rounded down to an even number and raised by 2: a
                            ' span of 3 gives 3 \ 2 * 2 + 2 = 4 months.
                            DateDifference = DateDiff(DateInterval.Month, StartDate, EndDate) \ 2 * 2 + 2
                        Case DayInterval.Quadarly
                            ' Same scheme as Monthly, counted in quarters from the start to one
                            ' quarter past the end.
                            DateDifference = DateDiff(DateInterval.Quarter, NZDate(Format(StartDate, "dd MMM yyyy")), DateAdd(DateInterval.Quarter, 1, EndDate))
                        Case DayInterval.SemiAnnually
                            ' The quarter span is handled like Bimonthly, giving an even number of
                            ' quarters that the Select below adds as quarters.
                            DateDifference = DateDiff(DateInterval.Quarter, StartDate, EndDate) \ 2 * 2 + 2
                        Case DayInterval.Yearly
                            ' Same scheme as Monthly, counted in years from the start to one year
                            ' past the end.
                            DateDifference = DateDiff(DateInterval.Year, NZDate(Format(StartDate, "dd MMM yyyy")), DateAdd(DateInterval.Year, 1, EndDate))
                    End Select
                End If
                ' Both ends move by the same amount in the unit matching the interval, so the
                ' event keeps its length, apart from differences in month length.
                Select Case Interval
                    Case DayInterval.Daily, DayInterval.Weekly

                        dtStart.SelectedDate = DateAdd(DateInterval.Day, DateDifference, StartDate)
                        dtEnd.SelectedDate = DateAdd(DateInterval.Day, DateDifference, EndDate)

                    Case DayInterval.Monthly, DayInterval.Bimonthly
                        dtStart.SelectedDate = DateAdd(DateInterval.Month, DateDifference, StartDate)
                        dtEnd.SelectedDate = DateAdd(DateInterval.Month, DateDifference, EndDate)


                    Case DayInterval.Quadarly, DayInterval.SemiAnnually
                        dtStart.SelectedDate = DateAdd(DateInterval.Quarter, DateDifference, StartDate)
                        dtEnd.SelectedDate = DateAdd(DateInterval.Quarter, DateDifference, EndDate)


                    Case DayInterval.Yearly
                        dtStart.SelectedDate = DateAdd(DateInterval.Year, DateDifference, StartDate)
                        dtEnd.SelectedDate = DateAdd(DateInterval.Year, DateDifference, EndDate)

                End Select
            Else
                'Original
                dtStart.SelectedDate = NZDate(dt.Rows(0).Item("TargetDate"))
                dtEnd.SelectedDate = NZDate(dt.Rows(0).Item("EndDate"))
            End If

            ' The category is selected by its stored value in the dropdown filled by
            ' LoadCategories, which must have run first.
            AssignDDLValue(NZStr(dt.Rows(0).Item("Category")), iddlCategory, True, NZStr(dt.Rows(0).Item("Category")))
            ' Same '•' layout as in LoadViewDataIntoFields.
            arrTemp = NZStr(dt.Rows(0).Item("Message")).Split("•")
            txtRemarks.Text = arrTemp(0)
            If UBound(arrTemp) >= 1 Then txtDescription.Text = arrTemp(1) Else txtDescription.Text = ""
            If UBound(arrTemp) >= 2 Then txtTransCnt.Text = arrTemp(2) Else txtTransCnt.Text = ""
            txtProjectPicker.ProjectID = NZStr(dt.Rows(0).Item("ProjectID"))
            qafAdd.InfoID = NZInt(dt.Rows(0).Item("InfoID"), -1)
            If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1 'Do this for backward compatibility sake
            ' Files are loaded only after InfoID is settled, because LoadFiles skips a negative
            ' InfoID.
            LoadFiles(qafAdd.InfoID)
        End If
    End Sub
    ''' <summary>
    ''' Defaults for a new event: the start is the Date query value when it parses, otherwise the
    ''' next half-hour mark after now, and the end is 30 minutes after the start.
    ''' </summary>
    Private Sub LoadDefaultIntoFields()
        txtSubject.Text = ""
        ' Negation binds before Mod. At 10:07 the offset is -7 Mod 30 + 30 = 23 minutes, giving
        ' 10:30. At 10:37 it is 23 again, giving 11:00, and at exactly 10:30 it is 30, also giving
        ' 11:00. Seconds are kept.
        Dim DefaultDate As Date = DateAdd(DateInterval.Minute, -Minute(Now()) Mod 30 + 30, Now)
        dtStart.SelectedDate = NZDate(Request.QueryString("Date"), DefaultDate)
        dtEnd.SelectedDate = DateAdd(DateInterval.Minute, 30, NZDate(dtStart.SelectedDate, DefaultDate))
        txtRemarks.Text = ""
        txtDescription.Text = ""
        txtTransCnt.Text = ""
    End Sub

    ''' <summary>
    ''' Binds the working copy's attendees; each rebind also rebuilds txtRecipient through
    ''' dgRecipients_ItemDataBound.
    ''' </summary>
    Private Sub LoadAttendees()
        Dim dt As DataTable = Nothing
        Dim TempCID As Integer = NZInt(ViewState("TempCID"))

        CtcComms.TempGetCRCtcInfo(TempCID, dt)

        If Not dt Is Nothing Then
            dgRecipients.DataSource = dt
            dgRecipients.DataBind()
        End If
    End Sub

#End Region

#Region " Reminders Handling "

    '   - Reminder (.FromDueDate & .StartDelive)
    '       Seems Reminder and attendee works like a linked list. Like Menu and Menu item
    '       Hold a DT for reminders
    '       Populate list off here
    Private Sub LoadRemindInterval()
        Dim dt As DataTable
        Dim SQL As String
        Dim Interval As String = String.Empty
        Dim dr As DataRow

        ' Builds the unit list only once per page life and caches it in ViewState as 'key=value'
        ' pairs joined by '|'. Rows come sorted by numeric Description, largest first, and
        ' LoadReminders relies on that order to pick the largest unit that divides evenly.
        If ViewState("RemindUnits") Is Nothing And ViewState("RemindMin") Is Nothing Then
            'Find out the interval first
            SQL = "SELECT LookupKey+'='+Description AS Interval FROM tblCtcLookup WHERE LookupCat = 'RemindUnits' ORDER BY CAST(Description AS INTEGER) DESC"
            dt = New DataTable
            ExecSQLDR(SQL, dt)
            For Each dr In dt.Rows
                Interval &= "|" & dr.Item("Interval")
            Next
            ' Mid drops the '|' that was added before the first pair.
            ViewState("RemindUnits") = Mid(Interval, 2)
        End If
    End Sub

    ''' <summary>
    ''' Reverses SetReminders for pending reminders of this working copy that are still in the
    ''' future: it clears TargetDate and puts the ':Subject: on :Date:' placeholder back into
    ''' Message. The Replace matches only when Subject and StartDateTime equal the values
    ''' SetReminders used, formatted with the same pattern.
    ''' </summary>
    Private Function ResetReminders(ByVal TempCID As Integer, ByVal Subject As String, ByVal StartDateTime As Date) As Integer
        Dim SQL As String

        'Remove all reminder date
        SQL = "UPDATE tblCtcTempContact SET TargetDate = NULL, Message = Replace(Message," & _
                SQLQuotes(Subject & " on " & Format(StartDateTime, "dddd, MMMM d, yyyy h:mm:ss tt"), DBType.DBStringN) & "," & _
                SQLQuotes(":Subject: on :Date:", DBType.DBStringN) & _
              ") WHERE OTempCID = " & TempCID & " AND OStatus = " & SQLQuotes(CtcComms.EventPendingKey, DBType.DBStringN) & _
               " AND CHARINDEX('|',Misc) > 0 AND TargetDate > GetDate()"

        Return ExecSQLNonQuery(SQL)
    End Function
    ''' <summary>
    ''' Gives each pending reminder with a cleared TargetDate a date. The minutes after '|' in Misc
    ''' (0 if not numeric) are subtracted from the start, and the Message placeholder is filled with
    ''' the subject and formatted start. The reminder is cancelled when the start is not in the
    ''' future. Example: Misc 'x|15' with a 10:00 start gives a TargetDate of 09:45. Rows that
    ''' already have a date are skipped, which is why ResetReminders runs when the reminders are
    ''' loaded.
    ''' </summary>
    Private Function SetReminders(ByVal TempCID As Integer, ByVal Subject As String, ByVal StartDateTime As Date) As Integer
        Dim SQL As String

        'Set all reminders to be X mins before the start

        SQL = "UPDATE tblCtcTempContact " & _
                "SET TargetDate = DATEADD(mi,-CASE WHEN ISNUMERIC(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc))) = 1 THEN CAST(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc)) AS INTEGER) ELSE 0 END," & SQLQuotes(StartDateTime, DBType.DBDateTime) & "), " & _
                "Message = Replace(Message," & SQLQuotes(":Subject: on :Date:", DBType.DBStringN) & "," & SQLQuotes(Subject & " on " & Format(StartDateTime, "dddd, MMMM d, yyyy h:mm:ss tt"), DBType.DBStringN) & "), " & _
                "OStatus = CASE WHEN " & SQLQuotes(StartDateTime, DBType.DBDateTime) & " > GETDATE() THEN OStatus ELSE " & SQLQuotes(CtcComms.EventCancelledKey, DBType.DBStringN) & " END " & _
                "WHERE OTempCID = " & TempCID & " AND OStatus = " & SQLQuotes(CtcComms.EventPendingKey, DBType.DBStringN) & " AND CHARINDEX('|',Misc) > 0 AND TargetDate IS NULL"

        Return ExecSQLNonQuery(SQL)
    End Function
    ''' <summary>
    ''' Reloads the working copy's reminders. Their dates are reset first so that SetReminders can
    ''' date them again on save. Each Misc is then shown without its '|minutes' part, and a readable
    ''' Interval column is added.
    ''' </summary>
    Private Sub LoadReminders()
        Dim dt As DataTable = Nothing
        Dim TempCID As Integer

        LoadRemindInterval()

        TempCID = NZInt(ViewState("TempCID"))
        'Use "X" as status to return all status
        CtcComms.TempGetCRsForParentCR(TempCID, dt, , "X")

        If Not dt Is Nothing Then
            Dim Interval As Integer
            Dim arrTemp(), arrTemp2() As String
            Dim dr As DataRow

            ' Uses the subject and start currently in the form, so it must run after the main
            ' fields are loaded.
            ResetReminders(NZInt(ViewState("TempCID")), txtSubject.Text, NZDate(dtStart.SelectedDate))

            ' Display-only column; the AcceptChanges below keeps the edits from being marked as
            ' pending.
            dt.Columns.Add("Interval")

            For Each dr In dt.Rows
                dr.BeginEdit()
                ' Misc has the form 'text|minutes', and the grid shows only the text.
                arrTemp = Split(NZStr(dr("Misc")), "|")
                dr("Misc") = arrTemp(0)
                If arrTemp.Length > 1 Then
                    Interval = arrTemp(1)
                    If ViewState("RemindUnits") Is Nothing = False Then
                        For Each strTemp As String In Split(ViewState("RemindUnits"), "|")
                            arrTemp2 = Split(strTemp, "=")
                            If arrTemp2.Length = 2 Then
                                ' Units are tried largest first, and the first one that divides
                                ' evenly wins. With units A=1440|B=60|C=1, 120 minutes gives '2 B'
                                ' and 90 minutes gives '90 C'.
                                If (Interval Mod NZInt(arrTemp2(1))) = 0 Then
                                    dr("Interval") = Interval / NZInt(arrTemp2(1)) & " " & arrTemp2(0)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                End If
                dr.EndEdit()
            Next
            dt.AcceptChanges()

            dgReminders.DataSource = dt
            dgReminders.DataBind()
        End If
        ' The grid is hidden when no reminders were bound.
        dgReminders.Visible = dgReminders.Items.Count > 0
    End Sub
#End Region

#Region "More Details Data Handling"
    ''' <summary>
    ''' When the editor is visible, makes sure the event has a nugget and an event.txt file, loading
    ''' or creating them, so that SaveMoreDetails later has a target. Otherwise the iframe shows
    ''' event.txt.
    ''' </summary>
    Private Sub LoadMoreDetails()
        If rteComments.Visible Then
            'If QuickAttach is not already added, then there must not be any comments (cos if user add file in comments, its acutally attached to through the RTE) 
            ifrOpenFile.Visible = False

            If qafAdd.InfoID < 1 Then
                'Create a Nugget for the events if its not created during upload
                If rteComments.NewNugget(lblErrMsg.Text) > 0 Then
                    ' Stored on qafAdd so that the new InfoID is written back with the event on
                    ' save.
                    qafAdd.InfoID = rteComments.InfoID
                End If
            Else
                'Load existing comments
                If Not rteComments.LoadNugget(qafAdd.InfoID, lblErrMsg.Text) Then Exit Sub
            End If
            'Search for or create if not exist
            If KBAPI.SearchForSpecificFilenameInNugget(qafAdd.InfoID, "event.txt", lblErrMsg.Text) > 0 Then
                ' An existing event.txt is loaded into the editor.
                rteComments.LoadFile("event.txt", lblErrMsg.Text, False)
            Else
                'Create file with default template
                rteComments.SaveFileAsNew("event.txt", lblErrMsg.Text)
            End If
        Else
            'If add file is selected, then they are using the QuickAttach file
            ifrOpenFile.Attributes("src") = CtcComms.GetAbsPath & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
        End If

    End Sub
#End Region

#End Region

#Region "Categories"
    ''' <summary>
    ''' Binds the event-scope categories and builds two lists indexed like the dropdown, whose item
    ''' 0 is the blank inserted last. One is a JavaScript CatURLs array flagging which categories
    ''' have their own page; the other is ViewState("CatURLs"), holding those absolute URLs between
    ''' '|' separators.
    ''' </summary>
    Private Sub LoadCategories()
        'add support for iStore, reading and storing RelativeURL
        Dim URLs As String = String.Empty
        Dim dt As DataTable = Nothing

        CtcComms.GetCategoriesForScope("E", dt)

        If Not dt Is Nothing Then
            ' Starts with '|' so that splitting gives an empty element 0 for the blank dropdown
            ' item. Example: category A with URL /a and category B with none give '|<abs>/a||',
            ' which splits into '', '<abs>/a', '', ''.
            ViewState("CatURLs") = "|"
            For iindex As Int16 = 0 To dt.Rows.Count - 1
                Dim URL As String = NZStr(dt.Rows(iindex).Item("RelativeURL"))
                If Len(Trim(URL)) > 0 Then
                    URLs &= ",'1'"
                    ViewState("CatURLs") &= CtcComms.GetAbsPath & Replace(URL, "'", "\'") & "|"
                Else
                    URLs &= ",''"
                    ViewState("CatURLs") &= "|"
                End If
            Next
            ' The leading '' entry lines the array up with the blank item; A and B above give
            ' ['','1',''].
            litCatURLS.Text = "<script>var CatURLs = [''" & URLs & "]</script>"

            iddlCategory.DataSource = dt
            iddlCategory.DataTextField = "Category"
            iddlCategory.DataValueField = "CategoryID"
            iddlCategory.DataBind()
            ' The blank first item is added after binding, which moves every category to index
            ' row+1, matching the lists above.
            iddlCategory.Items.Insert(0, New ListItem(""))
        End If
    End Sub
#End Region

#Region "Security"
    ''' <summary>
    ''' Binds the working copy's security rows; dgSecurity_ItemDataBound applies lockSecurity to
    ''' each picker.
    ''' </summary>
    Private Sub LoadSecurity()
        Dim dt As DataTable = Nothing
        Dim TempCID As Integer

        TempCID = NZInt(ViewState("TempCID"))

        If CtcComms.GetTempSecurity(TempCID, dt, True) > 0 Then
            dgSecurity.DataSource = dt
            dgSecurity.DataBind()
        End If
    End Sub
#End Region

#Region "File Functions"
    ''' <summary>
    ''' Lists the files in nugget InfoID, filtered by rdolstFileFilter. Images and Documents pass
    ''' extension lists, Attachments passes none, and any other choice includes attachments. A
    ''' negative InfoID returns without touching the grid.
    ''' </summary>
    Private Sub LoadFiles(ByVal InfoID As Integer)
        If InfoID < 0 Then Exit Sub
        Dim dt As DataTable = Nothing
        Dim strFiltertype As String = String.Empty
        Dim blnAddAttachments As Boolean

        Select Case rdolstFileFilter.SelectedValue
            Case "Attachments"
                blnAddAttachments = False 'only nugget graphics
            Case "Images"
                blnAddAttachments = False
                strFiltertype = "jpg,gif,png,jpeg,bmp"
            Case "Documents"
                blnAddAttachments = False
                strFiltertype = "doc,txt,pdf,htm,html"
            Case Else
                'all
                blnAddAttachments = True
        End Select

        KBAPI.GetNuggetFilesDT(InfoID, dt, blnAddAttachments, strFiltertype, lblErrMsg.Text)

        If Not dt Is Nothing Then
            dgFiles.DataSource = dt
            dgFiles.DataBind()
        End If

        ' When nothing is bound, the no-attachments label shows instead.
        dgFiles.Visible = dgFiles.Items.Count > 0
        lblNoAttachments.Visible = Not dgFiles.Visible
    End Sub

#End Region

#Region "Command Buttons"
    ''' <summary>
    ''' Saves the form, security and details into the working copy first. The category page works on
    ''' that copy and redirects back with TCID, and PrepForEdit then reloads the form from it.
    ''' </summary>
    Private Sub RedirectToModPage()
        Dim TempCID As Integer = NZInt(ViewState("TempCID"))
        Dim arrTemp() As String

        'Copy form data to Temp Table
        CtcComms.TempUpdEventR(TempCID, txtSubject.Text, LTrim(RTrim(Replace(txtRemarks.Text, "•", ""))) & "•" & LTrim(RTrim(Replace(txtDescription.Text, "•", ""))) & "•" & LTrim(RTrim(Replace(txtTransCnt.Text, "•", ""))), dtStart.SelectedDate,
                               dtEnd.SelectedDate, iddlCategory.SelectedValue, txtProjectPicker.ProjectID, IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing), qafAdd.InfoID, lblErrMsg.Text)

        'Update any changes from More Details
        SaveSecurity()
        SaveMoreDetails()

        arrTemp = Split(NZStr(ViewState("CatURLs")), "|")
        ' SelectedIndex lines up with the CatURLs split (see LoadCategories). The current query
        ' string is kept and TCID is appended.
        If arrTemp.Length > iddlCategory.SelectedIndex Then
            Response.Redirect(arrTemp(iddlCategory.SelectedIndex) & "?" & Request.ServerVariables("QUERY_STRING") & "&TCID=" & TempCID)
        End If
    End Sub

    ''' <summary>
    ''' Writes each security row's picker text to the working copy; DataKeys gives the target InfoID
    ''' for the row at the same index.
    ''' </summary>
    Private Sub SaveSecurity()
        Dim iTempIdx As Integer, TargetInfoID As Integer
        Dim TempCID As Integer = NZInt(ViewState("TempCID"))

        For iTempIdx = 0 To dgSecurity.Items.Count - 1
            TargetInfoID = NZInt(dgSecurity.DataKeys(iTempIdx))
            With CType(dgSecurity.Items(iTempIdx).FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox)
                CtcComms.TempSecurityUpdate(TempCID, TargetInfoID, .Text, lblErrMsg.Text)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Overwrites event.txt with the editor content and relies on LoadMoreDetails having set up the
    ''' nugget.
    ''' </summary>
    Private Sub SaveMoreDetails()
        rteComments.SaveFileOverwrite("event.txt", lblErrMsg.Text)
    End Sub

    ''' <summary>
    ''' File deletions are only queued. IDs are appended as 'id|' to ViewState("DelFileIDs"), the
    ''' rows are hidden on binding, and CommitFileChanges deletes the files on save. Zero and
    ''' negative IDs are ignored.
    ''' </summary>
    Private Sub UpdateDelFilesList(ByVal FileID As Integer)
        If FileID > 0 Then
            ViewState("DelFileIDs") &= FileID & "|"
        End If
    End Sub
    ''' <summary>
    ''' Uploads are stored at once, so their IDs go to ViewState("AddedFileIDs") for
    ''' DiscardFileChanges to remove if the edit is cancelled.
    ''' </summary>
    Private Sub UpdateAddedFilesList(ByVal FileID As Integer)
        If FileID > 0 Then
            ViewState("AddedFileIDs") &= FileID & "|"
        End If
    End Sub
    ''' <summary>
    ''' Called on cancel to remove the files uploaded during this edit.
    ''' </summary>
    Private Sub DiscardFileChanges()
        Dim arrTemp() As String = Split(NZStr(ViewState("AddedFileIDs")), "|")
        Dim iTempIdx As Integer

        'Remove all added files and make all changes null
        For iTempIdx = 0 To arrTemp.Length - 1
            KBAPI.DelNuggetFile(qafAdd.InfoID, NZInt(arrTemp(iTempIdx)), lblErrMsg.Text)
        Next
    End Sub

    ''' <summary>
    ''' Called only after a successful check-in.
    ''' </summary>
    Private Sub CommitFileChanges()
        Dim arrTemp() As String = Split(NZStr(ViewState("DelFileIDs")), "|")
        Dim iTempIdx As Integer

        'Remove all files marked for deletion
        For iTempIdx = 0 To arrTemp.Length - 1
            KBAPI.DelNuggetFile(qafAdd.InfoID, NZInt(arrTemp(iTempIdx)), lblErrMsg.Text)
        Next
    End Sub

    ''' <summary>
    ''' Return Nothing in a Boolean function yields False, so each failed rule stops the save with
    ''' its own message. The rules are at least one attendee row and a start no later than the end.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        'Condition check 
        '   1. At least one attendee
        If dgRecipients.Items.Count < 1 Then
            lblErrMsg.Text = "An event needs at least one attendee<BR>"
            Return Nothing
        End If
        '   2. Start date & time must be < end Date & time
        If dtStart.SelectedDate > dtEnd.SelectedDate Then
            lblErrMsg.Text = "The start date needs to be earlier than the end date<BR>"
            Return Nothing
        End If
        ' The valid dates are compared only when at least one is set. A comparison with an empty
        ' nullable date gives Nothing, which If treats as False, so only two set dates can fail
        ' this check.
        If Not dtValidFrom.IsEmpty Or Not dtValidUntil.IsEmpty Then
            If dtValidFrom.SelectedDate > dtValidUntil.SelectedDate Then
                lblErrMsg.Text = "The valid from date needs to be earlier than the valid until date<BR>"
                Return Nothing
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Hides or disables every section and command, then shows Msg in an alert and closes the
    ''' window from the client.
    ''' </summary>
    Private Sub DenyAccess(ByVal Msg As String)
        btnCancel.Enabled = False
        btnSaveDetails.Enabled = False
        btnDeleteEvent.Enabled = False
        divEventDetails.Visible = False
        divEventFiles.Visible = False
        divEventSec.Visible = False
        divMoreDetails.Visible = False

        lbnApptDetails.Visible = False
        lbnFiles.Visible = False
        lbnMain.Visible = False
        lbnSec.Visible = False

        divCmdBtns.Visible = False
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "GoAway", "<script>alert('" & Msg & "');self.close()</script>")
    End Sub
    ''' <summary>
    ''' Read-only setup for PrepForView: disables the inputs, hides the add controls and command
    ''' columns, swaps the comment editor for the iframe and sets lockSecurity.
    ''' </summary>
    Private Sub DenyEdit()
        divCmdBtns.Visible = False
        txtSubject.ReadOnly = True
        dtStart.Enabled = False
        dtEnd.Enabled = False
        dtValidFrom.Enabled = False
        dtValidUntil.Enabled = False
        txtRemarks.ReadOnly = True
        txtDescription.ReadOnly = True
        txtTransCnt.ReadOnly = True
        iddlCategory.Enabled = False
        txtProjectPicker.Enabled = False

        litAddAttendee.Visible = False
        txtNewRecipient.Visible = False
        dgRecipients.Columns.Item(iColAttdCmd).Visible = False

        rlbtnAddReminder.Visible = False
        dgReminders.Columns.Item(iColRmdrCmd).Visible = False

        qafAdd.Visible = False
        dgFiles.Columns.Item(iColFileDel).Visible = False
        dgFiles.Columns.Item(iColFileUpd).Visible = False

        rteComments.Visible = False
        ifrOpenFile.Visible = True

        lockSecurity = True
    End Sub

    ''' <summary>
    ''' Closes only if the working copy was deleted; otherwise the window stays open and shows the
    ''' error.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        If CtcComms.TempDelCR(NZInt(ViewState("TempCID")), 5, lblErrMsg.Text) Then
            DiscardFileChanges()
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>self.close()</script>")
        End If
    End Sub

    Private Sub btnFollowUp_Click(sender As Object, e As EventArgs) Handles btnFollowUp.Click
        ' Passes the stored CID and the chosen follow-up interval to the client FollowUp function.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloneMe", "<script>FollowUp('" & ViewState("CID") & "','" & NZInt(rdolstFollowupInterval.SelectedValue) & "');</script>")
    End Sub

    ''' <summary>
    ''' Keeps each date but replaces its time with the configured full-day start or end time, by
    ''' rebuilding a date string.
    ''' </summary>
    Private Sub lnkAllDay_Click(sender As Object, e As EventArgs) Handles lnkAllDay.Click
        dtStart.SelectedDate = Format(dtStart.SelectedDate, "d MMM yyyy") & " " & Format(CtcComms.FullDayStartTime, "HH:mm")
        dtEnd.SelectedDate = Format(dtEnd.SelectedDate, "d MMM yyyy") & " " & Format(CtcComms.FullDayEndTime, "HH:mm")
    End Sub

    ''' <summary>
    ''' Save sequence. Reminders are dated, the form is written to the working copy, security and
    ''' details are saved, then CheckinCR returns the real contact ID. Only with that ID are the
    ''' queued file deletions applied, registration and repeat stored, and the schedule
    ''' post-processing run, with the project email sent if configured. The opener is then told to
    ''' reload and the window closes.
    ''' </summary>
    Private Sub btnSaveDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDetails.Click
        If Not ValidatePage() Then Exit Sub
        'Copy form data to Temp Table
        Dim sAttendees As String
        Dim TempCID As Integer = NZInt(ViewState("TempCID"))

        lblErrMsg.Text = dtStart.SelectedDate & " " & dtEnd.SelectedDate

        ' Dates the reminders from the start now in the form; the rows were reset when the
        ' reminders were loaded.
        If dgReminders.Items.Count > 0 Then
            SetReminders(TempCID, txtSubject.Text, NZDate(dtStart.SelectedDate))
        End If

        ' Remarks, description and TransCnt are trimmed, stripped of '•' and joined by '•', the
        ' layout that LoadDataIntoFields splits.
        sAttendees = LTrim(RTrim(Replace(txtRemarks.Text, "•", "")))
        sAttendees &= "•" & LTrim(RTrim(Replace(txtDescription.Text, "•", "")))
        sAttendees &= "•" & LTrim(RTrim(Replace(txtTransCnt.Text, "•", "")))
        Dim TempContactID As Integer
        ' The Job query value is passed only when a project is chosen.
        If CtcComms.TempUpdEventR(TempCID, txtSubject.Text, sAttendees, dtStart.SelectedDate,
                               dtEnd.SelectedDate, iddlCategory.SelectedValue, txtProjectPicker.ProjectID, IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing), qafAdd.InfoID, lblErrMsg.Text) Then
            'Update any changes from More Details
            SaveSecurity()
            SaveMoreDetails()

            TempContactID = CtcComms.CheckinCR(TempCID, lblErrMsg.Text)
            ' A non-positive result means the check-in failed; the page stays open and nothing
            ' further is applied.
            If TempContactID > 0 Then
                CommitFileChanges()
                RegisterEvent(TempContactID)
                RepeatEvent(TempContactID)

                'To refresh schedule planner after save and close the detail window
                ExecSQLNonQuery("EXEC dbo.spCtc_Calendar_PostAddUpdDel " & TempContactID)

                If Len(txtProjectPicker.ProjectID) > 0 Then
                    'Call Stroed Procedure after event created
                    If NZBool(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'EmailNotification' AND LookupKey = 'SendOnCalUpdated'")) Then
                        ExecSQLScalar("EXEC  [dbo].[spPJT_SendEmailOnCalendarUpdated] " & SQLQuotes(txtProjectPicker.ProjectID, DBType.DBStringN) & "," & SQLQuotes(TempContactID, DBType.DBStringN))
                    End If
                End If
                ' Asks the opener, if it is still open and can post back, to reload with the
                ' target ReloadSchd, then closes this window.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadSchd',''); } } self.close()</script>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the working copy and checks it in so that the cancellation is stored. It then
    ''' deletes the event's nugget, runs the schedule post-processing and closes the window.
    ''' </summary>
    Private Sub btnDeleteEvent_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnDeleteEvent.Click
        Dim TempCID As Integer = NZInt(ViewState("TempCID"))
        Dim CID As Integer
        If CtcComms.TempCancelCR(TempCID, 5, lblErrMsg.Text) Then
            CID = CtcComms.CheckinCR(TempCID, lblErrMsg.Text)
            If CID > 0 Then
                KBAPI.DeleteNugget(qafAdd.InfoID, lblErrMsg.Text)
                'To refresh schedule planner after delete
                ExecSQLNonQuery("EXEC dbo.spCtc_Calendar_PostAddUpdDel " & CID)
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadSchd',''); } } self.close()</script>")
            End If
        End If
    End Sub

#End Region

#Region " Attendees Handling "
    Private Sub dgRecipients_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRecipients.ItemDataBound
        ' The header clears txtRecipient and each data row appends 'Name,', so after binding it
        ' holds every attendee, each followed by a comma.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            txtRecipient.Text &= NZStr(e.Item.DataItem("DisplayName"), "") & ","
            ' The delete argument is wired only when the command column is shown, which is not the
            ' case in the read-only view.
            If dgRecipients.Columns.Item(iColAttdCmd).Visible Then
                DirectCast(e.Item.FindControl("lbnRepDelete"), LinkButton).CommandArgument = NZInt(e.Item.DataItem("TempContactInfoID"), 0)
            End If
        ElseIf e.Item.ItemType = ListItemType.Header Then
            txtRecipient.Text = ""
        End If
    End Sub
    Private Sub dgRecipients_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRecipients.ItemCommand
        ' Removes the attendee row from the working copy by its TempContactInfoID, then rebinds.
        If e.CommandName = "Remove" Then
            If CtcComms.TempDelCtcInfoCR(NZInt(e.CommandArgument), lblErrMsg.Text) Then
                LoadAttendees()
            End If
        End If
    End Sub
#End Region

#Region " Reminders Handling "
    Private Sub dgReminders_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgReminders.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If dgReminders.Columns.Item(iColRmdrCmd).Visible Then
                With DirectCast(e.Item.FindControl("lbtnDelete"), LinkButton)
                    ' A missing TargetDate defaults to now, which is not earlier than now, so
                    ' undated reminders stay deletable. Past reminders are disabled and show
                    ' 'Past'.
                    If NZDate(e.Item.DataItem("TargetDate"), Now()) < Now() Then
                        .Enabled = False
                        .Text = "Past"
                    Else
                        .CommandArgument = NZInt(e.Item.DataItem("TempCID"), 0)
                    End If
                End With
            End If
        End If
    End Sub
    Private Sub dgReminders_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgReminders.ItemCommand
        If e.CommandName = "DeleteReminder" Then
            ' Marks the reminder cancelled through TempUpdCR with EventCancelledKey, and rebinds
            ' on success.
            If CtcComms.TempUpdCR(NZInt(e.CommandArgument), -1, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, -1, Nothing, -1, -1, -1, CtcComms.EventCancelledKey, Nothing, Nothing, Nothing, Nothing, Nothing, #12:00:00 PM#, #12:00:00 PM#, #12:00:00 PM#, #12:00:00 PM#, lblErrMsg.Text, "", -1, #12:00:00 PM#) Then
                LoadReminders()
            End If
        End If
    End Sub

#End Region

#Region " Security Data Handling "
    Private Sub dgSecurity_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSecurity.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then

            ' The picker is read-only when DenyEdit ran during this request.
            DirectCast(e.Item.FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox).ReadOnly = lockSecurity
        End If
    End Sub
#End Region

#Region " Recipient Picker "
    'Add attendee on the fly
    Private Sub txtNewRecipient_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNewRecipient.OnChange
        ' Adds the picked role to the working copy; the picker is cleared only when AddAttendee
        ' reports success.
        If txtNewRecipient.RoleID > 0 Then
            If CtcComms.AddAttendee(NZInt(ViewState("TempCID")), txtNewRecipient.RoleID, lblErrMsg.Text) > 0 Then
                txtNewRecipient.RoleID = -1
                LoadAttendees()
            End If
        End If
    End Sub
#End Region

#Region "FileUploader"
    Private Sub rdolstFileFilter_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rdolstFileFilter.SelectedIndexChanged
        ' Rebinds with the new filter; queued deletions stay hidden.
        LoadFiles(qafAdd.InfoID)
    End Sub

    Private Sub dgFiles_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Select Case e.CommandName
            Case "Delete"
                ' Only queued here; the row disappears on rebind through dgFiles_ItemDataBound.
                UpdateDelFilesList(CInt(e.CommandArgument))
                LoadFiles(qafAdd.InfoID)
            Case "Download"
                KBAPI.DownloadFile(NZInt(e.CommandArgument), False, lblErrMsg.Text)
        End Select
    End Sub

    ''' <summary>
    ''' ItemCreated fires both on binding and when the grid rebuilds its rows from ViewState on
    ''' postback. Each row's uploader therefore gets its handler on every request; wiring it in
    ''' ItemDataBound would miss postbacks that don't rebind.
    ''' </summary>
    Private Sub dgFiles_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            AddHandler DirectCast(e.Item.FindControl("qafUpdate"), iKnowledgeBase.QuickAttachFile).OnFileUploaded, AddressOf qafAdd_OnFileUpdated
        End If
    End Sub

    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'Toggle visible
            If InStr("|" & ViewState("DelFileIDs"), "|" & NZInt(e.Item.DataItem("FileID"), 0) & "|") > 0 Then
                e.Item.Visible = False
            End If

            'Store the original file id in case the user choose to update it
            DirectCast(e.Item.FindControl("qafUpdate"), iKnowledgeBase.QuickAttachFile).Attributes("OFileID") = NZInt(e.Item.DataItem("FileID"), 0)
        End If
    End Sub

    ''' <summary>
    ''' A new upload is recorded for removal on cancel, then the grid is rebound.
    ''' </summary>
    Private Sub qafAdd_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafAdd.OnFileUploaded
        'Determine if qafAdd.innerqaf.FileID has a value in the update array
        UpdateAddedFilesList(qafAdd.SavedFileID)
        LoadFiles(qafAdd.InfoID)
    End Sub
    ''' <summary>
    ''' Replacing a file queues the old one for deletion and records the new one as added, so cancel
    ''' removes the new file and save removes the old one.
    ''' </summary>
    Private Sub qafAdd_OnFileUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim qaf As iKnowledgeBase.QuickAttachFile = DirectCast(sender, iKnowledgeBase.QuickAttachFile)
        UpdateDelFilesList(NZInt(qaf.Attributes("OFileID"), 0))
        UpdateAddedFilesList(qaf.SavedFileID)
        LoadFiles(qaf.InfoID)
    End Sub

#End Region

#Region " Date Handling "
    'Day = d
    'Day of Week = dddd
    'Month & Day = mmm d
    Private Function dteFormat(ByVal Value As String) As String
        ' Replaces only the first recognised token, checked in the order |dddd|, |d|, |mmmd|,
        ' using dtStart. 'Every |dddd|' with a Tuesday start gives 'Every Tuesday'.
        If InStr(Value, "|dddd|") > 0 Then
            Return Replace(Value, "|dddd|", NZStr(WeekdayName(Weekday(dtStart.SelectedDate), , vbSunday)))
        ElseIf InStr(Value, "|d|") > 0 Then
            Return Replace(Value, "|d|", NZStr(Day(dtStart.SelectedDate)))
        ElseIf InStr(Value, "|mmmd|") > 0 Then
            Return Replace(Value, "|mmmd|", NZStr(Format(dtStart.SelectedDate, "MMM d")))
        Else
            Return Value
        End If
    End Function
#End Region

#Region " "
    Private Sub LoadAttendanceType()
        ddlAttendanceType.ConnectionString = ConnStr
        ' Adds a prompt item with the value -1 ahead of the data.
        ddlAttendanceType.Populate(True, "Select Attendance Type", "-1")
    End Sub

    Private Sub LoadRegisteredEvent()
        ' ContactID falls back from ViewState("CID") to the CID query value and then to 0, so new
        ' events look up ID 0.
        Dim Reg As New CtcEventRegistration With {.ContactID = NZInt(ViewState("CID"), NZInt(Request.QueryString("CID"), 0))}
        Reg.getRegisteredEvent()
        ' The date pickers are left as they are when the registration has no dates.
        If Reg.ValidFrom <> Nothing Then dtValidFrom.SelectedDate = Reg.ValidFrom
        If Reg.ValidTo <> Nothing Then dtValidUntil.SelectedDate = Reg.ValidTo
    End Sub
    Private Sub RegisterEvent(ByVal ContactID As Integer)
        ' Empty pickers become the default Date through GetValueOrDefault.
        Dim Reg As New CtcEventRegistration With {.ContactID = ContactID, .ValidFrom = dtValidFrom.SelectedDate.GetValueOrDefault(), .ValidTo = dtValidUntil.SelectedDate.GetValueOrDefault()}
        ' When both dates are empty the registration is removed; otherwise it is saved, even with
        ' only one date set.
        If dtValidFrom.IsEmpty AndAlso dtValidUntil.IsEmpty Then Reg.DeleteRegisterEvent() Else Reg.setRegisterEvent()
    End Sub
    Private Sub LoadEventRepeat()
        Dim Rep As New CtcEventRepeat With {.RepeatContactID = NZInt(ViewState("CID"), NZInt(Request.QueryString("CID"), 0))}
        Rep.getEventRepeats()
        ddlERepType.Populate()
        ' Option texts may contain date tokens, which dteFormat fills from the current start date.
        For Each li As ListItem In ddlERepType.Items : li.Text = dteFormat(li.Text) : Next
        ddlERepType.SelectedValue = Rep.RepeatType
        lblStartRepeatDate.Text = Format(dtStart.SelectedDate, "d MMM yyyy")
    End Sub
    Private Sub RepeatEvent(ByVal ContactID As Integer)
        ' A blank repeat selection becomes type 0.
        Dim Rep As New CtcEventRepeat With {.RepeatContactID = ContactID, .RepeatType = NZInt(ddlERepType.SelectedValue, 0)}
        Rep.SetRepeatEvent()
    End Sub
#End Region

    Function CalendarAttendanceView() As Boolean
        Dim SQL As String

        ' Counts lookup rows of category CtcAttView with key 4 that also meet the condition text
        ' in Session("recipientstring"), which is appended as it is. The count is passed through
        ' NZBool to give the result.
        SQL = "SELECT Count(Permission) FROM " & _
                    " (SELECT LookupKey as Permission,Description as Target FROM tblCtcLookup WHERE LookupCat='CtcAttView') AttendanceSetupSecurity " & _
                " WHERE Permission =  4 AND " & Session("recipientstring")
        Return NZBool(ExecSQLScalar(SQL))
    End Function

    Public Sub ViewSetUp()
        ' The registration tab link shows only when CalendarAttendanceView finds a matching row.
        lbnReg.Visible = CalendarAttendanceView()

    End Sub
End Class

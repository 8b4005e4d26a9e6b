Imports System.Web.UI.WebControls
Imports iKnowledgeBase

Partial Public Class CalendarDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Modes the page can open in. PrepForEdit stores the chosen value in ViewState("EditMode").
    ''' LoadContactMainData uses it to pick a loader, and Page_Load uses it to decide whether to
    ''' register the lock-refresh script. Temp-record ids come back from CtcComms, and the mode
    ''' decides how those records are filled and which buttons are hidden.
    ''' </summary>
    Public Enum EditMode
        [New] = 0
        Edit = 1
        Duplicate = 2
        Followup = 3
    End Enum

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object
#End Region

    ''' <summary>
    ''' Column indexes into the recipients, reminders and files grids. DenyEdit hides these columns,
    ''' and the ItemDataBound handlers check the same columns' visibility before wiring command
    ''' arguments. If the grid column order in the markup changes, these values must change with it.
    ''' </summary>
    Dim iColAttdCmd As Int16 = 4
    Dim iColRmdrCmd As Int16 = 3
    Dim iColFileDel As Int16 = 5
    Dim iColFileUpd As Int16 = 6

    ''' <summary>
    ''' Set only by DenyEdit. dgSecurity_ItemDataBound reads it, so it must be True before the
    ''' security grid binds for its target pickers to render read-only.
    ''' </summary>
    Dim lockSecurity As Boolean

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ' CODEGEN: This method call is required by the Web Form Designer
        ' Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' On the first request it sets up the tab script, the categories and the attendance types,
    ''' then lets PrepForEdit pick a mode. On postbacks it only answers the custom event targets
    ''' raised through __doPostBack. The lock-refresh script is registered on every request that
    ''' stays in Edit mode.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A Label keeps its Text in view state across postbacks, so the text is cleared here to
        ' stop earlier messages showing again.
        lblErrMsg.Text = ""
        If Not IsPostBack Then ' This is initial viewing of the page
            OverrideLbnClickJS()
            ' Categories and attendance types must be bound before PrepForEdit runs. The loaders
            ' it calls assign the category dropdown value, and LoadRegisteredEvent only selects an
            ' attendance type that already exists in ddlAttendanceType.
            LoadCategories()
            LoadAttendanceType() 'to populate the Attendance Type ddl

            ' PrepForEdit returns a positive temp id when a working copy is ready, 0 when setup
            ' failed (with the reason in lblErrMsg), and -1 only when an Edit-mode checkout
            ' produced no temp record. That last case falls back to a read-only view of the
            ' permanent record.
            Dim TempCID As Integer = PrepForEdit()
            If TempCID > 0 Then
                ' The reminder popup link carries the same temp id, so reminders are added to the
                ' working copy this page edits rather than to the saved record.
                rlbtnAddReminder.URL = "Calendar_AddReminders.aspx?TCID=" & NZInt(ViewState("TempCID"), 0)
                btnClose.Visible = False
            ElseIf TempCID = 0 Then
                ' Any message gathered in lblErrMsg during PrepForEdit is shown in the alert
                ' before the window closes.
                DenyAccess(lblErrMsg.Text)
            ElseIf TempCID < 0 Then
                ' Edit checkout gave no temp record, so the event is shown read-only from the
                ' permanent record named by CID.
                PrepForView()
            End If
            ' The extra-details section starts hidden; only lbnApptDetails_Click shows it.
            divMoreDetails.Visible = False
        Else
            ' These targets match no server control, so they are read from the raw form field and
            ' dispatched by hand: ReloadReminders rebinds the reminder grid from the temp record.
            If Request("__EventTarget") = "ReloadReminders" Then
                LoadReminders()
            ElseIf Request("__EventTarget") = "LoadCatMod" Then
                ' LoadCatMod saves the current field values into the temp record and then leaves
                ' for the selected category's page.
                RedirectToModPage()
            End If
        End If

        ' RefreshLock gets the lock duration in milliseconds and the CID from the query string,
        ' not from ViewState. This runs on postbacks too, so the script is emitted again on every
        ' round trip of an edit session.
        If ViewState("EditMode") = EditMode.Edit AndAlso NZInt(ViewState("TempCID"), 0) > 0 Then
            'Register client script for LockCR here.
            ClientScript.RegisterClientScriptBlock(Me.GetType, _
                        "FlagAccess", _
                        "<script>RefreshLock(" & CtcComms.RecordLockDurationMSecs & ", " & NZInt(Request.QueryString("CID"), 0) & ")</script>")
        End If
    End Sub

#Region "Handle Tabs"
    ' ****** Custom Change: Switch lbn Tabs to generic lbn click tracker ******

    Private Sub lbnMain_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnMain.Click
        ' Each tab handler writes the tab index into the hidden field hSTabLink. It also hides
        ' divMoreDetails except on the appointment-details tab, and sets whether tab clicks stay
        ' client-side.
        divMoreDetails.Visible = False
        hSTabLink.Value = 0
        OverrideLbnClickJS()
    End Sub
    ''' <summary>
    ''' This is the only tab that shows divMoreDetails on the server. It removes the client onclick
    ''' overrides, so the next click on any other tab posts back and that tab's handler hides the
    ''' div again.
    ''' </summary>
    Private Sub lbnApptDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnApptDetails.Click
        divMoreDetails.Visible = True
        hSTabLink.Value = 1
        RestoreLbnClickJS()
    End Sub
    Private Sub lbnFiles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnFiles.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 2
        OverrideLbnClickJS()
    End Sub
    Private Sub lbnReg_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnReg.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 3
        OverrideLbnClickJS()
    End Sub
    ''' <summary>
    ''' The repeat options are reloaded here because their text is built from dtStart, which may
    ''' have changed since the page loaded.
    ''' </summary>
    Private Sub lbnRep_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnRep.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 4
        LoadEventRepeat()
        OverrideLbnClickJS()
    End Sub
    Private Sub lbnSec_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnSec.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 5
        OverrideLbnClickJS()
    End Sub
    ''' <summary>
    ''' Makes the other tabs switch through the client toggleTab(n) function; returning false
    ''' cancels the postback. lbnApptDetails is left out so it always reaches the server.
    ''' </summary>
    Private Sub OverrideLbnClickJS()
        lbnMain.Attributes("onclick") = "toggleTab(0);return false;"
        lbnFiles.Attributes("onclick") = "toggleTab(2);return false;"
        lbnReg.Attributes("onclick") = "toggleTab(3);return false;"
        lbnRep.Attributes("onclick") = "toggleTab(4);return false;"
        lbnSec.Attributes("onclick") = "toggleTab(5);return false;"
    End Sub
    ''' <summary>
    ''' Removing onclick restores the normal postback behaviour of the link buttons, so their server
    ''' Click handlers run again.
    ''' </summary>
    Private Sub RestoreLbnClickJS()
        lbnMain.Attributes.Remove("onclick")
        lbnFiles.Attributes.Remove("onclick")
        lbnReg.Attributes.Remove("onclick")
        lbnRep.Attributes.Remove("onclick")
        lbnSec.Attributes.Remove("onclick")
    End Sub
#End Region

#Region " Load Data "

#Region " Load Existing "
    ''' <summary>
    ''' Only the first query key present is used, checked in the order CID, DCID, FCID, TCID; with
    ''' none of them the page starts a new event. Every branch ends with a temp id in
    ''' ViewState("TempCID"), and the shared block at the end loads all sections from it.
    ''' </summary>
    Private Function PrepForEdit() As Integer
        'Returns the tempcontactid if pass, -1 if temp data is not if in temp table,  0 if fail
        If Len(Request.QueryString("CID")) > 0 Then
            ' A missing or non-numeric CID comes back as 0 and is reported as an invalid id.
            Dim CID As Integer = NZInt(Request.QueryString("CID"), 0)
            If CID > 0 Then ' Editing Mode
                hCID.Value = CID
                ' The CID is checked out into a temp working copy, and all later loads and saves
                ' go through ViewState("TempCID"). The permanent CID is kept separately for the
                ' registration and repeat lookups.
                ViewState("TempCID") = CtcComms.CheckoutCR(CID, 5, lblErrMsg.Text)
                ViewState("CID") = CID
                ViewState("EditMode") = EditMode.Edit
                ' The hidden field is made visible so it is rendered at all. The startup script
                ' then fills it on the client with the start date the event had when the page
                ' opened.
                hCurrentEventStartDate.Visible = True
                ClientScript.RegisterStartupScript(Me.GetType, "StoreEventStartDate", "<script>document.getElementById('hCurrentEventStartDate').value = GetEventStartDate();</script>")
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                ' Leaving early returns 0, which makes Page_Load deny access with the message
                ' appended here.
                Exit Function
            End If
        ElseIf Len(Request.QueryString("DCID")) > 0 Then ' Duplicate Mode
            Dim CID As Integer = NZInt(Request.QueryString("DCID"), 0)
            If CID > 0 Then
                ' ******************************************************************
                ' *** NEW Copy row in tblcontact instead of tbltempcontact ***
                ' ******************************************************************
                ViewState("TempCID") = CtcComms.CheckoutCopyCR(CID, 0, lblErrMsg.Text)
                ' The source CID is kept even though the temp copy is a new record.
                ' LoadRegisteredEvent and LoadEventRepeat use it to preload the source's settings,
                ' and btnFollowUp passes it to the client.
                ViewState("CID") = CID
                ViewState("EditMode") = EditMode.Duplicate
                ' A copy has no saved record yet, so delete and follow-up actions are hidden.
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                Exit Function
            End If
        ElseIf Len(Request.QueryString("FCID")) > 0 Then ' Follow-up Mode
            Dim CID As Integer = NZInt(Request.QueryString("FCID"), 0)
            If CID > 0 Then
                ' **************************************************************
                ' *** NEW Copy in tblContact instead of tbltempcontact ***
                ' **************************************************************
                ViewState("TempCID") = CtcComms.CheckoutCopyCR(CID, 0, lblErrMsg.Text)
                ViewState("CID") = CID
                ' Follow-up loads like Duplicate, but LoadContactMainData passes True so the dates
                ' are moved forward by the requested interval.
                ViewState("EditMode") = EditMode.Followup
                btnDeleteEvent.Visible = False
                btnFollowUp.Visible = False
                btnFollowupOpts.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                Exit Function
            End If
        ElseIf Len(Request.QueryString("TCID")) > 0 Then ' Return from other page
            ' A return from a category page brings back an existing temp id, so no checkout
            ' happens. The mode is set to Edit, but no CID is stored in ViewState.
            ViewState("TempCID") = NZInt(Request.QueryString("TCID"), 0)
            ViewState("EditMode") = EditMode.Edit
            btnDeleteEvent.Visible = False
            btnFollowUp.Visible = False
            btnFollowupOpts.Visible = False
        Else ' New mode
            ' A new event is checked out from the "DefaultEvent" template, and its fields are
            ' filled by LoadDefaultIntoFields.
            Dim TempCID As Integer = CtcComms.CheckoutNewCR("DefaultEvent", 5, lblErrMsg.Text)
            ViewState("TempCID") = TempCID
            ViewState("EditMode") = EditMode.New
            btnDeleteEvent.Visible = False
            btnFollowUp.Visible = False
            btnFollowupOpts.Visible = False
        End If

        ' In Edit mode a failed checkout returns -1, which leads to the read-only view. Failures
        ' in the other modes fall off the end of the function, so it returns 0 and access is
        ' denied.
        If NZInt(ViewState("TempCID"), 0) < 1 Then
            If ViewState("EditMode") = EditMode.Edit Then
                Return -1
            End If
        Else
            ' Order matters here. LoadContactMainData sets dtStart, txtSubject and qafAdd.InfoID.
            ' LoadReminders reads the subject and start date, LoadMoreDetails needs InfoID, and
            ' LoadEventRepeat formats its options from dtStart.
            LoadContactMainData()
            LoadReminders()
            LoadMoreDetails()
            LoadRegisteredEvent()
            LoadEventRepeat()
            LoadSecurity()

            Return NZInt(ViewState("TempCID"), 0)
        End If

    End Function
#End Region

#Region " Load View Only "
    ''' <summary>
    ''' Read-only path working on the permanent record from the CID query value. DenyEdit runs
    ''' first, so the command columns are already hidden and lockSecurity is set before any grid
    ''' binds.
    ''' </summary>
    Private Sub PrepForView()
        lblErrMsg.Text = ""
        DenyEdit()
        ' Nothing else is loaded when the main record cannot be read; the window is told to close
        ' instead.
        If Not LoadViewContactMainData() Then
            DenyAccess(lblErrMsg.Text)
            Exit Sub
        End If
        LoadViewReminders()
        LoadViewMoreDetails()
        LoadViewSecurity()
        LoadRegisteredEvent()
        LoadEventRepeat()
        ' The lock check only reports into lblErrMsg; the view is shown either way.
        CtcComms.CheckLock(NZInt(Request.QueryString("CID"), 0), 0, lblErrMsg.Text)

    End Sub

#Region " Load Existing "

    ''' <summary>
    ''' Returns True only when the main fields loaded. Otherwise the function ends without a Return
    ''' and yields False, and attendees are not bound.
    ''' </summary>
    Private Function LoadViewContactMainData() As Boolean
        'Loads tblCTC/JNT data.
        If LoadViewDataIntoFields() Then
            LoadViewAttendees()
            Return True
        End If
    End Function

    ''' <summary>
    ''' When IgnoreDates is True, the stored dates are replaced by midnight today and 30 minutes
    ''' past midnight. Only the first row of the result is read.
    ''' </summary>
    Private Function LoadViewDataIntoFields(Optional ByVal IgnoreDates As Boolean = False) As Boolean
        Dim rowData As DataTable = Nothing
        If CtcComms.GetCR(NZInt(Request.QueryString("CID"), 0), rowData, lblErrMsg.Text) > 0 Then
            If Not rowData Is Nothing Then
                txtSubject.Text = NZStr(rowData.Rows(0)("Subject"))
                dtStart.SelectedDate = IIf(IgnoreDates, Today, NZDate(rowData.Rows(0)("TargetDate")))
                dtEnd.SelectedDate = IIf(IgnoreDates, DateAdd(DateInterval.Minute, 30, Today), NZDate(rowData.Rows(0)("EndDate")))
                AssignDDLValue(NZStr(rowData.Rows(0)("Category")), iddlCategory, True, NZStr(rowData.Rows(0)("Category")))
                txtRemarks.Text = NZStr(rowData.Rows(0)("Message"))
                txtProjectPicker.ProjectID = NZStr(rowData.Rows(0)("ProjectID"))
                ' A missing InfoID becomes -1, and a stored 0 is also turned into -1. LoadFiles
                ' then skips the file grid, because it needs InfoID of 0 or more.
                qafAdd.InfoID = NZInt(rowData.Rows(0)("InfoID"), -1)
                If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1
                LoadFiles(qafAdd.InfoID)

                Return True
            End If
        End If
    End Function

    Private Sub LoadViewAttendees()
        Dim rowData As DataTable = Nothing
        ' Attendees come from the permanent record here, while LoadAttendees reads the temp copy.
        CtcComms.GetCRCtcInfo(NZInt(Request.QueryString("CID"), 0), rowData)
        If Not rowData Is Nothing Then
            dgRecipients.DataSource = rowData
            dgRecipients.DataBind()
        End If
    End Sub

    Private Sub LoadViewReminders()
        Dim rowData As DataTable = Nothing
        ' Child reminder records of the saved event are bound as they are, without the interval
        ' text LoadReminders adds.
        CtcComms.GetCRsForParentCR(NZInt(Request.QueryString("CID"), 0), rowData)
        If Not rowData Is Nothing Then
            dgReminders.DataSource = rowData
            dgReminders.DataBind()
        End If
        ' An empty grid is hidden rather than shown with no rows.
        dgReminders.Visible = (dgReminders.Items.Count > 0)
    End Sub

    Private Sub LoadViewMoreDetails()
        ' In view mode the notes are shown read-only through the file-access page in an iframe.
        ' This needs qafAdd.InfoID, so it must run after LoadViewContactMainData.
        ifrOpenFile.Attributes("src") = CtcComms.GetAbsPath & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
    End Sub
    Private Sub LoadViewSecurity()
        Dim rowData As DataTable = Nothing
        ' The grid is bound only when the call reports rows; otherwise it keeps whatever it held
        ' before.
        If CtcComms.GetSecurity(NZInt(Request.QueryString("CID"), 0), rowData, True) > 0 Then
            dgSecurity.DataSource = rowData
            dgSecurity.DataBind()
        End If
    End Sub
#End Region
#End Region

#Region " Load Temp Data "
    ''' <summary>
    ''' Fills the main fields and attendee list from the temp record, chosen by
    ''' ViewState("EditMode"). In New mode it first seeds attendees, because the new temp record has
    ''' none.
    ''' </summary>
    Private Sub LoadContactMainData()
        'Loads tblCTC/JNT data.
        Select Case ViewState("EditMode")
            Case EditMode.Edit, EditMode.Duplicate
                LoadDataIntoFields()
                LoadAttendees()
            Case EditMode.Followup
                ' True moves the start and end dates past the source event by the interval given
                ' in the "intvl" query value.
                LoadDataIntoFields(True)
                LoadAttendees()
            Case EditMode.New
                ' The project id is kept in ViewState as well as on the picker. With a project,
                ' all its roles become attendees; otherwise a single attendee is added.
                ViewState("ProjectID") = NZStr(Request.QueryString("PJID"), "")
                If Len(ViewState("ProjectID")) > 0 Then
                    txtProjectPicker.ProjectID = ViewState("ProjectID")
                    CtcComms.AddAttendees(NZInt(ViewState("TempCID"), 0), iProject.iProject.GetProjectRoles2(txtProjectPicker.ProjectID, "draraVel", lblErrMsg.Text), lblErrMsg.Text)
                Else
                    ' The attendee is the RID query value when it is positive, else the current
                    ' user's role.
                    CtcComms.AddAttendee(NZInt(ViewState("TempCID"), 0), IIf(NZInt(Request.QueryString("RID"), 0) > 0, NZInt(Request.QueryString("RID"), 0), GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson)), lblErrMsg.Text)
                End If
                ' Defaults are set before attendees are bound, so the recipients list reflects the
                ' attendees just added.
                LoadDefaultIntoFields()
                LoadAttendees()
        End Select
    End Sub

    ''' <summary>
    ''' Copies the temp record into the form. When AfterEndDate is True, both dates are shifted so
    ''' the follow-up starts on a later day. The "intvl" query value picks the unit: 1 and 7 mean
    ''' days, 28 and 56 months, 84 and 168 quarters, 365 years.
    ''' </summary>
    Private Sub LoadDataIntoFields(Optional ByVal AfterEndDate As Boolean = False)
        Dim rowData As DataTable = Nothing
        If CtcComms.TempGetCR(NZInt(ViewState("TempCID"), 0), rowData, lblErrMsg.Text) > 0 Then
            If Not rowData Is Nothing Then
                txtSubject.Text = NZStr(rowData.Rows(0)("Subject"))
                If AfterEndDate Then
                    'If AfterEndDate in local is the date for follow up, now will calculate using last start until the actual next start date(local)
                    Dim dEventStart As DateTime = NZDate(rowData.Rows(0)("TargetDate"))
                    Dim dEventEnd As DateTime = NZDate(rowData.Rows(0)("EndDate"))
                    Dim nFollowupIntvl As Integer = NZInt(Request.QueryString("intvl"), 0)
                    Dim intvl As Integer

                    ' A same-day event is compared by formatted calendar day. It moves by a fixed
                    ' step: 1 or 7 days, 1 month (28), 2 months (56), 1 quarter (84), 2 quarters
                    ' (168) or 1 year (365).
                    If Format(dEventStart, "dd MMM yyyy") = Format(dEventEnd, "dd MMM yyyy") Then
                        Select Case nFollowupIntvl
                            Case 1, 7
                                intvl = nFollowupIntvl
                            Case 28, 84, 365
                                intvl = 1
                            Case 56, 168
                                intvl = 2
                        End Select
                    Else
                        ' The offset counts from midnight of the start day to one day after the
                        ' end. For example, start on the 1st at 09:00 and end on the 3rd at 09:00
                        ' gives 3 days, so the follow-up runs from the 4th 09:00 to the 6th 09:00.
                        If nFollowupIntvl = 1 Then intvl = DateDiff(DateInterval.Day, NZDate(Format(dEventStart, "dd MMM yyyy")), DateAdd(DateInterval.Day, nFollowupIntvl, dEventEnd)) ' get dtEnd + 1 then minus dtStart
                        ' This rounds the span down to whole weeks, then adds one week. For
                        ' example, a 10-day span gives 10\7*7+7 = 14, so an event from the 1st to
                        ' the 11th moves to the 15th to the 25th.
                        If nFollowupIntvl = 7 Then intvl = DateDiff(DateInterval.Day, dEventStart, dEventEnd) \ nFollowupIntvl * nFollowupIntvl + nFollowupIntvl 'nFollowupintvl gets 7 +7
                        ' Same idea as the daily case, counted in months from the start day to one
                        ' month past the end.
                        If nFollowupIntvl = 28 Then intvl = DateDiff(DateInterval.Month, NZDate(Format(dEventStart, "dd MMM yyyy")), DateAdd(DateInterval.Month, 1, dEventEnd)) ' get dtEnd + 1 then minus dtStart
                        ' Rounds the month span down to an even number, then adds 2. A span of 3
                        ' months gives 3\2*2+2 = 4 months.
                        If nFollowupIntvl = 56 Then intvl = DateDiff(DateInterval.Month, dEventStart, dEventEnd) \ 2 * 2 + 2
                        ' Quarter version of the daily case: quarters from the start day to one
                        ' quarter past the end.
                        If nFollowupIntvl = 84 Then intvl = DateDiff(DateInterval.Quarter, NZDate(Format(dEventStart, "dd MMM yyyy")), DateAdd(DateInterval.Quarter, 1, dEventEnd)) ' get dtEnd + 1 then minus dtStart
                        ' Rounds the quarter span down to an even number, then adds 2 quarters.
                        If nFollowupIntvl = 168 Then intvl = DateDiff(DateInterval.Quarter, dEventStart, dEventEnd) \ 2 * 2 + 2
                        If nFollowupIntvl = 365 Then intvl = DateDiff(DateInterval.Year, NZDate(Format(dEventStart, "dd MMM yyyy")), DateAdd(DateInterval.Year, 1, dEventEnd)) ' get dtEnd + 1 then minus dtStart
                    End If

                    ' Both dates move by the same number of units, so the event keeps its length.
                    ' For any interval value not listed, neither date is assigned here.
                    Select Case nFollowupIntvl
                        Case 1, 7
                            dtStart.SelectedDate = DateAdd(DateInterval.Day, intvl, dEventStart)
                            dtEnd.SelectedDate = DateAdd(DateInterval.Day, intvl, dEventEnd)
                        Case 28, 56
                            dtStart.SelectedDate = DateAdd(DateInterval.Month, intvl, dEventStart)
                            dtEnd.SelectedDate = DateAdd(DateInterval.Month, intvl, dEventEnd)
                        Case 84, 168
                            dtStart.SelectedDate = DateAdd(DateInterval.Quarter, intvl, dEventStart)
                            dtEnd.SelectedDate = DateAdd(DateInterval.Quarter, intvl, dEventEnd)
                        Case 365
                            dtStart.SelectedDate = DateAdd(DateInterval.Year, intvl, dEventStart)
                            dtEnd.SelectedDate = DateAdd(DateInterval.Year, intvl, dEventEnd)
                    End Select
                Else
                    dtStart.SelectedDate = NZDate(rowData.Rows(0)("TargetDate"))
                    dtEnd.SelectedDate = NZDate(rowData.Rows(0)("EndDate"))
                End If
                ' The category is set from the stored Category value, which is passed as both
                ' arguments to AssignDDLValue.
                AssignDDLValue(NZStr(rowData.Rows(0)("Category")), iddlCategory, True, NZStr(rowData.Rows(0)("Category")))
                txtRemarks.Text = NZStr(rowData.Rows(0)("Message"))
                txtProjectPicker.ProjectID = NZStr(rowData.Rows(0)("ProjectID"))
                ' As in view mode, 0 or a missing InfoID becomes -1. LoadMoreDetails then creates
                ' a new folder, since it checks for InfoID below 1.
                qafAdd.InfoID = NZInt(rowData.Rows(0)("InfoID"), -1)
                If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1
                LoadFiles(qafAdd.InfoID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The start rounds up to the next half hour, keeping seconds. At 10:17 it adds 13 minutes to
    ''' give 10:30; at 10:45 it adds 15 to give 11:00; at exactly 10:30 it adds 30 to give 11:00. A
    ''' "Date" query value overrides this default.
    ''' </summary>
    Private Sub LoadDefaultIntoFields()
        txtSubject.Text = ""
        Dim dDefaultStart As DateTime = DateAdd(DateInterval.Minute, -(Minute(Now()) Mod 30) + 30, Now)
        dtStart.SelectedDate = NZDate(Request.QueryString("Date"), dDefaultStart)
        ' The end is always 30 minutes after whatever start was set.
        dtEnd.SelectedDate = DateAdd(DateInterval.Minute, 30, NZDate(dtStart.SelectedDate, dDefaultStart))
        txtRemarks.Text = ""
    End Sub

    Private Sub LoadAttendees()
        Dim rowData As DataTable = Nothing
        ' Reads attendees from the temp record, so added or removed attendees show before the
        ' event is saved.
        CtcComms.TempGetCRCtcInfo(NZInt(ViewState("TempCID"), 0), rowData)
        If Not rowData Is Nothing Then
            dgRecipients.DataSource = rowData
            dgRecipients.DataBind()
        End If
    End Sub

    ''' <summary>
    ''' Caches the reminder unit lookups in ViewState once per page session as "Key=Minutes" pairs
    ''' joined by "|". They are ordered by minutes, largest first, so LoadReminders picks the
    ''' coarsest unit that divides evenly.
    ''' </summary>
    Private Sub LoadRemindInterval()
        If ViewState("RemindUnits") Is Nothing And ViewState("RemindMin") Is Nothing Then
            Dim sLookups As String = String.Empty
            Dim sSQLGetLookups As String = "SELECT " & _
                                       "LookupKey+'='+Description AS Interval" & _
                                       " FROM tblCtcLookup" & _
                                       " WHERE LookupCat = 'RemindUnits'" & _
                                       " ORDER BY CAST(Description AS INTEGER) DESC"
            Dim rowData As New DataTable
            ExecSQLDR(sSQLGetLookups, rowData)
            For Each R As DataRow In rowData.Rows
                sLookups &= "|" & R("Interval")
            Next
            ' Mid from position 2 drops the leading "|"; with no lookup rows the cached value is
            ' an empty string.
            ViewState("RemindUnits") = Mid(sLookups, 2)
        End If
    End Sub

    ''' <summary>
    ''' Undoes SetReminders for pending, future, offset-based reminders of this temp event. It
    ''' clears TargetDate and swaps the concrete "subject on date" text back to the ":Subject: on
    ''' :Date:" placeholder. The date format must match SetReminders exactly, or Replace finds
    ''' nothing. Returns the affected row count.
    ''' </summary>
    Private Function ResetReminders(ByVal TempCID As Integer, ByVal Subject As String, ByVal StartDateTime As DateTime) As Integer
        Dim sSQL As String
        sSQL = "UPDATE tblCtcTempContact SET " & _
            "TargetDate = NULL, " & _
            "Message = Replace(Message," & SQLQuotes(Subject & " on " & Format(StartDateTime, "dddd, MMMM d, yyyy h:mm:ss tt"), DBType.DBStringN) & "," & SQLQuotes(":Subject: on :Date:", DBType.DBStringN) & ") " & _
            "WHERE OTempCID = " & TempCID & " AND OStatus = " & SQLQuotes(CtcComms.EventPendingKey, DBType.DBStringN) & " AND CHARINDEX('|',Misc) > 0 AND TargetDate > GetDate()"
        Return ExecSQLNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Recomputes only reminders whose TargetDate is NULL, which are the rows ResetReminders
    ''' cleared. Each target becomes the start minus the minutes after "|" in Misc, or 0 if that
    ''' part is not numeric. For example, Misc "x|90" with a 14:00 start gives 12:30. Reminders of
    ''' an event starting in the past are cancelled.
    ''' </summary>
    Private Function SetReminders(ByVal TempCID As Integer, ByVal Subject As String, ByVal StartDateTime As DateTime) As Integer
        Dim sSQL As String
        sSQL = "UPDATE tblCtcTempContact SET " & _
            "TargetDate = DATEADD(mi,-CASE WHEN ISNUMERIC(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc))) = 1 THEN CAST(RIGHT(Misc,LEN(Misc) - CHARINDEX('|',Misc)) AS INTEGER) ELSE 0 END," & SQLQuotes(StartDateTime, DBType.DBDateTime) & "), " & _
            "Message = Replace(Message," & SQLQuotes(":Subject: on :Date:", DBType.DBStringN) & "," & SQLQuotes(Subject & " on " & Format(StartDateTime, "dddd, MMMM d, yyyy h:mm:ss tt"), DBType.DBStringN) & "), " & _
            "OStatus = CASE WHEN " & SQLQuotes(StartDateTime, DBType.DBDateTime) & " > GETDATE() THEN OStatus ELSE " & SQLQuotes(CtcComms.EventCancelledKey, DBType.DBStringN) & " END " & _
            "WHERE OTempCID = " & TempCID & " AND OStatus = " & SQLQuotes(CtcComms.EventPendingKey, DBType.DBStringN) & " AND CHARINDEX('|',Misc) > 0 AND TargetDate IS NULL"
        Return ExecSQLNonQuery(sSQL)
    End Function

    ''' <summary>
    ''' Resets the pending reminders against the current subject and start, then binds them with a
    ''' readable interval. Because targets stay NULL until save, editing the subject or start date
    ''' before saving does not leave reminders pointing at the old time.
    ''' </summary>
    Private Sub LoadReminders()
        LoadRemindInterval()
        Dim rowData As DataTable = Nothing
        CtcComms.TempGetCRsForParentCR(NZInt(ViewState("TempCID"), 0), rowData, , "X")
        If Not rowData Is Nothing Then
            ' update starttime here if the user changed it. Have to update it this way since it shows relative to the apptstartdate and not the apptstartdate+reminderinterval.
            ResetReminders(ViewState("TempCID"), txtSubject.Text, dtStart.SelectedDate)

            ' Interval = 7D 4H
            rowData.Columns.Add("Interval")
            ' Misc holds "text|minutes"; the text stays in Misc and the minutes become the
            ' Interval column. For example, with units "D=1440|H=60|M=1", 2880 minutes shows as "2
            ' D" and 90 as "90 M". A Misc with no "|" gets no interval.
            For Each R As DataRow In rowData.Rows
                R.BeginEdit()
                Dim Reminder As String() = Split(NZStr(R("Misc")), "|")
                R("Misc") = Reminder(0)
                If Reminder.Length > 1 Then
                    Dim lmin As Integer = Reminder(1)
                    If Not ViewState("RemindUnits") Is Nothing Then
                        Dim sOptions As String() = Split(ViewState("RemindUnits"), "|")
                        For Each sOption As String In sOptions
                            Dim vOption As String() = Split(sOption, "=")
                            ' The first unit whose minute count divides lmin exactly is used, so
                            ' the division on the next line always yields a whole number.
                            If vOption.Length = 2 AndAlso lmin Mod NZInt(vOption(1), 0) = 0 Then
                                R("Interval") = lmin / NZInt(vOption(1), 0) & " " & vOption(0)
                                Exit For
                            End If
                        Next
                    End If
                End If
                R.EndEdit()
            Next
            ' Changes are accepted so the table binds as plain unchanged rows.
            rowData.AcceptChanges()
            dgReminders.DataSource = rowData
            dgReminders.DataBind()
        End If
        dgReminders.Visible = (dgReminders.Items.Count > 0)
    End Sub

    ''' <summary>
    ''' In edit modes it makes sure the event has a knowledge-base folder and an "event.txt" notes
    ''' file, then opens that file in the editor. A new folder's id is written to qafAdd.InfoID, so
    ''' the next TempUpdEventR call stores it on the event. When the editor is hidden, the iframe
    ''' view is used instead.
    ''' </summary>
    Private Sub LoadMoreDetails()
        If rteComments.Visible Then
            ifrOpenFile.Visible = False
            If qafAdd.InfoID < 1 Then
                ' Create new folder
                If rteComments.NewNugget(lblErrMsg.Text) > 0 Then
                    qafAdd.InfoID = rteComments.InfoID
                Else
                    ' If the folder cannot be created or loaded, the notes file is not touched;
                    ' the error is left in lblErrMsg.
                    Exit Sub
                End If
            Else
                ' Load content of existing folder
                If Not rteComments.LoadNugget(qafAdd.InfoID, lblErrMsg.Text) Then
                    Exit Sub
                End If
            End If
            ' The file is loaded when found; otherwise an empty one is saved, so later
            ' SaveFileOverwrite calls always have a file to replace.
            If KBAPI.SearchForSpecificFilenameInNugget(qafAdd.InfoID, "event.txt", lblErrMsg.Text) > 0 Then
                ' Load content of the file
                rteComments.LoadFile("event.txt", lblErrMsg.Text)
            Else
                ' Save empty file
                rteComments.SaveFileAsNew("event.txt", lblErrMsg.Text)
            End If
        Else
            ifrOpenFile.Attributes("src") = CtcComms.GetAbsPath & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
        End If
    End Sub
    ''' <summary>
    ''' Builds two lists aligned with the dropdown, whose blank first item takes index 0. The first
    ''' is a client array CatURLs that flags categories with a page ('1') or without (''). The
    ''' second is ViewState("CatURLs"), with absolute URLs separated by "|". For categories A (no
    ''' URL) then B (URL "/x"), the array is ['','','1'] and the ViewState value is
    ''' "||&lt;abs&gt;/x|", whose split index 2 is B.
    ''' </summary>
    Private Sub LoadCategories()
        Dim sURLs As String = String.Empty
        Dim dt As DataTable = Nothing
        CtcComms.GetCategoriesForScope("E", dt)
        If Not dt Is Nothing Then
            ViewState("CatURLs") = "|"
            For i As Int16 = 0 To dt.Rows.Count - 1
                Dim sURL As String = NZStr(dt.Rows(i)("RelativeURL"))
                If Len(Trim(sURL)) > 0 Then
                    sURLs &= ",'1'"
                    ViewState("CatURLs") &= CtcComms.GetAbsPath & Replace(sURL, "'", "\'") & "|"
                Else
                    sURLs &= ",''"
                    ViewState("CatURLs") &= "|"
                End If
            Next
            litCatURLS.Text = "<script>var CatURLs = [''" & sURLs & "]</script>"
            iddlCategory.DataSource = dt
            iddlCategory.DataTextField = "Category"
            iddlCategory.DataValueField = "CategoryID"
            iddlCategory.DataBind()
            ' The blank item keeps SelectedIndex one ahead of the data rows, matching the leading
            ' empty entries in both URL lists.
            iddlCategory.Items.Insert(0, New ListItem(""))
        End If
    End Sub
    Private Sub LoadSecurity()
        Dim rowData As DataTable = Nothing
        ' The security grid is bound only when the temp record reports rows.
        If CtcComms.GetTempSecurity(NZInt(ViewState("TempCID"), 0), rowData, True) > 0 Then
            dgSecurity.DataSource = rowData
            dgSecurity.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Binds the event folder's files filtered by the radio list and skips folders with a negative
    ''' id. A named choice sends an extension filter with bExclude False. Any other selection,
    ''' including none, sends no filter with bExclude True. The no-attachments label shows whenever
    ''' the grid ends up empty.
    ''' </summary>
    Private Sub LoadFiles(ByVal InfoID As Integer)
        If InfoID < 0 Then Exit Sub
        Dim dt As DataTable
        Dim sFilter As String = String.Empty
        Dim bExclude As Boolean
        Select Case rdolstFileFilter.SelectedValue
            Case "Attachments"
                ' All flies excluding "event.txt"
                bExclude = False
            Case "Images"
                ' Only image files
                bExclude = False
                sFilter = "jpg,gif,png,jpeg,bmp"
            Case "Documents"
                ' Only document files
                bExclude = False
                sFilter = "doc,txt,pdf,htm,html"
            Case Else
                'All flies excluding "event.txt"
                bExclude = True
        End Select
        dt = Nothing
        KBAPI.GetNuggetFilesDT(InfoID, dt, bExclude, sFilter, lblErrMsg.Text)
        If Not dt Is Nothing Then
            dgFiles.DataSource = dt
            dgFiles.DataBind()
        End If
        dgFiles.Visible = (dgFiles.Items.Count > 0)
        lblNoAttachments.Visible = Not (dgFiles.Visible)
    End Sub

#End Region
#End Region

#Region " Rip Throughs Dataset Functions "
    Private Sub RedirectToModPage()
        Dim TempCID As Integer = NZInt(ViewState("TempCID"), 0)
        ' The form is saved to the temp record before leaving, so the category page and the return
        ' trip via TCID see the current values. Security and notes are saved too.
        CtcComms.TempUpdEventR(TempCID, txtSubject.Text, txtRemarks.Text, dtStart.SelectedDate, dtEnd.SelectedDate, iddlCategory.SelectedValue, _
                              txtProjectPicker.ProjectID, _
                              IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing), _
                               qafAdd.InfoID, lblErrMsg.Text)
        SaveSecurity()
        SaveMoreDetails()
        Dim sURLs() As String = Split(NZStr(ViewState("CatURLs")), "|")
        ' The index check stops a redirect when the URL list is shorter than the dropdown. The
        ' redirect keeps the original query string and appends TCID, so the user can come back to
        ' the same temp record.
        If sURLs.Length > iddlCategory.SelectedIndex Then
            Response.Redirect(sURLs(iddlCategory.SelectedIndex) & "?" & Request.ServerVariables("QUERY_STRING") & "&TCID=" & TempCID)
        End If
    End Sub
    Private Sub SaveSecurity()
        Dim TempCID As Integer = NZInt(ViewState("TempCID"), 0)
        ' DataKeys(i) and Items(i) refer to the same row. Each row's target picker text is written
        ' back to the temp security row with that key.
        For i As Integer = 0 To dgSecurity.Items.Count - 1
            CtcComms.TempSecurityUpdate(NZInt(TempCID, 0), NZInt(dgSecurity.DataKeys(i), 0), _
                                         CType(dgSecurity.Items(i).FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox).Text, lblErrMsg.Text)
        Next
    End Sub
    Private Sub SaveMoreDetails()
        ' Overwrites "event.txt" in the folder opened by LoadMoreDetails with the editor's current
        ' content.
        rteComments.SaveFileOverwrite("event.txt", lblErrMsg.Text)
    End Sub

    ' Handle Files
    Private Sub UpdateDelFilesList(ByVal FileID As Integer)
        ' Ids build up as "id|" entries, so the list always ends with "|". dgFiles_ItemDataBound
        ' prefixes "|" and searches for "|id|". Non-positive ids are ignored.
        If FileID > 0 Then
            ViewState("DelFileIDs") &= CStr(FileID) & "|"
        End If
    End Sub
    Private Sub UpdateAddedFilesList(ByVal FileID As Integer)
        ' Tracks uploads made in this session so that Cancel can remove them.
        If FileID > 0 Then
            ViewState("AddedFileIDs") &= CStr(FileID) & "|"
        End If
    End Sub
    ''' <summary>
    ''' On cancel, every file uploaded during the session is deleted from the event's folder.
    ''' </summary>
    Private Sub DiscardFileChanges()
        ' Delete added files
        Dim sList As Array = Split(ViewState("AddedFileIDs"), "|")
        For i As Integer = 0 To sList.Length - 1
            KBAPI.DelNuggetFile(qafAdd.InfoID, NZInt(sList(i), 0), lblErrMsg.Text)
        Next
    End Sub
    ''' <summary>
    ''' Files marked for removal are only deleted on a successful save; until then they are just
    ''' hidden in the grid.
    ''' </summary>
    Private Sub CommitFileChanges()
        ' Delete removed files
        Dim sList As Array = Split(ViewState("DelFileIDs"), "|")
        For i As Integer = 0 To sList.Length - 1
            KBAPI.DelNuggetFile(qafAdd.InfoID, NZInt(sList(i), 0), lblErrMsg.Text)
        Next
    End Sub

    ''' <summary>
    ''' Checks run in order, and the first failure replaces the label text. The valid-from and
    ''' valid-until dates are compared only when both are filled in. Returns True only when every
    ''' check passes; otherwise it ends without a Return and yields False.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        If dgRecipients.Items.Count < 1 Then
            lblErrMsg.Text = "An event needs at least one attendee<BR>"
        ElseIf dtStart.SelectedDate > dtEnd.SelectedDate Then
            lblErrMsg.Text = "The start date needs to be earlier than the end date<BR>"
        ElseIf (Not dtValidFrom.IsEmpty AndAlso Not dtValidUntil.IsEmpty) AndAlso (dtValidFrom.SelectedDate > dtValidUntil.SelectedDate) Then
            lblErrMsg.Text = "The valid from date needs to be earlier than the valid until date<BR>"
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Disables and hides every editing area and tab, then registers a script that alerts Msg and
    ''' closes the window. Msg is placed inside a single-quoted JavaScript string.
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
        ClientScript.RegisterClientScriptBlock(Me.GetType, "GoAway", "<script>alert('" & Msg & "');self.close()</script>")

    End Sub

    ''' <summary>
    ''' Switches the form to read-only: inputs are locked, add-controls are hidden, and the command
    ''' columns are hidden. The ItemDataBound handlers skip command wiring for hidden columns.
    ''' </summary>
    Private Sub DenyEdit()
        divCmdBtns.Visible = False
        txtSubject.ReadOnly = True
        dtStart.Enabled = False
        dtEnd.Enabled = False
        dtValidFrom.Enabled = False
        dtValidUntil.Enabled = False
        txtRemarks.ReadOnly = True
        iddlCategory.Enabled = False
        txtProjectPicker.Enabled = False
        litAddAttendee.Visible = False
        txtNewRecipient.Visible = False
        dgRecipients.Columns(iColAttdCmd).Visible = False

        rlbtnAddReminder.Visible = False
        dgReminders.Columns(iColRmdrCmd).Visible = False

        qafAdd.Visible = False
        dgFiles.Columns(iColFileDel).Visible = False
        dgFiles.Columns(iColFileUpd).Visible = False

        ' LoadMoreDetails and LoadViewMoreDetails check the editor's visibility, so with it hidden
        ' the notes show in the iframe.
        rteComments.Visible = False
        ifrOpenFile.Visible = True
        lockSecurity = True
    End Sub

#End Region

#Region " Action Buttons "


#Region " Save / Cancel / Delete "
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Files are discarded and the window closed only if the temp record was dropped; on
        ' failure the window stays open with the error.
        If CtcComms.TempDelCR(NZInt(ViewState("TempCID"), 0), 5, lblErrMsg.Text) Then
            DiscardFileChanges()

            ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>self.close()</script>")

        End If
    End Sub
#End Region

#Region "Follow up"
    Private Sub btnFollowUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFollowUp.Click
        ' Passes the source CID and the chosen follow-up interval to the client FollowUp function;
        ' a non-numeric choice is sent as 0.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "CloneMe", "<script>FollowUp('" & ViewState("CID") & "','" & NZInt(rdolstFollowupInterval.SelectedValue, 0) & "');</script>")
    End Sub
#End Region


#Region " All Day Event "
    Private Sub lnkAllDay_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lnkAllDay.Click
        ' The calendar days are kept and only the times change, to the configured full-day start
        ' and end. Each value is rebuilt by formatting the date, appending "HH:mm" and parsing
        ' with CDate.
        Dim strdt As String = Format(NZDate(dtStart.SelectedDate), "d MMM yyyy")
        Dim enddt As String = Format(NZDate(dtEnd.SelectedDate), "d MMM yyyy")
        dtStart.SelectedDate = CDate(strdt & " " & Format(CtcComms.FullDayStartTime, "HH:mm"))
        dtEnd.SelectedDate = CDate(enddt & " " & Format(CtcComms.FullDayEndTime, "HH:mm"))
    End Sub
#End Region

    ''' <summary>
    ''' Save order: validate, then fix reminder times, update the temp record, and save security and
    ''' notes. Next the record is checked in for a permanent id, and file removals are committed.
    ''' Registration, repeat, the post-update procedure and any project email use that id. Finally
    ''' the opener is refreshed and the window closed.
    ''' </summary>
    Private Sub btnSaveDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveDetails.Click
        If Not ValidatePage() Then Exit Sub

        Dim TempCID As Integer = NZInt(ViewState("TempCID"), 0)
        ' This overwrites the label with the two dates; on success the window closes, so the text
        ' only stays visible if a later step fails.
        lblErrMsg.Text = dtStart.SelectedDate & " " & dtEnd.SelectedDate

        If dgReminders.Items.Count > 0 Then
            ' This fills in targets only for reminders that LoadReminders reset earlier in this
            ' page session.
            SetReminders(TempCID, txtSubject.Text, dtStart.SelectedDate)
        End If
        Dim CTCJNT As Boolean = CtcComms.TempUpdEventR(TempCID, txtSubject.Text, txtRemarks.Text, dtStart.SelectedDate, dtEnd.SelectedDate, iddlCategory.SelectedValue, _
                              txtProjectPicker.ProjectID, _
                              IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing), _
                               qafAdd.InfoID, lblErrMsg.Text)
        If CTCJNT Then
            SaveSecurity()
            SaveMoreDetails()
            ' Check-in returns the permanent contact id; nothing after this runs unless it is
            ' positive.
            Dim inCTCId As Integer = CtcComms.CheckinCR(TempCID, lblErrMsg.Text)
            If inCTCId > 0 Then
                CommitFileChanges()
                ' Registration and repeat are stored against the permanent id, not the temp one.
                RegisterEvent(inCTCId)
                RepeatEvent(inCTCId)
                'Part EventRepeat. Remove if not using event repeat
                ExecSQLNonQuery("EXEC dbo.spCtc_Calendar_PostAddUpdDel " & inCTCId)

                '53.CALENDAR_EDIT_VIEW_Email when event has been updated and there is project_email notify must be following  
                If Len(txtProjectPicker.ProjectID) > 0 AndAlso _
                NZBool(ExecSQLScalar("SELECT Description FROM tblPJTLookup WHERE LookupCat = 'EmailNotification' AND LookupKey = 'SendOnCalUpdated'", , , ""), False) Then ExecSQLScalar("EXEC  [dbo].[spPJT_SendEmailOnCalendarUpdated] " & SQLQuotes(txtProjectPicker.ProjectID, DBType.DBStringN) & "," & SQLQuotes(inCTCId, DBType.DBStringN))

                ' The opener is told to post back with the "ReloadSchd" target, but only if it is
                ' still open and has __doPostBack.
                ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadSchd',''); } } self.close()</script>")

            End If
        End If
    End Sub
    Private Sub btnDeleteEvent_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDeleteEvent.Click
        Dim TempCID As Integer = NZInt(ViewState("TempCID"), 0)
        ' The temp record is cancelled, then checked in, so the cancellation reaches the permanent
        ' record. Only then is the notes folder deleted and the post-update procedure run.
        If CtcComms.TempCancelCR(TempCID, 5, lblErrMsg.Text) Then
            Dim inCTCId As Integer = CtcComms.CheckinCR(TempCID, lblErrMsg.Text)
            If inCTCId > 0 Then
                KBAPI.DeleteNugget(qafAdd.InfoID, lblErrMsg.Text)

                ExecSQLNonQuery("EXEC dbo.spCtc_Calendar_PostAddUpdDel " & inCTCId)

                ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadSchd',''); } } self.close()</script>")
            End If
        End If
    End Sub
#End Region

#Region " Attendees "
    ''' <summary>
    ''' Rebuilds txtRecipient as a comma-separated list of display names on every bind, clearing it
    ''' at the header row; the list keeps a trailing comma. The remove button gets its temp info id
    ''' only when the command column is visible.
    ''' </summary>
    Private Sub dgRecipients_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgRecipients.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            txtRecipient.Text &= NZStr(e.Item.DataItem("DisplayName"), "") & ","
            If dgRecipients.Columns(iColAttdCmd).Visible Then
                CType(e.Item.FindControl("lbnRepDelete"), LinkButton).CommandArgument = NZInt(e.Item.DataItem("TempContactInfoID"), 0)
            End If
        ElseIf e.Item.ItemType = ListItemType.Header Then
            txtRecipient.Text = ""
        End If
    End Sub

    Private Sub dgRecipients_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRecipients.ItemCommand
        If e.CommandName = "Remove" Then
            ' The attendee list is rebound only after the temp attendee row is deleted.
            If CtcComms.TempDelCtcInfoCR(NZInt(e.CommandArgument, 0), lblErrMsg.Text) Then
                LoadAttendees()
            End If
        End If
    End Sub
#End Region

#Region " Reminders "
    ''' <summary>
    ''' A reminder whose target time has passed cannot be deleted: its button is disabled and
    ''' relabelled "Past". Future ones carry the reminder's temp id as the command argument.
    ''' </summary>
    Private Sub dgReminders_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgReminders.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If dgReminders.Columns(iColRmdrCmd).Visible Then
                Dim lSend As System.Web.UI.WebControls.LinkButton = e.Item.FindControl("lbtnDelete")
                If NZDate(e.Item.DataItem("TargetDate"), Now()) < Now Then
                    lSend.Enabled = False
                    lSend.Text = "Past"
                Else
                    lSend.CommandArgument = NZInt(e.Item.DataItem("TempCID"), 0)
                End If
            End If
        End If
    End Sub
    Private Sub dgReminders_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgReminders.ItemCommand
        If e.CommandName = "DeleteReminder" Then
            ' Deleting a reminder only sets its temp status to the cancelled key; all other update
            ' arguments are left empty.
            If CtcComms.TempUpdCR(NZInt(e.CommandArgument, 0), , , , , , , , , , , , , , _
                                  CtcComms.EventCancelledKey, , , , , , , , , , _
                                  lblErrMsg.Text) Then
                LoadReminders()
            End If
        End If
    End Sub
#End Region

#Region " Security "
    Private Sub dgSecurity_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgSecurity.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' In view mode DenyEdit has already set lockSecurity, so every target picker renders
            ' read-only.
            CType(e.Item.FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox).ReadOnly = lockSecurity
        End If
    End Sub
#End Region

#Region " Attendance"
    Private Sub txtNewRecipient_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtNewRecipient.OnChange
        ' Only a picked role (id above 0) is added. After a successful add, the picker resets to
        ' -1 so the same role is not added again on the next change.
        If txtNewRecipient.RoleID > 0 Then
            If CtcComms.AddAttendee(NZInt(ViewState("TempCID"), 0), txtNewRecipient.RoleID, lblErrMsg.Text) > 0 Then
                txtNewRecipient.RoleID = -1
                LoadAttendees()
            End If
        End If
    End Sub
#End Region

#Region " Files "
    Private Sub rdolstFileFilter_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rdolstFileFilter.SelectedIndexChanged
        ' Rebinds the files grid with the newly selected filter.
        LoadFiles(qafAdd.InfoID)
    End Sub
    Private Sub dgFiles_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Select Case e.CommandName
            Case "Delete"
                ' Delete only marks the file, and LoadFiles then hides it through ItemDataBound.
                ' The real delete waits for CommitFileChanges on save.
                UpdateDelFilesList(e.CommandArgument)
                LoadFiles(qafAdd.InfoID)
            Case "Download"
                KBAPI.DownloadFile(NZInt(e.CommandArgument, 0), False, "")
        End Select
    End Sub
    Private Sub dgFiles_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemCreated
        ' Set event handel for dynamically created Items. Need to do this at item created, not item databound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' On postbacks the grid rebuilds its items from view state without ItemDataBound.
            ' Attaching the handler here makes sure each row's upload control raises
            ' qafAdd_OnFileUpdated.
            AddHandler CType(e.Item.FindControl("qafUpdate"), iKnowledgeBase.QuickAttachFile).OnFileUploaded, AddressOf qafAdd_OnFileUpdated
        End If
    End Sub
    Private Sub dgFiles_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' A file marked for removal stays in the data but is not shown.
            If InStr("|" & ViewState("DelFileIDs"), "|" & NZInt(e.Item.DataItem("FileID"), 0) & "|") > 0 Then
                e.Item.Visible = False
            End If
            ' The row's current file id is stored on its upload control, so a replacement can mark
            ' the old file for removal.
            CType(e.Item.FindControl("qafUpdate"), iKnowledgeBase.QuickAttachFile).Attributes("OFileID") = NZInt(e.Item.DataItem("FileID"), 0)
        End If

    End Sub
    Private Sub qafAdd_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafAdd.OnFileUploaded
        ' The new upload is recorded so Cancel can delete it again.
        UpdateAddedFilesList(qafAdd.SavedFileID)
        LoadFiles(qafAdd.InfoID)
    End Sub
    Private Sub qafAdd_OnFileUpdated(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim oFile As iKnowledgeBase.QuickAttachFile = CType(sender, iKnowledgeBase.QuickAttachFile)
        ' A replaced file works like a remove plus an add: the old id waits for save and the new
        ' id waits for a possible cancel.
        UpdateDelFilesList(NZInt(oFile.Attributes("OFileID"), 0))
        UpdateAddedFilesList(oFile.SavedFileID)
        LoadFiles(oFile.InfoID)
    End Sub
#End Region

#Region " Format the date for event repeat Subject "
    ''' <summary>
    ''' Replaces one placeholder with a value from dtStart, checked in order: |dddd| (weekday name),
    ''' |d| (day number), |mmmd| (e.g. "Mar 5"). Only the first kind found is replaced. For example,
    ''' "Every |dddd|" with a Tuesday start becomes "Every Tuesday".
    ''' </summary>
    Private Function dteFormat(ByVal Value As String) As String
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

#Region " Attendance "
    Private Sub LoadAttendanceType()
        ' The dropdown gets its connection string before Populate. Its first item is the "Select
        ' Attendance Type" prompt with value "-1".
        ddlAttendanceType.ConnectionString = modData.ConnStr
        ddlAttendanceType.Populate(True, "Select Attendance Type", "-1")
    End Sub
#End Region

#Region " Event Registration "
    Private Sub LoadRegisteredEvent()
        ' ContactID comes from ViewState CID when set, otherwise from the CID query value. View
        ' mode does not store CID in ViewState, and Duplicate or Follow-up read the source event's
        ' settings. New events resolve to 0.
        Dim Att As New CtcAttendanceSetup With {.ContactID = NZInt(ViewState("CID"), NZInt(Request.QueryString("CID"), 0))}
        Att.getRegisteredAttendanceEvent()
        chkShowAsAttendanceAgenda.Checked = Att.ShowAsEventAttendance : chkLockEventDate.Checked = Att.AttendanceEventDateLock
        ' The saved attendance type is selected only if it exists in the dropdown, which is why
        ' LoadAttendanceType must run first.
        If ddlAttendanceType.Items.FindByValue(NZStr(Att.AttendanceType, "")) IsNot Nothing Then ddlAttendanceType.SelectedValue = Att.AttendanceType
        'Activities to perform on page load
        Dim Reg As New CtcEventRegistration With {.ContactID = NZInt(ViewState("CID"), NZInt(Request.QueryString("CID"), 0))}
        Reg.getRegisteredEvent()
        ' Validity dates are assigned only when the loaded value is not Nothing, so empty values
        ' leave the pickers untouched.
        If Reg.ValidFrom <> Nothing Then dtValidFrom.SelectedDate = Reg.ValidFrom
        If Reg.ValidTo <> Nothing Then dtValidUntil.SelectedDate = Reg.ValidTo
    End Sub
    Private Sub RegisterEvent(ByVal ContactID As Integer)
        ' Attendance settings are saved against the permanent id from check-in.
        Dim Att As New CtcAttendanceSetup With {.ContactID = ContactID, .ShowAsEventAttendance = chkShowAsAttendanceAgenda.Checked, .AttendanceEventDateLock = chkLockEventDate.Checked, .AttendanceType = ddlAttendanceType.SelectedValue}
        Att.setAttendanceEvent()
        ' Activities to perform on save
        Dim Reg As New CtcEventRegistration With {.ContactID = ContactID, .ValidFrom = dtValidFrom.SelectedDate.GetValueOrDefault(), .ValidTo = dtValidUntil.SelectedDate.GetValueOrDefault()}
        ' Registration is removed when both validity dates are empty; otherwise it is saved, with
        ' an empty date passed as its default value.
        If dtValidFrom.IsEmpty AndAlso dtValidUntil.IsEmpty Then Reg.DeleteRegisterEvent() Else Reg.setRegisterEvent()
    End Sub
#End Region

    Private Sub LoadEventRepeat()
        ' Uses the same CID fallback as LoadRegisteredEvent. The list is repopulated each time,
        ' and its text is rewritten by dteFormat for the current start date.
        Dim Rep As New CtcEventRepeat With {.RepeatContactID = NZInt(ViewState("CID"), NZInt(Request.QueryString("CID"), 0))}
        Rep.getEventRepeats()
        ddlERepType.Populate()
        For Each li As ListItem In ddlERepType.Items : li.Text = dteFormat(li.Text) : Next
        ' The saved repeat type is selected, and the repeat start label shows the current start
        ' date.
        ddlERepType.SelectedValue = Rep.RepeatType
        lblStartRepeatDate.Text = Format(dtStart.SelectedDate, "d MMM yyyy")
    End Sub
    Private Sub RepeatEvent(ByVal ContactID As Integer)
        ' A missing or non-numeric selection is stored as repeat type 0 against the permanent id.
        Dim Rep As New CtcEventRepeat With {.RepeatContactID = ContactID, .RepeatType = NZInt(ddlERepType.SelectedValue, 0)}
        Rep.SetRepeatEvent()
    End Sub

    'Function to dtermine wether to hyperlink, virtual directory/attendance status count.
    Public Function CalendarAttendanceView() As Boolean
        ' Counts lookup rows with permission 4. The condition appended from
        ' Session("recipientstring") is used as raw SQL text. The count goes through NZBool with a
        ' default of False.
        Dim sSQL As String = "SELECT Count(Permission) FROM " & _
                             " (SELECT LookupKey as Permission,Description as Target FROM tblCtcLookup WHERE LookupCat='CtcAttView') AttendanceSetupSecurity " & _
                             " WHERE Permission =  4 AND " & Session("recipientstring")
        Return NZBool(ExecSQLScalar(sSQL, , , ""), False)
    End Function

    'Function to show or hide the attendance count column header/count information.
    Public Sub ViewSetUp()
        ' The registration tab is shown only when CalendarAttendanceView returns True.
        lbnReg.Visible = CalendarAttendanceView()
    End Sub

End Class

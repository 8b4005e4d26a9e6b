' Code-behind for a popup page that creates, edits, duplicates or follows up a task record, or
' shows it read-only. On first load PrepForEdit reads the query string to choose an EditMode. It
' gets a record ID from a checkout call and keeps it in ViewState("TempCID"), then fills the
' fields, attendees, reminders, comment file and security grids through the Temp* calls. When an
' edit checkout gives no ID, the page locks its controls and PrepForView reads the same data by
' CID through the non-Temp calls. Later postbacks change attendees, reminders and files against
' TempCID. File adds and deletes build up as pipe-delimited ID lists in ViewState until Save or
' Cancel. Save checks the record in and tells the opener window to reload before closing.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports draraVel.CtcComms
Imports iKnowledgeBase
Imports iKnowledgeBase.KBAPI
Imports draraVel.draraVel

Public Class TaskDetails
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Stored in ViewState("EditMode") by PrepForEdit and read by LoadContactMainData to choose the
    ''' loader. Followup is the only mode that skips copying dates, and Edit is the only mode that
    ''' gets the lock-refresh script.
    ''' </summary>
    Enum EditMode
        [New] = 0
        Edit = 1
        Duplicate = 2
        Followup = 3
    End Enum

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblErrorMsg As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Column indexes of the command columns in the recipient, reminder and file grids. DenyEdit
    ''' hides these columns, and the ItemDataBound handlers check whether they are visible before
    ''' wiring up row commands.
    ''' </summary>
    Dim iColAttdCmd As Short = 4
    Dim iColRmdrCmd As Short = 3
    Dim iColFileDel As Short = 5
    Dim iColFileUpd As Short = 6
    ''' <summary>
    ''' Set only by DenyEdit and read by dgSecurity_ItemDataBound. Being a plain field, it lasts for
    ''' one request, so it matters only on the first load that binds the read-only view.
    ''' </summary>
    Dim lockSecurity As Boolean

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' PrepForEdit returns the TempCID when setup succeeds, 0 when the ID is invalid or a non-edit
    ''' checkout fails, and -1 when an edit checkout fails. Each result leads to its own branch
    ''' below.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim iCID As Integer

        If Not IsPostBack Then
            OverrideLbnClickJS()

            LoadStatusOptions()
            LoadCategories()
            iCID = PrepForEdit()
            If iCID > 0 Then
                ' The reminder popup gets the TempCID, so new reminders attach to the record being
                ' edited and not to the stored one.
                rlbtnAddReminder.URL = "Task_AddReminders.aspx?TCID=" & NZInt(ViewState("TempCID"), 0)
                btnClose.Visible = False
                tblTaskDatesView.Visible = False
            ElseIf iCID = 0 Then
                ' lblErrMsg.Text holds whatever messages PrepForEdit gathered, and it is shown in
                ' a browser alert before the window closes.
                DenyAccess(lblErrMsg.Text)
            ElseIf iCID < 0 Then
                ' The edit checkout failed, so the checkout message is cleared and replaced by
                ' whatever CheckLock reports for the stored record. The page then falls back to a
                ' read-only view of it.
                lblErrMsg.Text = ""
                CheckLock(NZInt(Request.QueryString("CID"), 0), 0, lblErrMsg.Text)
                DenyEdit()
                PrepForView()
            End If
            divMoreDetails.Visible = False
        Else
            ' These event targets come from client script calling __doPostBack with these names,
            ' not from a server control.
            If Request("__EventTarget") = "ReloadReminders" Then
                LoadReminders()
            ElseIf Request("__EventTarget") = "LoadCatMod" Then
                RedirectToModPage()
            End If
        End If

        ' it cant be also while duplicating - hence the check for Edit Mode
        If ViewState("EditMode") = EditMode.Edit AndAlso NZInt(ViewState("TempCID"), 0) > 0 Then
            Dim sScript As String
            ' RecordLockDurationMSecs and the original CID are passed to the client RefreshLock
            ' function. This block is registered on every request in edit mode, not just the
            ' first.
            sScript = "<script>RefreshLock(" & RecordLockDurationMSecs & ", " & NZInt(Request.QueryString("CID"), 0) & ")</script>"
            ClientScript.RegisterClientScriptBlock(Me.GetType, "FlagAccess", sScript)
        End If
    End Sub

    Private Sub lbnMain_Click(sender As Object, e As EventArgs) Handles lbnMain.Click
        divMoreDetails.Visible = False
        ' hSTabLink keeps the selected tab index (0 main, 1 details, 2 files, 3 security) for the
        ' client script.
        hSTabLink.Value = 0

        OverrideLbnClickJS()
    End Sub

    Private Sub lbnApptDetails_Click(sender As Object, e As EventArgs) Handles lbnApptDetails.Click
        ' The details tab is the only one that makes divMoreDetails visible on the server. The
        ' other tabs are then switched back to posting back, so they can hide it again.
        divMoreDetails.Visible = True
        hSTabLink.Value = 1

        RestoreLbnClickJS()
    End Sub

    Private Sub lbnFiles_Click(sender As Object, e As EventArgs) Handles lbnFiles.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 2

        OverrideLbnClickJS()
    End Sub

    Private Sub lbnSec_Click(sender As Object, e As EventArgs) Handles lbnSec.Click
        divMoreDetails.Visible = False
        hSTabLink.Value = 3

        OverrideLbnClickJS()
    End Sub

    ''' <summary>
    ''' Makes the main, files and security tabs switch on the client through toggleTab without
    ''' posting back. This works only while divMoreDetails is hidden on the server.
    ''' </summary>
    Private Sub OverrideLbnClickJS()
        lbnMain.Attributes("onclick") = "toggleTab(0);return false;"
        lbnFiles.Attributes("onclick") = "toggleTab(2);return false;"
        lbnSec.Attributes("onclick") = "toggleTab(3);return false;"
    End Sub

    ''' <summary>
    ''' Removing the client handlers makes these tabs post back again, so their Click handlers run
    ''' and hide divMoreDetails.
    ''' </summary>
    Private Sub RestoreLbnClickJS()
        lbnMain.Attributes.Remove("onclick")
        lbnFiles.Attributes.Remove("onclick")
        lbnSec.Attributes.Remove("onclick")
    End Sub

    ''' <summary>
    ''' The query keys are checked in a fixed order: CID, DCID, FCID, TCID, then none. The first key
    ''' present wins. Reaching VEnd returns the Integer default of 0.
    ''' </summary>
    Private Function PrepForEdit() As Integer
        Dim iCID As Integer

        If Len(Request.QueryString("CID")) > 0 Then
            iCID = NZInt(Request.QueryString("CID"), 0)
            If iCID > 0 Then
                ' Edit checks out the record itself. The returned ID is what all later Temp*
                ' calls, saves and the check-in use.
                ViewState("TempCID") = CheckoutCR(iCID, 5, lblErrMsg.Text)
                ViewState("CID") = iCID
                ViewState("EditMode") = EditMode.Edit
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                GoTo VEnd
            End If

        ElseIf Len(Request.QueryString("DCID")) > 0 Then
            iCID = NZInt(Request.QueryString("DCID"), 0)
            If iCID > 0 Then
                ' Duplicate and Followup both take a copy of the source record. They differ only
                ' in the EditMode stored, which later decides whether dates are loaded.
                ViewState("TempCID") = CheckoutCopyCR(iCID, 0, lblErrMsg.Text)
                ViewState("CID") = iCID
                ViewState("EditMode") = EditMode.Duplicate

                ' Every path except a CID edit hides Delete and Duplicate.
                btnDeleteEvent.Visible = False
                btnDuplicate.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                GoTo VEnd
            End If

        ElseIf Len(Request.QueryString("FCID")) > 0 Then
            iCID = NZInt(Request.QueryString("FCID"), 0)
            If iCID > 0 Then
                ViewState("TempCID") = CheckoutCopyCR(iCID, 0, lblErrMsg.Text)
                ViewState("CID") = iCID
                ViewState("EditMode") = EditMode.Followup

                btnDeleteEvent.Visible = False
                btnDuplicate.Visible = False
            Else
                lblErrMsg.Text &= "<LI>Invalid Contact ID"
                GoTo VEnd
            End If

        ElseIf Len(Request.QueryString("TCID")) > 0 Then ' Return from the category page, as CalendarDetails does
            ' A return from a category page passes back the ID it was given, so this path reuses
            ' it without a new checkout and leaves ViewState("CID") unset.
            ViewState("TempCID") = NZInt(Request.QueryString("TCID"), 0)
            ViewState("EditMode") = EditMode.Edit
            btnDeleteEvent.Visible = False
            btnDuplicate.Visible = False

        Else
            Dim iTempID As Integer
            ' With no ID in the query string, a new record is checked out from the
            ' "DefaultWrkTask" default.
            iTempID = CheckoutNewCR("DefaultWrkTask", 5, lblErrMsg.Text)
            ViewState("TempCID") = iTempID
            ViewState("EditMode") = EditMode.New

            btnDeleteEvent.Visible = False
            btnDuplicate.Visible = False
        End If

        ' A failed checkout in Edit mode (CID or TCID path) returns -1, which leads to the
        ' read-only view. Other failed modes return 0, which denies access.
        If NZInt(ViewState("TempCID"), 0) < 1 Then
            If ViewState("EditMode") = EditMode.Edit Then
                Return -1
            Else
                GoTo VEnd
            End If
        End If

        ' Order matters: LoadContactMainData sets qafAdd.InfoID, which LoadMoreDetails then uses
        ' to decide whether to create or load the comment nugget.
        LoadContactMainData()
        LoadReminders()
        LoadMoreDetails()
        LoadSecurity()
        Return NZInt(ViewState("TempCID"), 0)

VEnd:
    End Function

    Private Sub PrepForView()
        LoadViewContactMainData()
        LoadViewReminders()
        LoadViewMoreDetails()
        LoadViewSecurity()
    End Sub

    Private Sub LoadViewContactMainData()
        LoadViewDataIntoFields()
        LoadViewAttendees()
    End Sub

    ''' <summary>
    ''' Read-only counterpart of LoadDataIntoFields. It reads the stored record by CID with GetCR
    ''' and shows the dates as label text, not in pickers.
    ''' </summary>
    Private Sub LoadViewDataIntoFields(Optional IgnoreDates As Boolean = False)
        Dim tmpDT As DataTable = Nothing
        Dim iCID As Integer

        iCID = NZInt(Request.QueryString("CID"), 0)
        If GetCR(iCID, tmpDT, lblErrMsg.Text) > 0 Then
            If Not tmpDT Is Nothing Then
                txtSubject.Text = NZStr(tmpDT.Rows(0)("Subject"), "")

                AssignDDLValue(NZStr(tmpDT.Rows(0)("OStatus"), ""), iddlStatus)
                lblStatus.Text = iddlStatus.SelectedItem.Text
                AssignDDLValue(NZStr(tmpDT.Rows(0)("Category"), ""), iddlCategory, True, NZStr(tmpDT.Rows(0)("Category"), ""))
                If IgnoreDates Then
                    hfldBeginOnDateFlag.Value = 0
                    hfldDueDateFlag.Value = 0
                Else
                    ' A missing date comes back from NZDate as the midnight default. Each label
                    ' then shows a placeholder ("Immediately", "None" or "-") in place of a
                    ' formatted "dd MMM yyyy hh:mm tt" value.
                    lblToBeginDate.Text = IIf(NZDate(tmpDT.Rows(0)("TargetDate"), #12:00:00 AM#) = #12:00:00 AM#, "Immediately" _
                                                   , Format(NZDate(tmpDT.Rows(0)("TargetDate"), #12:00:00 AM#), "dd MMM yyyy hh:mm tt"))
                    lblDueDate.Text = IIf(NZDate(tmpDT.Rows(0)("EndDate"), #12:00:00 AM#) = #12:00:00 AM# _
                                                   , "None", Format(NZDate(tmpDT.Rows(0)("EndDate"), #12:00:00 AM#), "dd MMM yyyy hh:mm tt"))

                    lblStartDate.Text = IIf(NZDate(tmpDT.Rows(0)("ActualStartDate"), #12:00:00 AM#) = #12:00:00 AM# _
                                                   , "-", Format(NZDate(tmpDT.Rows(0)("ActualStartDate"), #12:00:00 AM#), "dd MMM yyyy hh:mm tt"))
                    lblEndDate.Text = IIf(NZDate(tmpDT.Rows(0)("ActualEndDate"), #12:00:00 AM#) = #12:00:00 AM# _
                                                   , "-", Format(NZDate(tmpDT.Rows(0)("ActualEndDate"), #12:00:00 AM#), "dd MMM yyyy hh:mm tt"))
                End If
                txtRemarks.Text = NZStr(tmpDT.Rows(0)("Message"), "")
                txtProjectPicker.ProjectID = NZStr(tmpDT.Rows(0)("ProjectID"), "")

                qafAdd.InfoID = NZInt(tmpDT.Rows(0)("InfoID"), -1)
                ' An InfoID of 0 is changed to -1, so LoadFiles exits early and LoadMoreDetails
                ' treats the record as having no nugget.
                If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1
                LoadFiles(qafAdd.InfoID)
            End If
        End If
    End Sub

    Private Sub LoadViewAttendees()
        Dim tmpDT As DataTable = Nothing, iCID As Integer

        iCID = NZInt(Request.QueryString("CID"), 0)
        GetCRCtcInfo(iCID, tmpDT)
        If Not tmpDT Is Nothing Then
            dgRecipients.DataSource = tmpDT
            dgRecipients.DataBind()
        End If
    End Sub

    Private Sub LoadViewReminders()
        Dim tmpDT As DataTable = Nothing, iCID As Integer

        iCID = NZInt(Request.QueryString("CID"), 0)
        GetCRsForParentCR(iCID, tmpDT)
        If Not tmpDT Is Nothing Then
            dgReminders.DataSource = tmpDT
            dgReminders.DataBind()
        End If
        ' The grid is hidden when nothing is bound. That includes a null table, when Items keeps
        ' its earlier count.
        dgReminders.Visible = dgReminders.Items.Count > 0
    End Sub

    Private Sub LoadViewMoreDetails()
        ' Read-only mode shows event.txt from the record's nugget in an iframe instead of the
        ' rich-text editor. It depends on qafAdd.InfoID, which LoadViewDataIntoFields sets earlier
        ' in PrepForView.
        ifrOpenFile.Attributes("src") = GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
    End Sub

    Private Sub LoadViewSecurity()
        Dim tmpDT As DataTable = Nothing

        If GetSecurity(NZInt(Request.QueryString("CID"), 0), tmpDT, True) > 0 Then
            dgSecurity.DataSource = tmpDT
            dgSecurity.DataBind()
        End If
    End Sub

    Private Sub LoadContactMainData()
        Select Case CInt(ViewState("EditMode"))
            ' Edit and Duplicate load every field from the checked-out record. Followup passes
            ' True, so no dates are copied and both date flags are "0".
            Case EditMode.Edit, EditMode.Duplicate
                LoadDataIntoFields()
                LoadAttendees()
            Case EditMode.Followup
                LoadDataIntoFields(True)
                LoadAttendees()
            Case EditMode.New
                'off the link
                ViewState("ProjectID") = NZStr(Request.QueryString("PJID"), "")
                If Len(ViewState("ProjectID")) > 0 Then
                    txtProjectPicker.ProjectID = ViewState("ProjectID")
                    AddAttendees(NZInt(ViewState("TempCID"), 0), iProject.iProject.GetProjectRoles2(txtProjectPicker.ProjectID, "draraVel", lblErrMsg.Text), lblErrMsg.Text)
                Else
                    AddAttendee(NZInt(ViewState("TempCID"), 0), IIf(NZInt(Request.QueryString("RID"), 0) > 0, NZInt(Request.QueryString("RID"), 0), GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickOrganisation)), lblErrMsg.Text)
                End If
                LoadDefaultIntoFields()
                LoadAttendees()
        End Select
    End Sub

    ''' <summary>
    ''' Fills the editable controls from the checked-out record through TempGetCR, using only the
    ''' first row.
    ''' </summary>
    Private Sub LoadDataIntoFields(Optional IgnoreDates As Boolean = False)
        Dim tmpDT As DataTable = Nothing

        If TempGetCR(NZInt(ViewState("TempCID"), 0), tmpDT, lblErrMsg.Text) > 0 Then
            If Not tmpDT Is Nothing Then
                txtSubject.Text = NZStr(tmpDT.Rows(0)("Subject"), "")

                AssignDDLValue(NZStr(tmpDT.Rows(0)("OStatus"), ""), iddlStatus)
                AssignDDLValue(NZStr(tmpDT.Rows(0)("Category"), ""), iddlCategory, True, NZStr(tmpDT.Rows(0)("Category"), ""))

                ViewState("InitialStatus") = iddlStatus.SelectedValue
                If IgnoreDates Then
                    hfldBeginOnDateFlag.Value = 0
                    hfldDueDateFlag.Value = 0
                Else
                    'Setting the default value for task start on date to current date. This fix is made based on the fact that if no date is
                    'provide then only event disaply in the task list for 24years
                    dtToBeginOnDate.SelectedDate = NZDate(tmpDT.Rows(0)("TargetDate"), DateAdd(DateInterval.Minute, -(DateAndTime.Minute(Now) Mod 30), Now))

                    dtDueDate.SelectedDate = NZDate(tmpDT.Rows(0)("EndDate"))
                    dtStartDate.SelectedDate = NZDate(tmpDT.Rows(0)("ActualStartDate"))
                    dtEndDate.SelectedDate = NZDate(tmpDT.Rows(0)("ActualEndDate"))

                    ' The flags record whether a date was stored. Save sends the picker date only
                    ' when its flag is "1", so a begin date that was only defaulted above is not
                    ' saved unless the client sets the flag.
                    hfldBeginOnDateFlag.Value = IIf(NZDate(tmpDT.Rows(0)("TargetDate")) = #12:00:00 AM#, "0", "1")
                    hfldDueDateFlag.Value = IIf(dtDueDate.SelectedDate Is Nothing, "0", "1")
                End If

                txtRemarks.Text = NZStr(tmpDT.Rows(0)("Message"), "")
                txtProjectPicker.ProjectID = NZStr(tmpDT.Rows(0)("ProjectID"), "")

                qafAdd.InfoID = NZInt(tmpDT.Rows(0)("InfoID"), -1)
                If qafAdd.InfoID = 0 Then qafAdd.InfoID = -1
                LoadFiles(qafAdd.InfoID)

            End If
        End If
    End Sub

    Private Sub LoadDefaultIntoFields()
        Dim oNow As DateTime

        txtSubject.Text = ""

        ' Same half-hour rounding as LoadDataIntoFields. It is used for the begin date and as the
        ' fallback when the query string has no usable "Date" for the due date.
        oNow = DateAdd(DateInterval.Minute, -(DateAndTime.Minute(Now) Mod 30), Now)

        dtToBeginOnDate.SelectedDate = DateAdd(DateInterval.Minute, -(DateAndTime.Minute(Now) Mod 30), Now)
        dtDueDate.SelectedDate = NZDate(Request.QueryString("Date"), oNow)

        txtRemarks.Text = ""
    End Sub

    Private Sub LoadStatusOptions()
        iddlStatus.ConnectionString = ConnStr
        iddlStatus.DataTextField = "Description"
        iddlStatus.DataValueField = "LookupKey"
        iddlStatus.Populate()
    End Sub

    Private Sub LoadCategories()
        Dim CatUrl As String = String.Empty
        Dim tmpCatDT As DataTable = Nothing
        Dim sScript As String = String.Empty
        Dim i As Int16 = Nothing
        GetCategoriesForScope("T", tmpCatDT)
        If Not tmpCatDT Is Nothing Then
            ' Builds two parallel lists offset by one, so that index 0 matches the blank item
            ' inserted at position 0 of the dropdown. For example, categories A (with a URL) and B
            ' (without) give the client array ['','1',''] and a ViewState value that splits into
            ' "", A's absolute URL, "", "". Dropdown index 1 then picks A's URL.
            ViewState("CatURLs") = "|"
            For i = 0 To tmpCatDT.Rows.Count - 1
                sScript = NZStr(tmpCatDT.Rows(i)("RelativeURL"), "")
                If Len(Trim(sScript)) > 0 Then
                    CatUrl = CatUrl & ",'1'"
                    ViewState("CatURLs") &= GetAbsPath(True, True) & Replace(sScript, "'", "\'") & "|"
                Else
                    CatUrl = CatUrl & ",''"
                    ViewState("CatURLs") &= "|"
                End If
            Next
            litCatURLS.Text = "<script>var CatURLs = [''" + CatUrl + "]</script>"

            iddlCategory.DataSource = tmpCatDT
            iddlCategory.DataTextField = "Category"
            iddlCategory.DataValueField = "CategoryID"
            iddlCategory.DataBind()
            ' The blank first item shifts every category to its row index plus one, and the
            ' CatURLs offset above is built to match.
            iddlCategory.Items.Insert(0, New ListItem(""))
        End If
    End Sub

    Private Sub LoadAttendees()
        Dim tmpDT As DataTable = Nothing

        TempGetCRCtcInfo(NZInt(ViewState("TempCID"), 0), tmpDT)
        If Not tmpDT Is Nothing Then
            dgRecipients.DataSource = tmpDT
            dgRecipients.DataBind()
        End If
    End Sub

    Private Sub LoadReminders()
        Dim tmpDT As DataTable = Nothing

        TempGetCRsForParentCR(NZInt(ViewState("TempCID"), 0), tmpDT, , "X")
        If Not tmpDT Is Nothing Then
            dgReminders.DataSource = tmpDT
            dgReminders.DataBind()
        End If
        ' Also called when a postback targets "ReloadReminders", so the grid rebinds from the
        ' checked-out record after the reminder popup changes it.
        dgReminders.Visible = dgReminders.Items.Count > 0
    End Sub

    Private Sub LoadMoreDetails()
        ' rteComments is visible only in editable mode. There the comment file is edited inline, a
        ' nugget is created on demand, and the new InfoID is adopted for the file controls.
        If rteComments.Visible Then
            ifrOpenFile.Visible = False
            If qafAdd.InfoID < 1 Then
                If rteComments.NewNugget(lblErrMsg.Text) > 0 Then qafAdd.InfoID = rteComments.InfoID
            ElseIf Not rteComments.LoadNugget(qafAdd.InfoID, lblErrMsg.Text) Then
                ' If an existing nugget fails to load, the method stops here, leaving event.txt
                ' neither loaded nor created.
                Exit Sub
            End If

            ' Loads event.txt when the nugget already has it. Otherwise it saves an empty
            ' event.txt, so SaveMoreDetails can later overwrite it.
            If KBAPI.SearchForSpecificFilenameInNugget(qafAdd.InfoID, "event.txt", lblErrMsg.Text) > 0 Then
                rteComments.LoadFile("event.txt", lblErrMsg.Text)
            Else
                rteComments.SaveFileAsNew("event.txt", lblErrMsg.Text)
            End If
        Else
            ifrOpenFile.Attributes("src") = GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?iid=" & qafAdd.InfoID & "&fn=event.txt"
        End If
    End Sub

    Private Sub LoadSecurity()
        Dim tmpDT As DataTable = Nothing

        If GetTempSecurity(NZInt(ViewState("TempCID"), 0), tmpDT, True) > 0 Then
            dgSecurity.DataSource = tmpDT
            dgSecurity.DataBind()
        End If
    End Sub

    Private Sub LoadFiles(ByVal InfoID As Integer)
        Dim tmpDT As DataTable
        Dim FilterExt As String = String.Empty
        Dim MatchAnyExt As Boolean

        ' A negative InfoID means no nugget, so the grid keeps whatever it showed before.
        If InfoID < 0 Then Exit Sub
        ' The radio filter picks the extensions passed to GetNuggetFilesDT. "Images" and
        ' "Documents" give comma lists, "Attachments" gives an empty list, and any other value
        ' sets MatchAnyExt to True.
        Select Case rdolstFileFilter.SelectedValue
            Case "Attachments" : MatchAnyExt = False
            Case "Images" : MatchAnyExt = False : FilterExt = "jpg,gif,png,jpeg,bmp"
            Case "Documents" : MatchAnyExt = False : FilterExt = "doc,txt,pdf,htm,html"
            Case Else : MatchAnyExt = True
        End Select

        tmpDT = Nothing
        GetNuggetFilesDT(InfoID, tmpDT, MatchAnyExt, FilterExt, lblErrMsg.Text)
        If Not tmpDT Is Nothing Then
            dgFiles.DataSource = tmpDT
            dgFiles.DataBind()
        End If
        ' lblNoAttachments is shown exactly when the file grid has no rows.
        dgFiles.Visible = dgFiles.Items.Count > 0
        lblNoAttachments.Visible = Not dgFiles.Visible
    End Sub

    ''' <summary>
    ''' Runs on the "LoadCatMod" postback. It saves the current field values to the checked-out
    ''' record with the same arguments as Save, so the category page and the later return through
    ''' the TCID path find them.
    ''' </summary>
    Private Sub RedirectToModPage()
        Dim iCID As Integer, strURL() As String

        iCID = NZInt(ViewState("TempCID"), 0)
        If TempUpdTaskR(iCID _
                         , txtSubject.Text _
                         , txtRemarks.Text _
                         , IIf(hfldBeginOnDateFlag.Value = "1", dtToBeginOnDate.SelectedDate, Nothing) _
                         , IIf(hfldDueDateFlag.Value = "1", dtDueDate.SelectedDate, Nothing) _
                         , iddlCategory.SelectedValue _
                         , txtProjectPicker.ProjectID _
                         , CStr(IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing)) _
                         , iddlStatus.SelectedValue _
                         , NZDate(dtStartDate.SelectedDate) _
                         , NZDate(dtEndDate.SelectedDate) _
                         , qafAdd.InfoID _
                         , lblErrMsg.Text) Then

            SaveSecurity()
            SaveMoreDetails()
        End If

        ' redirect because the category could have been modified
        strURL = Split(ViewState("CatURLs"), "|")
        If strURL.Length > iddlCategory.SelectedIndex Then
            ' The current query string is kept and TCID is added, so returning from the category
            ' page lands in the TCID branch of PrepForEdit with this record.
            Response.Redirect(strURL(iddlCategory.SelectedIndex) & "?" & Request.ServerVariables("QUERY_STRING") & "&TCID=" & iCID)
        End If
    End Sub

    Private Sub SaveSecurity()
        Dim i As Integer, iTCID As Integer, iPID As Integer, sTarget As String

        iTCID = NZInt(ViewState("TempCID"), 0)
        ' Each security row's permission comes from the grid's DataKeys and its target from the
        ' picker text box. Both are written to the checked-out record, one call per row.
        For i = 0 To dgSecurity.Items.Count - 1
            iPID = NZInt(dgSecurity.DataKeys(i), 0)
            sTarget = CType(dgSecurity.Items(i).FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox).Text
            TempSecurityUpdate(iTCID, CType(iPID, Permission), sTarget, lblErrMsg.Text)
        Next
    End Sub

    Private Sub SaveMoreDetails()
        rteComments.SaveFileOverwrite("event.txt", lblErrMsg.Text)
    End Sub

    Private Sub UpdateDelFilesList(ByVal FileID As Integer)
        ' Appends "id|" to a pipe-delimited list, ignoring non-positive IDs. For example, 12 then
        ' 15 gives "12|15|".
        If FileID > 0 Then ViewState("DelFileIDs") &= FileID & "|"
    End Sub

    Private Sub UpdateAddedFilesList(ByVal FileID As Integer)
        If FileID > 0 Then ViewState("AddedFileIDs") &= FileID & "|"
    End Sub

    ''' <summary>
    ''' Deletes every file uploaded during this session, including replacement uploads, when the
    ''' edit is cancelled. Split leaves a trailing empty entry, which NZInt turns into 0.
    ''' </summary>
    Private Sub DiscardFileChanges()
        Dim arrFiles() As String, i As Integer
        arrFiles = Split(ViewState("AddedFileIDs"), "|")
        For i = 0 To arrFiles.Length - 1
            DelNuggetFile(qafAdd.InfoID, NZInt(arrFiles(i), 0), lblErrMsg.Text)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the files the user marked for deletion. It runs only after a successful check-in, so
    ''' until then those files are only hidden in the grid.
    ''' </summary>
    Private Sub CommitFileChanges()
        Dim arrFiles() As String, i As Integer
        arrFiles = Split(ViewState("DelFileIDs"), "|")
        For i = 0 To arrFiles.Length - 1
            DelNuggetFile(qafAdd.InfoID, NZInt(arrFiles(i), 0), lblErrMsg.Text)
        Next
    End Sub

    ''' <summary>
    ''' Disables the buttons and hides every panel and tab. It then alerts Msg and closes the window
    ''' on the client.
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
    ''' Turns the editor into a viewer: inputs become read-only or hidden, command columns and
    ''' upload controls are hidden, the comment iframe replaces the editor, and the security pickers
    ''' are locked through lockSecurity.
    ''' </summary>
    Private Sub DenyEdit()
        divCmdBtns.Visible = False

        txtSubject.ReadOnly = True
        txtSubject.CssClass = "NonInput"
        txtRemarks.ReadOnly = True
        txtRemarks.CssClass = "NonInput"

        iddlStatus.Enabled = False

        iddlCategory.Enabled = False
        tblTaskDatesEdit.Visible = False
        tblTaskDatesView.Visible = True

        txtProjectPicker.CssClass = "NonInput"
        txtProjectPicker.Enabled = False

        litAddAttendee.Visible = False
        txtNewRecipient.Visible = False
        dgRecipients.Columns(iColAttdCmd).Visible = False

        rlbtnAddReminder.Visible = False
        dgReminders.Columns(iColRmdrCmd).Visible = False

        qafAdd.Visible = False
        dgFiles.Columns(iColFileDel).Visible = False
        dgFiles.Columns(iColFileUpd).Visible = False

        rteComments.Visible = False
        ifrOpenFile.Visible = True
        lockSecurity = True
    End Sub

    ''' <summary>
    ''' Checks run in order and only the first failure sets a message. Passing needs at least one
    ''' attendee, a due date whenever the due flag is "1", and a non-blank subject. Any failure
    ''' falls out of the If and returns the Boolean default of False.
    ''' </summary>
    Private Function ValidatePage() As Boolean
        If dgRecipients.Items.Count < 1 Then
            lblErrMsg.Text = "An event needs at least one attendee<br>"
        ElseIf dtDueDate.SelectedDate Is Nothing And hfldDueDateFlag.Value = "1" Then
            lblErrMsg.Text = "Please specify a due date<br>"
        ElseIf Len(Trim(txtSubject.Text)) < 1 Then
            lblErrMsg.Text = "Please enter a subject"
            lblErrSubject.Visible = True
        Else
            Return True
        End If

    End Function

    Private Sub btnDuplicate_Click(sender As Object, e As EventArgs) Handles btnDuplicate.Click
        ' The client CopyTask function gets the original record ID, not the TempCID.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "CloneMe", "<script>CopyTask('" & ViewState("CID") & "');</script>")
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.EventArgs) Handles btnCancel.Click
        Dim iCID As Integer

        iCID = NZInt(ViewState("TempCID"), 0)
        ' Added files are removed only after TempDelCR succeeds. If it fails, the window stays
        ' open with the error shown.
        If TempDelCR(iCID, 5, lblErrMsg.Text) Then
            DiscardFileChanges()
            ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>self.close()</script>")
        End If
    End Sub

    Private Sub btnSaveDetails_Click(sender As Object, e As EventArgs) Handles btnSaveDetails.Click
        Dim iCID As Integer

        If Not ValidatePage() Then Exit Sub

        iCID = NZInt(ViewState("TempCID"), 0)
        If Len(txtSubject.Text) < 0 Then
            lblErrMsg.Text &= "<LI>Please enter a subject"
            GoTo LVEnd
        End If

        ' Writes the fields to the checked-out record first, then security and event.txt, and only
        ' then calls CheckinCR. Marked file deletions run only after a successful check-in, after
        ' which the opener is asked to post back "ReloadTasks".
        If TempUpdTaskR(iCID _
                        , txtSubject.Text _
                        , txtRemarks.Text _
                        , IIf(hfldBeginOnDateFlag.Value = "1", dtToBeginOnDate.SelectedDate, Nothing) _
                        , IIf(hfldDueDateFlag.Value = "1", dtDueDate.SelectedDate, Nothing) _
                        , iddlCategory.SelectedValue _
                        , txtProjectPicker.ProjectID _
                        , CStr(IIf(Len(txtProjectPicker.ProjectID) > 0, NZStr(Request.QueryString("Job"), ""), Nothing)) _
                        , iddlStatus.SelectedValue _
                        , NZDate(dtStartDate.SelectedDate) _
                        , NZDate(dtEndDate.SelectedDate) _
                        , qafAdd.InfoID _
                        , lblErrMsg.Text) Then

            SaveSecurity()
            SaveMoreDetails()

            If CheckinCR(iCID, lblErrMsg.Text) > 0 Then
                CommitFileChanges()
                ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadTasks',''); } } self.close()</script>")
            End If
        End If
LVEnd:
    End Sub

    Private Sub btnDeleteEvent_Click(sender As Object, e As EventArgs) Handles btnDeleteEvent.Click
        Dim iCID As Integer

        iCID = NZInt(ViewState("TempCID"), 0)
        ' The record is cancelled and checked in, not deleted. Its comment nugget and files are
        ' then deleted outright, and the opener is refreshed as on Save.
        If TempCancelCR(iCID, 5, lblErrMsg.Text) Then
            If CheckinCR(iCID, lblErrMsg.Text) > 0 Then
                ' files committed off here - has to delete the nugget or the files should be deleted
                ' it will be deleted from the GridPopup window - as clicking on Save will not have any effect for the changes committed earlier
                DeleteNugget(qafAdd.InfoID, lblErrMsg.Text)

                ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseMe", "<script>if (window.opener && !window.opener.closed) { if (window.opener.__doPostBack) { window.opener.__doPostBack('ReloadTasks',''); } } self.close()</script>")
            End If
        End If
    End Sub

    Private Sub dgRecipients_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgRecipients.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Builds a comma-separated list of attendee names in txtRecipient as rows bind, such
            ' as "A,B,". The header row clears it first, so a rebind starts fresh.
            txtRecipient.Text &= NZStr(e.Item.DataItem("DisplayName"), "") & ","

            If dgRecipients.Columns(iColAttdCmd).Visible Then
                ' The remove command argument is the row's TempContactInfoID. It is set only while
                ' the command column is visible.
                CType(e.Item.FindControl("lbnRepDelete"), LinkButton).CommandArgument = NZInt(e.Item.DataItem("TempContactInfoID"), 0)
            End If
        ElseIf e.Item.ItemType = ListItemType.Header Then
            txtRecipient.Text = ""
        End If
    End Sub

    Private Sub dgRecipients_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgRecipients.ItemCommand
        Select Case e.CommandName
            Case "Remove"
                If TempDelCtcInfoCR(NZInt(e.CommandArgument, 0), lblErrMsg.Text) Then LoadAttendees()
        End Select
    End Sub

    Private Sub dgReminders_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgReminders.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If dgReminders.Columns(iColRmdrCmd).Visible Then
                Dim lbnDelete As LinkButton

                lbnDelete = e.Item.FindControl("lbtnDelete")
                ' Reminders whose TargetDate has passed cannot be deleted; their link is disabled
                ' and relabelled "Past".
                If NZDate(e.Item.DataItem("TargetDate"), Now) < Now Then
                    lbnDelete.Enabled = False
                    lbnDelete.Text = "Past"
                Else
                    lbnDelete.CommandArgument = NZInt(e.Item.DataItem("TempCID"), 0)
                End If
            End If
        End If
    End Sub

    Private Sub dgReminders_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgReminders.ItemCommand
        Select Case e.CommandName
            Case "DeleteReminder"
                ' A reminder is not deleted. Instead TempUpdCR passes CtcComms.EventCancelledKey
                ' among its positional arguments, and the grid rebinds only if the call succeeds.
                If TempUpdCR(NZInt(e.CommandArgument, 0), , , , , , , , , , , , , , CtcComms.EventCancelledKey, , , , , , , , , , lblErrMsg.Text) Then
                    LoadReminders()
                End If
        End Select
    End Sub

    Private Sub dgSecurity_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgSecurity.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Read-only only in the request where DenyEdit ran before binding.
            CType(e.Item.FindControl("txtTarget"), IGWebAppSecure.TargetPickerTextBox).ReadOnly = lockSecurity
        End If
    End Sub

    Private Sub txtNewRecipient_OnChange(sender As Object, e As EventArgs) Handles txtNewRecipient.OnChange
        ' After a successful add, RoleID is reset to -1 so the same pick does not count as a new
        ' change.
        If txtNewRecipient.RoleID > 0 AndAlso AddAttendee(NZInt(ViewState("TempCID"), 0), txtNewRecipient.RoleID, lblErrMsg.Text) > 0 Then
            txtNewRecipient.RoleID = -1
            LoadAttendees()
        End If
    End Sub

    Private Sub rdolstFileFilter_SelectedIndexChanged(sender As Object, e As EventArgs) Handles rdolstFileFilter.SelectedIndexChanged
        LoadFiles(qafAdd.InfoID)
    End Sub

    Private Sub dgFiles_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        Select Case e.CommandName
            ' Delete only records the ID and rebinds. dgFiles_ItemDataBound then hides the row,
            ' and CommitFileChanges deletes the file on Save.
            Case "Delete" : UpdateDelFilesList(e.CommandArgument) : LoadFiles(qafAdd.InfoID)
            Case "Download" : DownloadFile(NZInt(e.CommandArgument, 0))
        End Select
    End Sub

    Private Sub dgFiles_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles dgFiles.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' ItemCreated also runs when the grid is rebuilt from ViewState on postback, so each
            ' row's upload control has its handler attached before its upload event fires.
            AddHandler CType(e.Item.FindControl("qafUpdate"), QuickAttachFile).OnFileUploaded, AddressOf qafAdd_OnFileUpdated
        End If
    End Sub

    Private Sub dgFiles_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' The list and the ID are both wrapped in "|" so that only whole IDs match. For
            ' example, ID 2 is not found in "|12|15|", but ID 12 is.
            If InStr("|" & ViewState("DelFileIDs"), "|" & NZInt(e.Item.DataItem("FileID"), 0) & "|") > 0 Then e.Item.Visible = False
            ' The row's upload control keeps the ID of the file it replaces, which
            ' qafAdd_OnFileUpdated reads back.
            CType(e.Item.FindControl("qafUpdate"), QuickAttachFile).Attributes("OFileID") = NZInt(e.Item.DataItem("FileID"), 0)
        End If
    End Sub

    Private Sub qafAdd_OnFileUploaded(sender As Object, e As EventArgs) Handles qafAdd.OnFileUploaded
        ' New uploads are recorded, so Cancel can delete them through DiscardFileChanges.
        UpdateAddedFilesList(qafAdd.SavedFileID)
        LoadFiles(qafAdd.InfoID)
    End Sub

    ''' <summary>
    ''' A replacement upload from a file row marks the old file (OFileID) for deletion on Save and
    ''' records the new file for deletion on Cancel. It then rebinds the list using that row
    ''' control's InfoID.
    ''' </summary>
    Private Sub qafAdd_OnFileUpdated(sender As Object, e As EventArgs)
        With DirectCast(sender, QuickAttachFile)
            UpdateDelFilesList(NZInt(.Attributes("OFileID"), 0))
            UpdateAddedFilesList(.SavedFileID)
            LoadFiles(.InfoID)
        End With
    End Sub
End Class

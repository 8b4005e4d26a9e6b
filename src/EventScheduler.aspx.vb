#Region " Imports "

Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports iKnowledgeBase
Imports IGWebAppSecure.Main

#End Region

''' <summary>
''' Page for composing a message to a contact group or to the user's shortlist, and then either
''' test-sending it to one recipient or saving it as a one-off or recurring scheduled contact. The
''' query string values CID and DCID choose the mode. With both absent, a new message is written.
''' With CID only, an existing message is shown with its controls locked. With DCID, that record is
''' loaded as CID and stays editable as a duplicate. ViewState keys CID, DCID, SDID, TestSendCIID
''' and TestSendCID carry this state across postbacks.
''' </summary>
Public Class EventScheduler
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents vsThisPage As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents lblSL As System.Web.UI.WebControls.Label
    Protected WithEvents pnTabs As System.Web.UI.WebControls.Panel
    Protected WithEvents lbnMsg As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnSchedule As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnMsg As System.Web.UI.WebControls.Panel
    Protected WithEvents lblInfo As System.Web.UI.WebControls.Label
    Protected WithEvents litType As System.Web.UI.WebControls.Literal
    Protected WithEvents ddlType As iControls.iDropDownList
    Protected WithEvents ddlTagNames As iControls.iDropDownList
    ''' <summary>
    ''' Index 0 means no filter. Any other selection's value is placed as it stands between RoleID
    ''' and a subquery over the filter tag in the count SQL, and it is saved as FilterCond.
    ''' </summary>
    Protected WithEvents ddlCond As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Holds every tag from ddlTagNames except the currently selected one and Shortlist, behind a
    ''' leading "Contact Groups" item with an empty value. PopulateFilterTagName rebuilds it.
    ''' </summary>
    Protected WithEvents ddlFilterTagNames As iControls.iDropDownList
    Protected WithEvents rfSubject As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents trEAddName As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents txtSenderName As System.Web.UI.WebControls.TextBox
    Protected WithEvents trEAdd As System.Web.UI.HtmlControls.HtmlTableRow
    Protected WithEvents revReplyAdd As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents rfReplyAdd As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtReplyAdd As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSvcIndex As System.Web.UI.WebControls.Label
    Protected WithEvents iddlSvcIndex As iControls.iDropDownList
    Protected WithEvents tdMsg As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents lbnPreview As System.Web.UI.WebControls.LinkButton
    Protected WithEvents rfTxtMsg As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rfUrlMsg As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents revUrlMsg As System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents rfvKBURL As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents rfvReportURL As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents tdMsgDetails As System.Web.UI.HtmlControls.HtmlTableCell
    Protected WithEvents rbnExURL As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtUrlMsg As System.Web.UI.WebControls.TextBox
    Protected WithEvents rbnKBURL As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtKBURL As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Rich text editor whose InfoID and FileID identify the knowledge-base content. Saving a file
    ''' fills the KB URL, and both IDs are passed to every create and update call in this class.
    ''' </summary>
    Protected WithEvents rtaEdit As iKnowledgeBase.RichTextAttachFile
    Protected WithEvents rbnReportURL As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtReportURL As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlReport As System.Web.UI.WebControls.DropDownList
    Protected WithEvents frmPreview As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtMsg As System.Web.UI.WebControls.TextBox
    Protected WithEvents pnSchedule As System.Web.UI.WebControls.Panel
    Protected WithEvents rbnMS As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtTargetDate As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtTargetTime As PeterBlum.PetersDatePackage.TimeOfDayTextBox
    Protected WithEvents rbnEV As System.Web.UI.WebControls.RadioButton
    Protected WithEvents txtDateFrom As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtTimeFrom As PeterBlum.PetersDatePackage.TimeOfDayTextBox
    Protected WithEvents txtDateTo As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtTimeTo As PeterBlum.PetersDatePackage.TimeOfDayTextBox
    Protected WithEvents ddlERepType As iControls.iDropDownList
    Protected WithEvents rbnFSD As System.Web.UI.WebControls.RadioButton
    Protected WithEvents lblFSD As System.Web.UI.WebControls.Label
    Protected WithEvents rbnFED As System.Web.UI.WebControls.RadioButton
    Protected WithEvents ddlSpecialDates As iControls.iDropDownList
    ''' <summary>
    ''' txtDateMod, ddlDateMod and ddlBeforeAfter together encode one signed offset. In
    ''' btnSend_Click the number times the unit value times before/after gives iSDMod, and LoadData
    ''' splits a stored DateMod back into the three controls.
    ''' </summary>
    Protected WithEvents txtDateMod As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlDateMod As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlBeforeAfter As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cvDateMod As System.Web.UI.WebControls.CustomValidator
    Protected WithEvents btnSend As iControls.SingleClickConfirmationButton
    Protected WithEvents Test As System.Web.UI.HtmlControls.HtmlInputButton
    Protected WithEvents lblTestMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtTestRecipient As System.Web.UI.WebControls.TextBox
    Protected WithEvents rfTestRecipient As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents btnTest As iControls.SingleClickButton
    ''' <summary>
    ''' Holds the client ID of the tab link last clicked; lbnMenuLink_Click sets it.
    ''' </summary>
    Protected WithEvents hSTabLink As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set to 1 when the last count used a filter (both ddlCond and ddlFilterTagNames past index
    ''' 0), and 0 otherwise. The client onChange scripts and the server change handlers read it to
    ''' decide whether a recount is due.
    ''' </summary>
    Protected WithEvents hUnseen As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hType As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Receives a script block that assigns the cache key of the report picker arguments to the
    ''' client variable PKey.
    ''' </summary>
    Protected WithEvents litPKey As System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' btnTest_Click sets this before getSMSBody reads it. As a field of a page object created per
    ''' request, it starts at zero on every postback.
    ''' </summary>
    Dim iRoleID As Integer
    ''' <summary>
    ''' The message URL chosen from the KB, external or report option. It is set within
    ''' btnTest_Click and btnSend_Click and only matters for type 1.
    ''' </summary>
    Dim strURL As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''NOTE: The following procedure is required by the Web Form Designer
    ''It can be modified using the Web Form Designer.  
    ''Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request. The date formats, error reset and start-date radio sync happen each
    ''' time. Data binding, client handler wiring, loading an existing record and the first count
    ''' happen only on the initial request, and later postbacks rely on ViewState.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Every date and time control gets the same DateTimeFormatInfo before the handlers later
        ' in the request read their values.
        txtTargetDate.xDateTimeFormatInfo = DTFI
        txtTargetTime.xDateTimeFormatInfo = DTFI
        txtDateTo.xDateTimeFormatInfo = DTFI
        txtDateFrom.xDateTimeFormatInfo = DTFI
        txtTimeTo.xDateTimeFormatInfo = DTFI
        txtTimeFrom.xDateTimeFormatInfo = DTFI
        ' LoadData, the send handlers and the insert helpers all append to lblError with &=.
        ' Clearing it here means only messages from the current postback are shown.
        lblError.Text = "" 'Reset Error Message.
        rbnFSD.Checked = Not rbnFED.Checked 'Since I setup the 2 radio buttons such that only one of them can be checked, when I click on one, the other radio button is unchecked.
        'This doesn't apply to me here, since there's no mode and no way to select the other radio button to enable the textareas. Ergo, I need to manually make sure that one of them is always selected.

        If Not IsPostBack Then txtSubject.Text = Server.UrlDecode(txtSubject.Text)

        If Not IsPostBack Then
            ' The type list is bound first because the MS query value, LoadData and ChangeType all
            ' select or read its items by text and value.
            ddlType.ConnectionString = ConnStr
            ddlType.Populate(False, "", "")

            ' This lookup decides which tag list query runs. A missing or null key is read as
            ' False through NZBool.
            Dim sSQL As String = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
            Dim bTagNameMask As Boolean = NZBool(ExecSQLScalar(sSQL, 240, False, ""), False)

            ddlTagNames.ConnectionString = ConnStr
            ' With masking on, the visible text is MaskRole, which the query falls back to TagName
            ' for. Both queries restrict tags through tblCtcTagNamesSecurity, with the session's
            ' recipientstring appended as a further join condition.
            If bTagNameMask Then
                ddlTagNames.DataTextField = "MaskRole"
                ddlTagNames.SQLString = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & 4 & " AND " & Session("recipientstring") & " LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName ORDER BY TN.DispOrder,TN.TagName"
            Else
                ddlTagNames.SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & 4 & " AND " & Session("recipientstring") & " ORDER BY DispOrder, TN.TagName"
            End If
            ' The Shortlist entry added here is the value the rest of the page compares against to
            ' switch counting, saving and role inserts over to the user's own shortlist.
            ddlTagNames.Populate(True, "Shortlist", "Shortlist")

            PopulateFilterTagName() 'Filter tag names drop down list should always contain all the tag names except the tag name selected in ddlTagNames

            ' The script disables the filter tag list while ddlCond is at index 0. It posts back
            ' only when the count can change: both lists are past index 0 and no filter was
            ' applied yet (hUnseen 0), or a filter was already applied (hUnseen 1) and this change
            ' may alter or remove it. The server change handlers at the end of the class test the
            ' same condition.
            ddlCond.Attributes.Add("onChange", "if (this.selectedIndex == 0) {document.getElementById('ddlFilterTagNames').disabled = 'disabled';} else {document.getElementById('ddlFilterTagNames').disabled = '';}" & _
                                                    "if ((this.selectedIndex != 0 && document.getElementById('ddlFilterTagNames').selectedIndex != 0 && document.getElementById('hUnseen').value == 0) || (document.getElementById('hUnseen').value == 1)) {__doPostBack(this.id,'');}")
            ' Same postback rule as ddlCond's script, seen from the filter tag list.
            ddlFilterTagNames.Attributes.Add("onChange", "if ((this.selectedIndex != 0 && document.getElementById('ddlCond').selectedIndex != 0 && document.getElementById('hUnseen').value == 0) || (document.getElementById('hUnseen').value == 1)) {__doPostBack(this.id,'');}")

            ' Special date values are pipe-joined keys. btnSend_Click splits them into up to three
            ' parts, and LoadData selects them from the stored Event string.
            ddlSpecialDates.ConnectionString = ConnStr
            ddlSpecialDates.Populate(False, "", "")

            ddlERepType.ConnectionString = ConnStr
            ddlERepType.Populate(False, "", "")

            ' When MS is in the query string, its text picks the message type and the dropdown is
            ' hidden, so the type is fixed for this window. litType shows the chosen type's text
            ' in either case.
            If Request.QueryString("MS") <> "" Then
                ddlType.SelectedValue = ddlType.Items.FindByText(Request.QueryString("MS")).Value
                ddlType.Style.Add("visibility", "hidden")
            End If
            litType.Text = ddlType.SelectedItem.Text

            ' These strings name client script functions by name. Renaming a function in the page
            ' script means changing the string here too.
            btnTest.ClientSideFuncCall = "CheckTest()"
            btnSend.ClientSideFuncCall = "CheckSend()"
            txtMsg.Attributes.Add("onkeyup", "doWordCount();")
            lbnPreview.Attributes.Add("onclick", "doPreview();return false;")
            rbnExURL.Attributes.Add("onClick", "ResetToMe(this);")
            rbnReportURL.Attributes.Add("onClick", "ResetToMe(this);")
            rbnKBURL.Attributes.Add("onClick", "ResetToMe(this);")
            rbnMS.Attributes.Add("onClick", "MSorEV('MS');")
            rbnEV.Attributes.Add("onClick", "MSorEV('EV');")
            rbnFSD.Attributes.Add("onClick", "SDorED();")
            rbnFED.Attributes.Add("onClick", "SDorED();")

            ' Both values become zero when absent or not numeric. LoadData reads them to choose
            ' between new, view and duplicate modes, and btnSend_Click refuses to save when they
            ' differ.
            ViewState("CID") = NZInt(Request.QueryString("CID"), 0)
            ViewState("DCID") = NZInt(Request.QueryString("DCID"), 0)

            Dim dt As New DataTable
            ' When the Comms group's reports load, they fill ddlReport and gain a client onChange
            ' hook. Otherwise the report option is hidden, although LoadData shows it again for a
            ' record that has a ReportID.
            If BizCubeMain.PrintMain.GetGroupReports("Comms", dt, True) Then
                ddlReport.DataSource = dt
                ddlReport.DataBind()
                AssignDDLValue("-1", ddlReport, True, "Select Report", 0, True)
                ddlReport.Attributes.Add("onChange", "setReportURL(this);")

                ' Ten-slot argument array for the report picker. Slot 0 holds the current role ID,
                ' or an empty string when that is null, and slots 1 to 9 are empty strings.
                Dim args(9) As String
                args(LBound(args)) = NZStr(GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson), "")
                For i As Integer = LBound(args) + 1 To UBound(args)
                    args(i) = ""
                Next
                ' The key is the login ID, a hyphen and a ddMMyyyyHHmmss timestamp. Two loads by
                ' the same login within one second therefore produce the same key, and the later
                ' insert replaces the earlier array.
                Dim Pkey As String = GetCurrentLoginID() & "-" & Format(Now(), "ddMMyyyyHHmmss")

                ' There is no absolute expiry and the sliding window is five minutes, so the entry
                ' lives only while it is read at least that often. ScriptQuotes is applied before
                ' the key is written into the script literal.
                Cache.Insert(Pkey, args, Nothing, System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(5))
                litPKey.Text = "<script>PKey = '" & ScriptQuotes(Pkey) & "'</script>"
            Else
                rbnReportURL.Visible = False
                ddlReport.Visible = False
            End If

            ' LoadData runs before the count because it may select a stored tag, condition and
            ' filter. RepopulateTargetCount then counts with those selections and sets hUnseen and
            ' the send confirmation text.
            LoadData()
            RepopulateTargetCount()

            ' These run after LoadData, so stored target and from times win and only empty
            ' controls default to the current time. lblFSD then shows the from time as d MMM yyyy
            ' HH:mm.
            If txtTargetTime.xIsEmpty Then txtTargetTime.xDateTime = Now()
            If txtTimeFrom.xIsEmpty Then txtTimeFrom.xDateTime = Now()
            lblFSD.Text = "(" & Format(txtTimeFrom.xDateTime, "d MMM yyyy HH:mm") & ")"

            Dim lblSvc As Label = Nothing
            Dim iddlSvc As iControls.iDropDownList = Nothing

            ' Both controls are looked up by ID and hidden first. They become visible only when
            ' GetSvcIndices returns more than one row, and btnSend_Click later reads
            ' iddlSvc.Visible to choose CreateContact2WSvcIndex over CreateContact2.
            lblSvc = Me.Page.FindControl("lblSvcIndex")
            iddlSvc = Me.Page.FindControl("iddlSvcIndex")

            If Not lblSvc Is Nothing And Not iddlSvc Is Nothing Then
                lblSvc.Visible = False
                iddlSvc.Visible = False

                If Not GetSvcIndices() Is Nothing AndAlso GetSvcIndices().Rows.Count > 1 Then
                    lblSvc.Text = "Send via mail server"
                    iddlSvc.DataValueField = "SvcIndex"
                    iddlSvc.DataTextField = "Description"
                    iddlSvc.DataSource = GetSvcIndices()
                    iddlSvc.DataBind()
                    lblSvcIndex.Visible = True
                    iddlSvc.Visible = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the filter list from ddlTagNames on each call, so its contents follow the current
    ''' main selection and any earlier filter choice is dropped. For example, with items Shortlist,
    ''' A and B and with A selected, the list becomes Contact Groups, B.
    ''' </summary>
    Private Sub PopulateFilterTagName()
        ddlFilterTagNames.Items.Clear()
        ddlFilterTagNames.Items.Add(New ListItem("Contact Groups", ""))
        For Each li As ListItem In ddlTagNames.Items
            If li.Value <> ddlTagNames.SelectedValue And li.Value <> "Shortlist" Then
                Dim liFilter As New ListItem(li.Text, li.Value)
                ddlFilterTagNames.Items.Add(liFilter)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts recipients for the current selections, refreshes hUnseen, the count label, the send
    ''' confirmation and the filter list's enabled state, and returns the count to btnSend_Click.
    ''' The count is the value from GetNextNo2 minus one, the same adjustment applied wherever this
    ''' class calls GetNextNo2.
    ''' </summary>
    Private Function RepopulateTargetCount() As Integer
        Dim MyColumn As String, MyFrom As String = "", MyWhere As String = ""
        MyColumn = "Count(RoleID)"
        ' A tag counts tblCtcRoleTags rows whose TagName matches the selected value. Shortlist
        ' counts the current login's tblCtcShortlist rows with SearchID 0, which are the same rows
        ' InsertShortlistSDRoles copies.
        MyFrom = IIf(ddlTagNames.SelectedValue <> "Shortlist", "tblCtcRoleTags", "tblCtcShortlist")
        MyWhere = "WHERE " & IIf(ddlTagNames.SelectedValue <> "Shortlist", "TagName LIKE " & SQLQuotes2(ddlTagNames.SelectedValue, modData.DBType.DBStringN), "(LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)")

        ' Filtering applies only when both ddlCond and ddlFilterTagNames are past index 0. Then an
        ' extra clause "AND RoleID", followed by ddlCond's value and a subquery of RoleIDs tagged
        ' with the filter tag, is appended. For example, tag A, condition value V and filter tag B
        ' give WHERE TagName LIKE quoted A AND RoleID V (SELECT RoleID ... LIKE quoted B).
        Dim bNoFiltering As Boolean = (ddlCond.SelectedIndex = 0 Or ddlFilterTagNames.SelectedIndex = 0)
        Dim MySubQueryCriteria As String = ""
        Dim iTargetNo As Integer = GetNextNo2(MyColumn, MyFrom, MyWhere & IIf(bNoFiltering, MySubQueryCriteria, _
                        " AND RoleID " & ddlCond.SelectedValue & " (SELECT RoleID FROM tblCtcRoleTags WHERE TagName LIKE " & SQLQuotes2(ddlFilterTagNames.SelectedValue, modData.DBType.DBStringN) & ")")) - 1
        ' Records whether this count was filtered, for the client scripts and the change handlers
        ' to use on the next change.
        If ddlCond.SelectedIndex = 0 Or ddlFilterTagNames.SelectedIndex = 0 Then
            hUnseen.Value = 0
        Else
            hUnseen.Value = 1
        End If

        lblSL.Text = ddlTagNames.SelectedValue & ": " & iTargetNo
        ' btnSend's confirmation quotes this count, so it has to be refreshed whenever the
        ' selections change. btnSend_Click recomputes it just before saving.
        btnSend.ConfirmationMessage = "Please confirm that you want this message to be sent out to " & iTargetNo & " recepients.\nClick ""cancel"" if this is a mistake."
        ddlFilterTagNames.Enabled = (ddlCond.SelectedIndex <> 0)

        Return iTargetNo
    End Function

    ''' <summary>
    ''' For a positive CID, loads the contact record and its special-date schedule into the
    ''' controls, then lays out the page. For a new message it only lays out the page.
    ''' </summary>
    Private Sub LoadData()
        Dim objDT As DataTable
        Dim strSQL As String = ""

        ' In duplicate mode CID takes DCID's value, so the original record is read. From then on,
        ' CID equal to DCID marks a duplicate, while a positive CID with a zero DCID marks viewing
        ' an existing message.
        If NZInt(ViewState("DCID") > 0, 0) <> 0 Then
            ViewState("CID") = ViewState("DCID")
        End If

        If NZInt(ViewState("CID"), 0) > 0 Then
            strSQL = "SELECT RoleTag, FilterCond, FilterRoleTag, Subject, FromAddress, Medium, URL, Message, TargetDate, RecCount, InfoID, FileID, ReportID " & _
                    "FROM tblCtcContact WHERE ContactID = " & ViewState("CID")
            objDT = New DataTable
            If ExecSQLDR(strSQL, objDT, 240, False, "") > 0 Then
                With objDT.Rows(0)
                    ' Medium is stored as the type's display text, so the type is matched by text
                    ' rather than by value.
                    ddlType.SelectedValue = ddlType.Items.FindByText(NZStr(.Item("Medium"), "")).Value

                    If NZInt(.Item("InfoID"), 0) > 0 Then
                        'Check against the ViewState and CID variable for duplicate only if InfoID > 0!!!
                        If NZInt(ViewState("DCID"), 0) = NZInt(ViewState("CID"), 0) Then
                            'Message duplication - Clone Info Nugget. Cos KB cloning doesn't like the idea of maintaining state, a separate variable has to be created
                            Dim strInfoIDList As String = String.Empty
                            ' CloneNugget writes the new InfoID into rtaEdit.InfoID. On failure
                            ' LoadData returns before ChangeType and ResetValidators run.
                            If Not KBAPI.CloneNugget(.Item("InfoID"), rtaEdit.InfoID, strInfoIDList, lblError.Text) Then
                                Exit Sub 'This function will take care of displaying error messages on its own
                            End If
                        Else
                            'Message edit
                            rtaEdit.InfoID = .Item("InfoID")
                            'Because we are not cloning every file. We can reference the same file from a different InfoID!!!

                        End If
                    End If
                    ''I'm actually in 2 minds whether or not to keep FileID > 0 checking, because it is possible for tblCtcContact to have a fail-save mechanism to keep track of infoid of files that haven't cleaned up.
                    ''However, if I should by any chance continue valid InfoID code, it would constantly kick me to the TRUE part (Link to report, text or url message) because to me, valid fileid is -1
                    If IsNumeric(.Item("FileID")) = True Then
                        ' FileID is copied only when numeric, so a null leaves rtaEdit's own
                        ' FileID as it was.
                        rtaEdit.FileID = .Item("FileID")
                    End If
                    ' A null ReportID selects the first report item. Any other value goes through
                    ' AssignDDLValue with a caption naming it as an old ReportID, and the report
                    ' controls are shown even if Page_Load hid them.
                    If IsDBNull(.Item("ReportID")) Then
                        ddlReport.SelectedIndex = 0
                    Else
                        AssignDDLValue(.Item("ReportID"), ddlReport, True, "Old ReportID " & NZStr(.Item("ReportID"), ""), ddlReport.Items.Count, True)
                        rbnReportURL.Visible = True
                        ddlReport.Visible = True
                    End If
                    ' The radio choice follows the content: both KB IDs positive means a KB link,
                    ' otherwise a selected report means a report link, otherwise an external URL.
                    ' The KB access flag is set to 0 here, and the send handlers turn &extAcc=0
                    ' back into 1 or 2. For example, ...&extAcc=2 shows as ...&extAcc=0 and goes
                    ' out as &extAcc=2 again when EmailEmbed is on.
                    If rtaEdit.InfoID > 0 And rtaEdit.FileID > 0 Then
                        ''Set &extAcc=0 for text nuggets if not already set to &extAcc=0
                        rbnKBURL.Checked = True
                        txtKBURL.Text = Regex.Replace(NZStr(.Item("URL"), ""), "&extAcc=\d", "&extAcc=0")
                    ElseIf ddlReport.SelectedIndex > 0 Then
                        rbnReportURL.Checked = True
                        txtReportURL.Text = NZStr(.Item("URL"), "")
                    Else
                        rbnExURL.Checked = True
                        txtUrlMsg.Text = NZStr(.Item("URL"), "")
                    End If
                    txtSubject.Text = NZStr(.Item("Subject"), "")

                    ' FromAddress holds the reply address and the sender name joined by "|", as
                    ' built in btnTest_Click and btnSend_Click. For example, "r|Team" gives reply
                    ' r and sender Team, and a value with no "|" fills only the reply box.
                    Dim arrFrmAdd() As String = Split(NZStr(.Item("FromAddress"), ""), "|")
                    txtReplyAdd.Text = arrFrmAdd(0)
                    If arrFrmAdd.Length = 2 AndAlso Len(arrFrmAdd(1)) > 0 Then txtSenderName.Text = arrFrmAdd(1)
                    ' An empty RoleTag selects index 0. Any other value goes through
                    ' AssignDDLValue with an "Old Tags(...)" caption.
                    If Len(NZStr(.Item("RoleTag"), "")) = 0 Then
                        ddlTagNames.SelectedIndex = 0
                    Else
                        AssignDDLValue(.Item("RoleTag"), ddlTagNames, True, "Old Tags(" & NZStr(.Item("RoleTag"), "") & ")", ddlTagNames.Items.Count, True)
                    End If

                    ' The filter is restored only when both FilterRoleTag and FilterCond are
                    ' non-empty. Otherwise both lists are reset to index 0, so no half-set filter
                    ' remains.
                    If Len(NZStr(.Item("FilterRoleTag"), "")) = 0 Or Len(NZStr(.Item("FilterCond"), "")) = 0 Then
                        ddlFilterTagNames.SelectedIndex = 0
                        ddlCond.SelectedIndex = 0
                    Else
                        AssignDDLValue(.Item("FilterRoleTag"), ddlFilterTagNames, True, "Old Tags(" & NZStr(.Item("FilterRoleTag"), "") & ")", ddlFilterTagNames.Items.Count, True)
                        AssignDDLValue(.Item("FilterCond"), ddlCond, True, "Old Cond(" & NZStr(.Item("FilterCond"), "") & ")", ddlCond.Items.Count, True)
                    End If

                    ' Stored messages use <br> for line breaks, which become CRLF for editing in
                    ' the text box.
                    txtMsg.Text = Replace(NZStr(.Item("Message"), ""), "<br>", vbCrLf)

                    ' TargetDate fills the combined time control. A null or non-date value leaves
                    ' it empty for Page_Load to default to now.
                    If IsDate(.Item("TargetDate")) Then txtTargetTime.xDateTime = .Item("TargetDate")

                End With 'objDT.Row(0)
                objDT = Nothing

                ' Event rebuilds the special-date key as TableName, then "|" plus FieldName and
                ' "|" plus Cond for whichever are not null. This is the pipe form ddlSpecialDates
                ' uses and btnSend_Click splits: T, F and C give "T|F|C", and a null Cond gives
                ' "T|F". The join to vwCtcEvents uses that same key.
                strSQL = "SELECT RepeatType, SDID, TableName + ISNULL('|' + FieldName,'') + ISNULL('|' + Cond,'') as Event, " & _
                        "DateMod, DateFrom, DateTo FROM tblCtcSpecialDates LEFT OUTER JOIN vwCtcEvents ON vwCtcEvents.LookupKey = (tblCtcSpecialDates.TableName + ISNULL('|' + tblCtcSpecialDates.FieldName,'') + ISNULL('|' + tblCtcSpecialDates.Cond,''))" & _
                        " WHERE ContactID = " & ViewState("CID")
                objDT = New DataTable
                ' Any schedule row makes this a recurring message, and only the first row is read.
                If ExecSQLDR(strSQL, objDT, 240, False, "") > 0 Then
                    rbnEV.Checked = True
                    With objDT.Rows(0)
                        ViewState("SDID") = NZInt(.Item("SDID"), 0)
                        txtTimeFrom.xDateTime = .Item("DateFrom")
                        If IsDate(.Item("DateTo")) Then txtTimeTo.xDateTime = .Item("DateTo")
                        If IsDBNull(.Item("RepeatType")) Then
                            ddlERepType.SelectedIndex = 0
                        Else
                            AssignDDLValue(NZStr(.Item("RepeatType"), ""), ddlERepType, True, "Old Repeat Type", 0, True)
                        End If

                        ' An empty Event means a fixed start date (rbnFSD). Otherwise the event is
                        ' selected, rbnFED is checked, and DateMod is decoded into the three
                        ' offset controls.
                        If Len(NZStr(.Item("Event"), "")) = 0 Then
                            ddlSpecialDates.SelectedIndex = 0
                            rbnFSD.Checked = True
                        Else
                            AssignDDLValue(NZStr(.Item("Event"), ""), ddlSpecialDates, True, "Old Events", 0, True)
                            rbnFED.Checked = True

                            If NZInt(.Item("DateMod"), 0) = 0 Then
                                txtDateMod.Text = 0
                            Else
                                ' Tries the offset units from index 3 down to 0 and keeps the
                                ' first whose value divides |DateMod| exactly, so the
                                ' highest-index unit that fits wins. For example, if index 3 had
                                ' value 10 and DateMod were -30, then 30 Mod 10 = 0, index 3 is
                                ' chosen and the box shows 3. If no unit divides evenly, the text
                                ' and unit keep their earlier values.
                                For i As Integer = 3 To 0 Step -1
                                    If Math.Abs(NZInt(.Item("DateMod"), 0)) Mod ddlDateMod.Items(i).Value = 0 Then
                                        ddlDateMod.SelectedIndex = i
                                        txtDateMod.Text = Math.Abs(.Item("DateMod")) / ddlDateMod.SelectedValue
                                        Exit For
                                    End If
                                Next 'i
                                ' The sign of DateMod sets before/after, 1 for positive and -1 for
                                ' negative, matching the multiplication in btnSend_Click.
                                If NZInt(.Item("DateMod"), 0) > 0 Then
                                    ddlBeforeAfter.SelectedValue = 1
                                Else
                                    ddlBeforeAfter.SelectedValue = -1
                                End If
                            End If
                        End If
                    End With 'objDT.Rows(0)
                End If

                ' Controls stay enabled for a duplicate, where CID equals DCID, and are locked
                ' when viewing an existing message. Enabling also resets the target time to now.
                EnbleControls(NZInt(ViewState("CID"), 0) = NZInt(ViewState("DCID"), 0)) 'Disable Duplicated message.
            Else
                ' When the record is missing, the alert closes the window, and ChangeType and
                ' ResetValidators are skipped.
                ClientScript.RegisterClientScriptBlock(Me.GetType, "ErrDT", "<script>alert('Contact record not found. Please inform the system administrator.');self.close();</script>;")
                Exit Sub
            End If
        End If

        ' Runs for new and loaded messages alike, once the type is known.
        ChangeType() 'Populate the page layout
        ResetValidators()
    End Sub

    ''' <summary>
    ''' Enables or locks the message and schedule inputs together. When locked, it also hides the
    ''' rich text editor and both send buttons (Test and btnSend) and explains why in lblError.
    ''' </summary>
    Private Sub EnbleControls(ByVal bEnable As Boolean)
        If bEnable Then txtTargetTime.xDateTime = Now() 'Reset to current Datetime. Kinda' important

        pnMsg.Enabled = bEnable
        ddlType.Enabled = bEnable
        ddlTagNames.Enabled = bEnable
        ddlCond.Enabled = bEnable
        rtaEdit.Visible = bEnable
        ddlReport.Enabled = bEnable
        pnSchedule.Enabled = bEnable
        txtTargetDate.Enabled = bEnable
        txtDateFrom.Enabled = bEnable
        txtDateTo.Enabled = bEnable
        ddlERepType.Enabled = bEnable
        ddlSpecialDates.Enabled = bEnable
        ddlDateMod.Enabled = bEnable
        ddlBeforeAfter.Enabled = bEnable
        Test.Visible = bEnable
        btnSend.Visible = bEnable
        If Not bEnable Then lblError.Text = "This message cannot be edited. To changes the message,<br>please cancel and duplicate the existing message."
    End Sub

    ''' <summary>
    ''' Sets the test button caption and instructions from the selected type's text. It shows the
    ''' parts used only by type 1: the details cell, preview frame, preview link and reply/sender
    ''' rows. For other types the plain message box shows instead, and the message cell spans 2
    ''' columns rather than 1 because the details cell is hidden.
    ''' </summary>
    Private Sub ChangeType()
        btnTest.Text = "Test Send " & ddlType.SelectedItem.Text
        lblTestMsg.Text = "To test the sending of your " & ddlType.Items(ddlType.SelectedIndex).Text & _
                                                " message, enter one " & ddlType.Items(ddlType.SelectedIndex).Text & _
                                                " recipient below and click on '" & btnTest.Text & "'"

        tdMsgDetails.Visible = (ddlType.SelectedValue = 1)
        tdMsg.ColSpan = 1 + IIf(tdMsgDetails.Visible, 0, 1)

        frmPreview.Visible = (ddlType.SelectedValue = 1)

        txtMsg.Visible = Not frmPreview.Visible
        lbnPreview.Visible = frmPreview.Visible

        trEAdd.Visible = (ddlType.SelectedValue = 1)
        trEAddName.Visible = trEAdd.Visible
    End Sub

    ''' <summary>
    ''' Enables the validators for a normal send: reply address for type 1, text message for other
    ''' types, the one URL validator matching the checked link option, and the offset validator only
    ''' for an event-based recurring schedule. The test recipient is never required here, so
    ''' ordinary postbacks are not blocked by an empty test box.
    ''' </summary>
    Private Sub ResetValidators()
        rfReplyAdd.Enabled = (ddlType.SelectedValue = 1)
        revReplyAdd.Enabled = (ddlType.SelectedValue = 1)
        rfTxtMsg.Enabled = (ddlType.SelectedValue <> 1)
        rfUrlMsg.Enabled = rbnExURL.Checked And (ddlType.SelectedValue = 1)
        rfvKBURL.Enabled = rbnKBURL.Checked And (ddlType.SelectedValue = 1)
        rfvReportURL.Enabled = rbnReportURL.Checked And (ddlType.SelectedValue = 1)
        cvDateMod.Enabled = (rbnEV.Checked And rbnFED.Checked)
        rfTestRecipient.Enabled = False
    End Sub

    ''' <summary>
    ''' Same as ResetValidators except that the offset check is off and the test recipient is
    ''' required, because a test send goes out at once and ignores the schedule.
    ''' </summary>
    Private Sub ResetValidatorsToTestSend()
        rfReplyAdd.Enabled = (ddlType.SelectedValue = 1)
        revReplyAdd.Enabled = (ddlType.SelectedValue = 1)
        rfTxtMsg.Enabled = (ddlType.SelectedValue <> 1)
        rfUrlMsg.Enabled = rbnExURL.Checked And (ddlType.SelectedValue = 1)
        rfvKBURL.Enabled = rbnKBURL.Checked And (ddlType.SelectedValue = 1)
        rfvReportURL.Enabled = rbnReportURL.Checked And (ddlType.SelectedValue = 1)
        cvDateMod.Enabled = False
        rfTestRecipient.Enabled = True
    End Sub

    ''' <summary>
    ''' A type change redoes the layout and the validators together, since both read
    ''' ddlType.SelectedValue.
    ''' </summary>
    Private Sub ddlType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlType.SelectedIndexChanged
        ChangeType() 'Populate the page layout
        ResetValidators()
    End Sub

    ''' <summary>
    ''' Validates with the test-send rules, sends one test message of the selected type to
    ''' txtTestRecipient, shows an alert on success, and always restores the normal validators at
    ''' the end.
    ''' </summary>
    Private Sub btnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTest.Click
        ResetValidatorsToTestSend()

        Page.Validate()
        If Page.IsValid Then
            Dim successful As Boolean
            Dim strURLBody As String, strTagNames As String

            ' Takes iRoleID from vwCtcPRoles for the current login, using the same minus-one
            ' adjustment on GetNextNo2. getSMSBody depends on this value.
            iRoleID = GetNextNo2("RoleID", "vwCtcPRoles", "WHERE LoginID = " & GetCurrentLoginID()) - 1

            Select Case ddlType.SelectedValue
                Case 1
                    ' The KB link's &extAcc=0 becomes 2 when EmailEmbed is on and 1 otherwise,
                    ' matched case-insensitively. A checked external or report option then
                    ' overwrites strURL, so only the checked option's URL is used.
                    If rbnKBURL.Checked Then
                        If EmailEmbed Then
                            strURL = Replace(txtKBURL.Text, "&extAcc=0", "&extAcc=2", , , vbTextCompare)
                        Else
                            strURL = Replace(txtKBURL.Text, "&extAcc=0", "&extAcc=1", , , vbTextCompare)
                        End If
                    End If
                    If rbnExURL.Checked Then
                        strURL = txtUrlMsg.Text
                    End If
                    If rbnReportURL.Checked Then
                        strURL = txtReportURL.Text
                    End If

                    ' Packs the reply address and sender name as "reply|name", the form LoadData
                    ' splits apart. The same string is passed as the sender to the mail calls.
                    strTagNames = Trim(txtReplyAdd.Text) & "|" & Trim(txtSenderName.Text)

                    Dim strErrMsg As String = String.Empty
                    ' The first test creates a contact record and keeps its contact-info ID in
                    ' ViewState, and later tests in the same window update that record instead of
                    ' creating new ones. If the update returns zero, an error is set and Exit
                    ' Select skips the send.
                    If NZInt(ViewState("TestSendCIID"), 0) > 0 Then
                        If UpdateSingleContact2(ViewState("TestSendCIID"), NZStr(GetCurrentLoginID(), ""), vbNullString, vbNullString, vbNullString, _
                                                          Format(Now(), "d MMM yyyy"), strTagNames, txtSubject.Text, vbNullString, _
                                                          "Email", strURL, vbNullString, "O", vbNullString, _
                                                          NZStr(GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson), ""), vbNullString, "X", _
                                                          "Test Send", True, vbNullString, _
                                                         NZStr(rtaEdit.InfoID, ""), NZStr(rtaEdit.FileID, ""), vbNullString, vbNullString, vbNullString, strErrMsg) = 0 Then
                            lblError.Text = "Error saving Test Send email."
                            Exit Select
                        End If
                    Else
                        ' After creating the record, TestSendCID is looked up from
                        ' tblCtcContactInfo for the new info ID, with the minus-one adjustment. It
                        ' is needed for the cache keys cleared after sending.
                        ViewState("TestSendCIID") = CreateSingleContact2(NZStr(GetCurrentLoginID(), ""), vbNullString, vbNullString, vbNullString, Format(Now(), "d MMM yyyy"), strTagNames, txtSubject.Text, vbNullString, _
                                            "Email", strURL, vbNullString, "O", vbNullString, _
                                            NZStr(GetCurrentRoleID(draraVelPickerTextBox.PickerType.PickPerson), ""), vbNullString, "X", _
                                            "Test Send", True, SingleContactReturn.CID_CIID, vbNullString, _
                                            NZStr(rtaEdit.InfoID, ""), NZStr(rtaEdit.FileID, ""), vbNullString, vbNullString, "Default", strErrMsg)
                        ViewState("TestSendCID") = GetNextNo2("ContactID", "tblCtcContactInfo", "Where ContactInfoID = " & ViewState("TestSendCIID")) - 1

                    End If

                    ' Relative message page URL for this contact-info record, carrying a code from
                    ' GetContactInfoIDCode. Each send branch prefixes its own protocol, host and
                    ' application name.
                    strURLBody = "/draraVel/Contacts/Message.aspx?CIID=" & ViewState("TestSendCIID") & "&SC=" & GetContactInfoIDCode(ViewState("TestSendCIID"))

                    ' With EmailEmbed on, an external URL goes through SendEmailEmbed4 with the
                    ' full link. KB and report links go through SendEmailEmbedViaImpersonation4
                    ' with the current login ID, and the host and path are passed separately.
                    If EmailEmbed Then
                        If rbnExURL.Checked Then
                            ' The message ID is "<", the info ID zero-padded to 14 digits, "@", a
                            ' fixed label, a dot and the application path with "/" removed, then
                            ' ">". For example, info ID 42 under "/App" gives 00000000000042 and
                            ' App. The reverse path is passed only when AutoReversePath is on, and
                            ' the POP server only when POPb4SMTP is on.
                            successful = SendEmailEmbed4("<" & Format(ViewState("TestSendCIID"), "00000000000000") & "@BizCube." & Replace(Request.ApplicationPath, "/", "") & ">", _
                                        txtSubject.Text, _
                                        EmailAppProtocol & EmailAppIP & EmailAppName & strURLBody, _
                                        strTagNames, _
                                        txtTestRecipient.Text, _
                                        "", _
                                        GetDefaultEmailSettings.SMTPSvr, _
                                        GetDefaultEmailSettings.SMTPUser, _
                                        GetDefaultEmailSettings.SMTPPwd, _
                                        GetDefaultEmailSettings.SMTPAuth, _
                                        IIf(AutoReversePath = True, GetDefaultEmailSettings.SMTPEmailAddr, ""), _
                                        IIf(GetDefaultEmailSettings.POPb4SMTP = True, GetDefaultEmailSettings.POPSvr, ""), lblError.Text)
                        Else
                            Dim iLoginID As Integer
                            iLoginID = GetCurrentLoginID()
                            successful = SendEmailEmbedViaImpersonation4(iLoginID, _
                                                        "<" & Format(ViewState("TestSendCIID"), "00000000000000") & "@BizCube." & Replace(Request.ApplicationPath, "/", "") & ">", _
                                                        txtSubject.Text, _
                                                        EmailAppProtocol & EmailAppIP & EmailAppName, _
                                                        EmailAppName & strURLBody, _
                                                        strTagNames, _
                                                        txtTestRecipient.Text, _
                                                        "", _
                                                        GetDefaultEmailSettings.SMTPSvr, _
                                                        GetDefaultEmailSettings.SMTPUser, _
                                                        GetDefaultEmailSettings.SMTPPwd, _
                                                        GetDefaultEmailSettings.SMTPAuth, _
                                                        IIf(AutoReversePath = True, GetDefaultEmailSettings.SMTPEmailAddr, ""), _
                                                        IIf(GetDefaultEmailSettings.POPb4SMTP = True, GetDefaultEmailSettings.POPSvr, ""), _
                                                        lblError.Text)
                        End If
                    Else
                        ' Without EmailEmbed, the body is fetched first, directly for an external
                        ' URL and through the login-impersonating helper otherwise. SendEmail4
                        ' then mails it with the same message ID and settings.
                        Dim strSourceURL As String, strMsgBody As String
                        If rbnExURL.Checked Then
                            strSourceURL = AppProtocol & AppIP & AppName & strURLBody
                            strMsgBody = getAttachmentBody2(strSourceURL, EmailHeader, lblError.Text, EmailAppProtocol & EmailAppIP & EmailAppName & strURLBody, AppProtocol & AppIP & AppName & strURLBody)
                        Else
                            Dim iLoginID As Integer
                            iLoginID = GetCurrentLoginID()
                            strMsgBody = getAttachmentBodyViaImpersonation2(iLoginID, AppProtocol & AppIP, AppName, strURLBody, EmailHeader, lblError.Text, EmailAppProtocol & EmailAppIP, EmailAppName, AppProtocol & AppIP & AppName & strURLBody)
                        End If
                        successful = SendEmail4("<" & Format(ViewState("TestSendCIID"), "00000000000000") & "@BizCube." & Replace(Request.ApplicationPath, "/", "") & ">", _
                                     txtSubject.Text, _
                                     strMsgBody, _
                                     strTagNames, _
                                     txtTestRecipient.Text, _
                                     "", _
                                     GetDefaultEmailSettings.SMTPSvr, _
                                     GetDefaultEmailSettings.SMTPUser, _
                                     GetDefaultEmailSettings.SMTPPwd, _
                                     GetDefaultEmailSettings.SMTPAuth, _
                                     IIf(AutoReversePath = True, GetDefaultEmailSettings.SMTPEmailAddr, ""), _
                                     IIf(GetDefaultEmailSettings.POPb4SMTP = True, GetDefaultEmailSettings.POPSvr, ""), lblError.Text)
                    End If

                    ' Removes the cache entries keyed "CID<cid>-<ciid>" and "URLCount<cid>" for
                    ' the test record, so a later test in this window does not pick up entries
                    ' left by this one.
                    If Not Cache("CID" & ViewState("TestSendCID") & "-" & ViewState("TestSendCIID")) Is Nothing Then Cache.Remove("CID" & ViewState("TestSendCID") & "-" & ViewState("TestSendCIID"))
                    If Not Cache("URLCount" & ViewState("TestSendCID")) Is Nothing Then Cache.Remove("URLCount" & ViewState("TestSendCID"))
                ' Only a non-blank recipient is tried. A failed SMS shows an alert and a blank
                ' recipient appends an error, and neither case sets successful.
                Case 2
                    If txtTestRecipient.Text.Trim.Length > 0 Then
                        successful = SendSMS(txtTestRecipient.Text, getSMSBody())
                        If Not successful Then
                            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SMSFailed", "<script>alert('Failed to send SMS, please re-check the test recipient mobile number.');</script>")
                        End If
                    Else
                        lblError.Text &= "Invalid Test Recipient Mobile number.<br>"
                    End If
            End Select

            ' successful stays False on every failure path, including the type 1 update error, so
            ' the alert only follows a completed send.
            If successful Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>alert('A test " & ddlType.SelectedItem.Text & " is being sent successfully to " & txtTestRecipient.Text & ".');</script>")
            End If
        End If

        ' Restores the normal validators whether or not validation or sending succeeded.
        ResetValidators()
    End Sub

    ''' <summary>
    ''' Builds the SMS text from the trimmed message with TransmorgifyText for the role in iRoleID,
    ''' which btnTest_Click must have set earlier in the same request. Shortlist is passed as an
    ''' empty tag name.
    ''' </summary>
    Private Function getSMSBody() As String
        Return TransmorgifyText(Trim(txtMsg.Text), _
                                "TestEmailSMS", _
                                iRoleID, _
                                IIf(ddlTagNames.SelectedValue = "Shortlist", "", ddlTagNames.SelectedValue), "", False, False, True, lblError.Text)
    End Function

    ''' <summary>
    ''' Saves the message as a contact record and, for an event schedule, a special-dates schedule,
    ''' then inserts shortlist recipients explicitly. On success it tells the opener window to
    ''' refresh with the new CID and closes this one.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' A CID that differs from DCID means an existing message opened for viewing. Sending then
        ' only closes the window, so that record is never saved again.
        If NZInt(ViewState("CID"), 0) <> NZInt(ViewState("DCID"), 0) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "closeme", "<script>self.close();</script>")
            Exit Sub
        End If
        ' Resets to the normal validator set first, so a previous test-send configuration cannot
        ' leave the test recipient required.
        ResetValidators()
        Page.Validate()
        If Not Page.IsValid Then
            Exit Sub
        End If

        Dim blnSuccess As Boolean
        Dim iSDMod As Integer, dtSchedule As DateTime, strSDE As String, strSDTN1 As String, strSDTN2 As String, strTagNames As String

        ' These date checks go beyond the validators. A one-off schedule needs a send-after date,
        ' and a recurring one needs a from date no later than any given until date. Each failure
        ' appends a message and stops before anything is saved.
        If rbnMS.Checked And txtTargetDate.xIsEmpty Then
            lblError.Text &= "Send After date is required"
            Exit Sub
        ElseIf rbnEV.Checked Then
            If txtDateFrom.xIsEmpty Then
                lblError.Text &= "Valid From date is required"
                Exit Sub
            ElseIf Not txtDateTo.xIsEmpty And txtDateFrom.xDate > txtDateTo.xDate Then
                lblError.Text &= "Valid From date must be earlier then Valid Until date"
                Exit Sub
            End If
        End If

        ' The schedule time prefers the combined date-time control and falls back to the date-only
        ' control when that is empty. It is saved as d MMM yyyy HH:mm.
        If rbnEV.Checked Then
            If txtTimeFrom.xIsEmpty Then
                dtSchedule = txtDateFrom.xDate
            Else
                dtSchedule = txtTimeFrom.xDateTime
            End If
        Else
            If txtTargetTime.xIsEmpty Then
                dtSchedule = txtTargetDate.xDate
            Else
                dtSchedule = txtTargetTime.xDateTime
            End If
        End If

        strTagNames = ""
        ' For type 1 the body lives at the URL, so txtMsg is emptied before saving. Other types
        ' save the text with an empty URL and an empty reply/sender string.
        If ddlType.SelectedValue = 1 Then
            txtMsg.Text = ""

            ''Delete InfoNugget/File if not used!!!
            If Not rbnKBURL.Checked And rtaEdit.FileID > -1 Then
                Call RichTextFileDeletion(rtaEdit)
            ElseIf EmailEmbed Then
                strURL = Replace(txtKBURL.Text, "&extAcc=0", "&extAcc=2", , , vbTextCompare)
            Else
                strURL = Replace(txtKBURL.Text, "&extAcc=0", "&extAcc=1", , , vbTextCompare)
            End If
            If rbnExURL.Checked Then
                strURL = txtUrlMsg.Text
            End If
            If rbnReportURL.Checked Then
                strURL = txtReportURL.Text
            End If

            strTagNames = Trim(txtReplyAdd.Text) & "|" & Trim(txtSenderName.Text)
        Else
            strURL = ""
        End If

        ' The special-date fields default to empty and the offset to 0, which is what a
        ' fixed-start-date schedule saves.
        strSDE = "" : strSDTN1 = "" : strSDTN2 = "" : iSDMod = 0
        If rbnFED.Checked Then
            Dim arrTemp() As String
            ' Splits the event key on "|" into up to three parts and ignores anything beyond the
            ' third. For example, "T|F|C" gives T, F and C, and "T" gives T with the other two
            ' empty.
            arrTemp = Split(ddlSpecialDates.SelectedValue, "|")
            Select Case arrTemp.Length
                Case 1
                    strSDE = arrTemp(0)
                Case 2
                    strSDE = arrTemp(0)
                    strSDTN1 = arrTemp(1)
                Case Is >= 3
                    strSDE = arrTemp(0)
                    strSDTN1 = arrTemp(1)
                    strSDTN2 = arrTemp(2)
            End Select
            ' Offset = number × unit value × before/after, with non-numeric parts counting as 0.
            ' For example, 2 with a unit value of 10 and before/after -1 gives -20, which LoadData
            ' decodes by its sign and by the highest-index unit dividing 20.
            iSDMod = NZInt(txtDateMod.Text, 0) * NZInt(ddlDateMod.SelectedValue, 0) * NZInt(ddlBeforeAfter.SelectedValue, 0)
        End If

        ' Recounted now so the saved count and the zero check reflect the current tag and filter,
        ' not what the page showed when it loaded.
        Dim ContactTnCount As Integer = RepopulateTargetCount() 'Recalculate to produce the most updated tgCount.

        ' A zero count stops the save only for Shortlist; a tag with no contacts is still saved
        ' after the message is appended. A nonzero count is negated for one-off sends, so the
        ' saved sign tells one-off (negative) from recurring (positive).
        If ContactTnCount = 0 Then
            lblError.Text &= "There are 0 contacts " & IIf(ddlTagNames.SelectedValue = "Shortlist", "in your shortlist", "tag to '" & ddlTagNames.SelectedValue & "'") & ".<br>"
            If ddlTagNames.SelectedValue = "Shortlist" Then
                Exit Sub
            End If
        Else
            If rbnEV.Checked = False Then
                ContactTnCount = -ContactTnCount
            End If
        End If

        ' The service index overload is used only when Page_Load made the service dropdown
        ' visible; otherwise CreateContact2 receives the same values. Shortlist, condition index 0
        ' and filter index 0 are saved as Nothing.
        Dim iddlSvc As iControls.iDropDownList = Nothing
        iddlSvc = Me.Page.FindControl("iddlSvcIndex")
        If Not iddlSvc Is Nothing And iddlSvc.Visible Then
            ViewState("CID") = CreateContact2WSvcIndex(NZStr(GetCurrentLoginID(), ""), _
                                            IIf(ddlTagNames.SelectedValue = "Shortlist", Nothing, ddlTagNames.SelectedValue), _
                                            IIf(Not ddlCond.SelectedIndex = 0, ddlCond.SelectedValue, Nothing), _
                                            IIf(Not ddlFilterTagNames.SelectedIndex = 0, ddlFilterTagNames.SelectedValue, Nothing), _
                                            Format(dtSchedule, "d MMM yyyy HH:mm"), _
                                            strTagNames, _
                                            txtSubject.Text, _
                                            txtMsg.Text, _
                                            ddlType.SelectedItem.Text, _
                                            strURL, _
                                            Nothing, "O", Nothing, _
                                            ContactTnCount, _
                                            Nothing, NZStr(rtaEdit.InfoID, ""), NZStr(rtaEdit.FileID, ""), Nothing, _
                                            Nothing, _
                                            "P", _
                                            "Default", _
                                            iddlSvc.SelectedItem.Value, _
                                            "")
        Else
            ViewState("CID") = CreateContact2(NZStr(GetCurrentLoginID(), ""), _
                                            IIf(ddlTagNames.SelectedValue = "Shortlist", Nothing, ddlTagNames.SelectedValue), _
                                            IIf(Not ddlCond.SelectedIndex = 0, ddlCond.SelectedValue, Nothing), _
                                            IIf(Not ddlFilterTagNames.SelectedIndex = 0, ddlFilterTagNames.SelectedValue, Nothing), _
                                            Format(dtSchedule, "d MMM yyyy HH:mm"), _
                                            strTagNames, _
                                            txtSubject.Text, _
                                            txtMsg.Text, _
                                            ddlType.SelectedItem.Text, _
                                            strURL, _
                                            Nothing, "O", Nothing, _
                                            ContactTnCount, _
                                            Nothing, NZStr(rtaEdit.InfoID, ""), NZStr(rtaEdit.FileID, ""), Nothing, _
                                            Nothing, _
                                            "P", _
                                            "Default", _
                                            "")
        End If

        'Contact Info for static groups usually means it's a private contact list.
        'ShortList falls under the static tag name category. But on the other hand, no contact info has to be generated for messages sent to ShortList
        If ViewState("CID") > 0 Then
            ' Only a positive CID goes on; otherwise blnSuccess stays False and no closing script
            ' is sent. A recurring message also needs a positive SDID from CreateSchedule2. Its
            ' until value comes from the time control, else the date control, else Nothing.
            If rbnEV.Checked Then
                ViewState("SDID") = CreateSchedule2(ViewState("CID"), _
                                    iSDMod, _
                                    Format(IIf(txtTimeFrom.xIsEmpty, txtDateFrom.xDate, txtTimeFrom.xDateTime), "d MMM yyyy HH:mm:ss"), _
                                    IIf(txtTimeTo.xIsEmpty, IIf(txtDateTo.xIsEmpty, Nothing, Format(txtDateTo.xDate, "d MMM yyyy HH:mm:ss")), Format(txtTimeTo.xDateTime, "d MMM yyyy HH:mm:ss")), _
                                    ddlERepType.SelectedValue, _
                                    strSDE, _
                                    strSDTN1, _
                                    strSDTN2, lblError.Text)
                If NZInt(ViewState("SDID"), 0) <= 0 Then
                    blnSuccess = False
                ElseIf ddlTagNames.SelectedValue = "Shortlist" And rbnEV.Checked Then
                    blnSuccess = InsertShortlistSDRoles() > 0
                Else
                    blnSuccess = True
                End If
            ElseIf ddlTagNames.SelectedValue = "Shortlist" And rbnEV.Checked = False Then
                blnSuccess = InsertShortlistContactInfo() > 0
            Else
                blnSuccess = True
            End If
        End If

        ' Response.Clear discards output written so far. The registered script shows an alert
        ' naming the listing that matches the schedule type. If the opener has an hRefresh field,
        ' it sets that field to the new CID and posts the opener back. Then it closes this window.
        If blnSuccess Then
            Response.Clear()
            Dim strScript As String = _
            "<script>alert('Your request is being processed." & _
            "\n" & IIf(rbnEV.Checked, "Please check \'Recurring Message Listing\' for details.", "Please check in \'Mass Contacts Status\' for its progress.") & "');" & _
            "if (window.opener != null) {if (window.opener.document.getElementById('hRefresh') != null) {" & _
            "window.opener.document.getElementById('hRefresh').value = " & ViewState("CID") & ";" & _
            "window.opener.__doPostBack('','');}}" & _
            "self.close();</script>"
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "mcp", strScript)
        End If
    End Sub

    ''' <summary>
    ''' Inserts contact-info rows for the shortlist under the new CID through InsertMassContactInfo2
    ''' and returns the count it reports. Only a positive count leads to updating the contact record
    ''' with the medium text; otherwise an error is appended.
    ''' </summary>
    Private Function InsertShortlistContactInfo() As Integer
        InsertShortlistContactInfo = InsertMassContactInfo2(ViewState("CID"), lblError.Text, GetCurrentLoginID())
        If InsertShortlistContactInfo > 0 Then
            Call UpdateContactViaCID2(ViewState("CID"), ddlType.SelectedItem.Text, lblError.Text)
        Else
            lblError.Text &= "Error inserting records to tblCtcContactInfo.<br>"
        End If
    End Function

    ''' <summary>
    ''' Copies the current login's shortlist rows (SearchID 0) into tblCtcSpecialDatesRoles under
    ''' the new SDID and returns the affected row count. btnSend_Click treats zero rows as failure,
    ''' and an error is appended.
    ''' </summary>
    Private Function InsertShortlistSDRoles() As Integer
        Dim strSQL As String = "INSERT INTO tblCtcSpecialDatesRoles (SDID, RoleID) " & _
                    "SELECT " & ViewState("SDID") & ", RoleID FROM tblCtcShortlist WHERE SearchID = 0 AND LoginID = " & GetCurrentLoginID()
        InsertShortlistSDRoles = ExecSQLNonQuery(strSQL, 240, False, "")
        If InsertShortlistSDRoles = 0 Then
            lblError.Text &= "Error inserting records into tblCtcSpecialDatesRoles.<br>"
        End If
    End Function

    ''' <summary>
    ''' A new main tag resets the condition to index 0 and rebuilds the filter list without that
    ''' tag, so no filter can refer to the tag now selected. Then the count is refreshed.
    ''' </summary>
    Private Sub ddlTagNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlTagNames.SelectedIndexChanged
        ddlCond.SelectedIndex = 0
        PopulateFilterTagName()
        RepopulateTargetCount()
    End Sub

    ''' <summary>
    ''' And binds tighter than Or, so this reads as: hUnseen 0 with both lists past index 0, or
    ''' hUnseen 1. This mirrors the client script, so removing an applied filter also refreshes the
    ''' count.
    ''' </summary>
    Private Sub ddlFilterTagNames_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlFilterTagNames.SelectedIndexChanged
        If hUnseen.Value = 0 And ddlCond.SelectedIndex <> 0 And ddlFilterTagNames.SelectedIndex <> 0 _
                        Or _
           hUnseen.Value = 1 Then RepopulateTargetCount()
    End Sub

    ''' <summary>
    ''' Same recount condition as the filter tag handler, raised from the condition list.
    ''' </summary>
    Private Sub ddlCond_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlCond.SelectedIndexChanged
        If hUnseen.Value = 0 And ddlCond.SelectedIndex <> 0 And ddlFilterTagNames.SelectedIndex <> 0 _
                        Or _
           hUnseen.Value = 1 Then RepopulateTargetCount()
    End Sub

    ''' <summary>
    ''' A file saved in the editor produces a KB file-access URL with its FileID, its InfoID, the
    ''' latest version from KBAPI.GetLatestVersion and &amp;extAcc=0, and selects the KB option.
    ''' Sending later rewrites the access flag.
    ''' </summary>
    Private Sub rtaEdit_OnFileSaved(ByVal sender As Object, ByVal e As EventArgs) Handles rtaEdit.OnFileSaved
        txtKBURL.Text = "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?FileID=" & rtaEdit.FileID & "&iid=" & rtaEdit.InfoID & "&vn=" & KBAPI.GetLatestVersion(rtaEdit.InfoID) & "&extAcc=0"
        rbnKBURL.Checked = True
    End Sub

    ''' <summary>
    ''' Accepts an optional leading minus and digits with an optional decimal part, so "-2.5"
    ''' passes. A leading minus flips ddlBeforeAfter between its two indexes. The text is then cut
    ''' to its integer digits ("-2.5" becomes "2"), and the number times the unit value must lie
    ''' between 0 and 133920. Empty text becomes 0 and is valid, and any other text fails.
    ''' </summary>
    Private Sub cvDateMod_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvDateMod.ServerValidate
        args.IsValid = Regex.IsMatch(txtDateMod.Text, "^\-?\d+(\.\d+)?$")
        If args.IsValid Then
            If Regex.IsMatch(txtDateMod.Text, "^\-") Then
                'Regex.IsMatch(txtDateMod.Text, "^\-") ensures that the initial dropdown is strictly "after" although it doesn't differentiate +2 days with -2 days.
                'Doing so in this order here ensures that if it was originally -2 (after) and ddlBeforeAfter.selectedIndex===0, it becomes ddlBeforeAfter.selectedIndex===1
                '                               and if it was originally +2 (before) and ddlBeforeAfter.selectedIndex===1, it becomes ddlBeforeAfter.selectedIndex===0
                ddlBeforeAfter.SelectedIndex = (ddlBeforeAfter.SelectedIndex + 1) Mod 2
            End If
            txtDateMod.Text = Regex.Replace(txtDateMod.Text, "^\-?(\d+){1}(\.\d+)?$", "$1")
            args.IsValid = ((NZInt(txtDateMod.Text, 0) * NZInt(ddlDateMod.SelectedValue, 0)) <= 133920 And (NZInt(txtDateMod.Text, 0) * NZInt(ddlDateMod.SelectedValue, 0)) >= 0)
        ElseIf Len(txtDateMod.Text) = 0 Then
            txtDateMod.Text = 0
            args.IsValid = True
        End If
    End Sub

    ''' <summary>
    ''' Both tab links share this handler, and the hidden field keeps the ClientID of whichever one
    ''' posted back.
    ''' </summary>
    Private Sub lbnMenuLink_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnSchedule.Click, lbnMsg.Click
        hSTabLink.Value = DirectCast(sender, LinkButton).ClientID
    End Sub
End Class

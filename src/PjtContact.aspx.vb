Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports iProject.iProject

''' <summary>
''' Shows or creates a meeting-style contact record for a project, together with its recipient list
''' and a set of reminders, and saves them all together. On the first request it copies the
''' query-string ids into ViewState and checks view permission. It then loads the contact, the
''' recipient table and the reminder table in that order. On postback it saves the editor's file.
''' Recipients and reminders travel between postbacks as DataTables in ViewState: each handler reads
''' a table back, changes it, and rebinds through LoadRecipients or LoadReminders, which store it
''' again. Nothing reaches the database until btnSend_Click writes the contact, replaces its
''' recipient rows, then creates or updates each reminder.
''' </summary>
Public Class PjtContact
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents hSTabLink As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents vsThisPage As System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents pnTabs As System.Web.UI.WebControls.Panel
    Protected WithEvents lbnMain As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnReminder As System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnMain As System.Web.UI.WebControls.Panel
    Protected WithEvents lblTargetDate As System.Web.UI.WebControls.Label
    Protected WithEvents txtTargetDate As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtTargetTime As PeterBlum.PetersDatePackage.TimeOfDayTextBox
    Protected WithEvents txtNewRecp As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtNewRecipient As draraVelPickerTextBox
    Protected WithEvents txtRecipient As System.Web.UI.WebControls.TextBox
    Protected WithEvents hRecipients As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rfSubject As System.Web.UI.WebControls.RequiredFieldValidator
    Protected WithEvents txtSubject As System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlFileList As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rteMessage As iKnowledgeBase.RichTextEditCtrl
    Protected WithEvents hShowRecp As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents dgRecipients As System.Web.UI.WebControls.DataGrid
    Protected WithEvents pnReminder As System.Web.UI.WebControls.Panel
    Protected WithEvents dgReminders As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lbnInsertAllReminder As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtReminderPersonName As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtRoleID As draraVelPickerTextBox
    Protected WithEvents ddlRemindVia As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtReminderDate As PeterBlum.PetersDatePackage.DateTextBox
    Protected WithEvents txtReminderTime As PeterBlum.PetersDatePackage.TimeOfDayTextBox
    Protected WithEvents txtReminderMessage As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnNewReminder As iControls.SingleClickButton
    Protected WithEvents btnSend As iControls.SingleClickButton
    Protected WithEvents btnPrint As iControls.SingleClickButton
    Protected WithEvents btnClose As System.Web.UI.WebControls.Button
    Protected WithEvents txtReminderMassage As System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Recipient rows with DisplayName, Organisation and RoleID, plus RoleType when filled here.
    ''' The field is only meaningful within one request, after it is rebuilt or read back from
    ''' ViewState("dtRecp").
    ''' </summary>
    Dim dtRecp As DataTable
    ''' <summary>
    ''' Reminder rows as bound to dgReminders. Like dtRecp, it is rebuilt or reread from
    ''' ViewState("dtReminder") at the start of each handler that uses it.
    ''' </summary>
    Dim dtReminder As DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' All four date and time boxes get the same format info on every request, before any
        ' handler reads their values.
        txtTargetDate.xDateTimeFormatInfo = DTFI
        txtTargetTime.xDateTimeFormatInfo = DTFI
        txtReminderDate.xDateTimeFormatInfo = DTFI
        txtReminderTime.xDateTimeFormatInfo = DTFI

        lblError.Text = ""
        If txtTargetTime.Text = "" Then    ' new page start with HH:mm=00:00 - causes NZDate to ignore the 0's when composing, so would record the date incorrectly ie set it to the meeting date but replace dd/MM with current date. 
            txtTargetTime.xDateTime = Now()
        End If

        If Not IsPostBack Then
            ' The ids are taken from the query string only once. Later postbacks use ViewState, so
            ' CID can change (in LoadData or after a create) without the URL changing.
            Me.ViewState("PJID") = Request.QueryString("PJID")
            Me.ViewState("CID") = Request.QueryString("CID")
            Me.ViewState("DCID") = Request.QueryString("DCID")
            Me.ViewState("M") = Request.QueryString("M")     '"Mtg"

            ' Without view permission, the alert is registered and btnClose_Click's script closes
            ' the window and refreshes the opener. No data is loaded.
            If Not iProject.iProject.HavePermission(Me.ViewState("PJID"), "draraVel", iProject.iProject.Permission.ViewData) Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "NoAccess", _
                    "<script>alert('You do not have sufficient permission to view this page');</script>" & vbCrLf)
                btnClose_Click(btnClose, New EventArgs)
                Exit Sub
            End If

            ' The order matters: LoadData may copy DCID into CID, and the two loaders after it
            ' branch on CID and DCID.
            LoadData()
            CreateRecipientDataTable()
            LoadReminder()
        Else
            ' On every postback the editor's content is written back to its file before the
            ' control event handlers run.
            rteMessage.SaveFileOverwrite(Nothing, Me.lblError.Text)
            HighlightRowOnHover(Me.Page, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Fills the title, subject, target time and editor. With a CID it reads that tblCtcContact row
    ''' and loads the editor content named by its InfoID. Without one, it starts new editor content
    ''' from a template. It always finishes with ChangePageControls unless the record is missing.
    ''' </summary>
    Private Sub LoadData()
        Dim sSQL As String = ""

        Me.lblName.Text = Server.HtmlEncode(CStr(Me.ViewState("PJID")))
        ' This is evaluated before DCID is copied into CID, so Print appears only when the page
        ' was opened with a CID, not with DCID alone.
        Me.btnPrint.Visible = NZInt(Me.ViewState("CID"), 0) > 0
        ' For example, CID=0 and DCID=42 gives CID=42, so record 42 is shown as the starting
        ' point. Because CID then equals DCID, Send later creates a new contact instead of
        ' updating 42.
        If NZInt(Me.ViewState("DCID"), 0) > 0 Then Me.ViewState("CID") = Me.ViewState("DCID")
        If NZInt(Me.ViewState("CID"), 0) > 0 Then
            '-- display required contact record

            sSQL = "SELECT TOP 1 Medium, TargetDate, Subject, Message, URL, FromAddress, RecCount, " & _
                "InfoID, FileID FROM tblCtcContact WHERE ContactID = " & NZInt(Me.ViewState("CID"), 0)
            Dim dt As New DataTable
            ' With no matching row, the alert is shown and loading stops. EnablePageControls and
            ' ChangePageControls are then skipped.
            If ExecSQLDR(sSQL, dt, 240, False, "") = 0 Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrDT", "<script>alert('Contact record not found. Please inform the system administrator.')</script>;")
                Exit Sub
            End If
            Dim dr As DataRow = dt.Rows(0)

            If NZInt(dr("InfoID"), 0) > 0 Then
                Dim iKBSource As Integer = dr("InfoID")
                Dim iID As Integer = iKBSource
                Dim sMsg As String = ""
                ' Cloning happens only when the page was opened by DCID, which made CID equal DCID
                ' above. iID starts as the source id, and the editor loads whatever iID holds
                ' after the call.
                If NZInt(Me.ViewState("DCID"), 0) = NZInt(Me.ViewState("CID"), 0) Then
                    iKnowledgeBase.KBAPI.CloneNugget(iKBSource, iID, sMsg, Me.lblError.Text)
                End If

                rteMessage.LoadNugget(iID, Me.lblError.Text)

                ' Only html or htm attachments are listed. The item selected after binding, the
                ' first, is loaded into the editor.
                Me.ddlFileList.DataSource = Me.rteMessage.GetAttachedFiles(Me.lblError.Text, "html,htm")
                Me.ddlFileList.DataBind()
                If Me.ddlFileList.Items.Count > 0 Then Me.rteMessage.LoadFile(Me.ddlFileList.SelectedValue, Me.lblError.Text, False)
            End If

            Me.txtSubject.Text = NZStr(dr("Subject"), "")
            If IsDate(dr("TargetDate")) Then
                ' The stored TargetDate goes into the time box only; txtTargetDate is left
                ' untouched.
                Me.txtTargetTime.xDateTime = dr("TargetDate")
            End If
            EnablePageControls(True)
            dr = Nothing
        Else
            '-- create new contact record
            If Len(Me.ViewState("M")) = 0 Then
                ' An empty M falls back to "MtgAdd". Otherwise the template is M plus "Add", so
                ' M="Mtg" gives the same "MtgAdd".
                rteMessage.TemplateID = "MtgAdd"
            Else
                rteMessage.TemplateID = Me.ViewState("M") & "Add"
            End If

            Me.rteMessage.NewNugget(Me.lblError.Text)
            Me.ddlFileList.DataSource = Me.rteMessage.GetAttachedFiles(Me.lblError.Text, "html,htm")
            Me.ddlFileList.DataBind()
            If Me.ddlFileList.Items.Count > 0 Then Me.rteMessage.LoadFile(Me.ddlFileList.SelectedValue, Me.lblError.Text, False)

        End If
        ChangePageControls()
    End Sub

    ''' <summary>
    ''' Builds the recipient table from one of three sources. With a DCID it takes that contact's
    ''' recipients whose Status is 'C'. With a CID it takes all of that contact's recipients.
    ''' Otherwise it takes the project roles returned by GetProjectRoles2, used as returned.
    ''' RoleType is added and filled only for the first two sources.
    ''' </summary>
    Private Sub CreateRecipientDataTable()
        Dim sSQL As String
        Dim drRow As DataRow

        dtRecp = New DataTable
        If NZInt(Me.ViewState("DCID"), 0) > 0 Then
            sSQL = "SELECT DISTINCT DisplayName, Organisation, vwCtcPRoles.RoleID FROM vwCtcPRoles" & _
                   " INNER JOIN tblCtcContactInfo ON tblCtcContactInfo.RoleID = vwCtcPRoles.RoleID" & _
                   " WHERE Status = 'C' AND ContactID = " & NZInt(Me.ViewState("DCID"), 0)
            ExecSQLDR(sSQL, dtRecp, 240, False, "")
        Else
            If NZInt(Me.ViewState("CID"), 0) > 0 Then
                sSQL = "SELECT DISTINCT DisplayName, Organisation, vwCtcPRoles.RoleID FROM vwCtcPRoles" & _
                       " INNER JOIN tblCtcContactInfo ON tblCtcContactInfo.RoleID = vwCtcPRoles.RoleID" & _
                       " WHERE ContactID = " & NZInt(Me.ViewState("CID"), 0)
                ExecSQLDR(sSQL, dtRecp, 240, False, "")
            Else
                dtRecp = iProject.iProject.GetProjectRoles2(ViewState("PJID"), "draraVel", Nothing)
            End If
        End If
        If NZInt(Me.ViewState("CID"), 0) > 0 Or NZInt(Me.ViewState("DCID"), 0) > 0 Then
            dtRecp.Columns.Add("RoleType")
            For Each drRow In dtRecp.Rows
                drRow.BeginEdit()
                drRow("RoleType") = iProject.iProject.GetProjectRolesRoleType(Me.ViewState("PJID"), "draraVel", CInt(drRow("RoleID")), Nothing)
                drRow.EndEdit()
            Next
        End If
        ' Accepting here marks the RoleType edits as unchanged. Later Delete plus AcceptChanges
        ' calls then remove rows outright instead of leaving them as Deleted rows.
        dtRecp.AcceptChanges()

        LoadRecipients()
    End Sub

    ''' <summary>
    ''' Rebinds the recipient grid and rebuilds the hidden summary. For rows (P1, O1) and (P2,
    ''' empty) the loop gives ", P1 (O1), P2 ()". Mid from position 3 drops the leading ", ", and
    ''' replacing " ()" leaves "P1 (O1), P2".
    ''' </summary>
    Private Sub LoadRecipients()
        Dim drRow As DataRow

        Me.hRecipients.Value = ""
        For Each drRow In dtRecp.Rows
            Me.hRecipients.Value &= ", " & NZStr(drRow("DisplayName"), "") & " (" & NZStr(drRow("Organisation"), "") & ")"
        Next
        Me.hRecipients.Value = Replace(Mid(Me.hRecipients.Value, 3), " ()", "")
        Me.dgRecipients.DataSource = dtRecp
        Me.dgRecipients.DataBind()
        HighlightRowOnHover(Me.Page, Me.dgRecipients)
        ' Every handler that changes recipients ends here, so ViewState always holds the latest
        ' table for the next postback.
        Me.ViewState("dtRecp") = dtRecp

        Me.dgRecipients.Visible = (Me.dgRecipients.Items.Count > 0)

    End Sub

    ''' <summary>
    ''' Builds the reminder table. For a saved contact it reads reminder rows from contacts whose
    ''' OContactID is CID, all with Edit = 0. For a new contact it creates an empty table with the
    ''' same column names. TargetDate is typed as DateTime there so sorting is by date, not text.
    ''' </summary>
    Private Sub LoadReminder()
        Dim i As Integer

        dtReminder = New DataTable

        If NZInt(Me.ViewState("CID"), 0) > 0 Then
            Dim sSQL As String
            sSQL = "SELECT CI1.RoleID, DisplayName, ISNULL(Message,'') AS Message, TargetDate, CI1.Status, Medium, CI1.ContactInfoID, 0 AS Edit" & _
                   " FROM tblCtcContactInfo CI1 INNER JOIN tblCtcContact C1 ON CI1.ContactID = C1.ContactID AND C1.OContactID = " & NZInt(Me.ViewState("CID"), 0) & _
                   " INNER JOIN vwCtcPRoles PR ON PR.RoleID = CI1.RoleID"
            ExecSQLDR(sSQL, dtReminder, 240, False, "")

        Else
            '--new contact
            dtReminder.Columns.Add("RoleID")
            dtReminder.Columns.Add("DisplayName")
            dtReminder.Columns.Add("Message")
            dtReminder.Columns.Add("TargetDate", Now.GetType)
            dtReminder.Columns.Add("Medium")
            dtReminder.Columns.Add("ContactInfoID")
            dtReminder.Columns.Add("Status")
            dtReminder.Columns.Add("Edit")
        End If

        ' Index holds each row's position in the table. ItemCommand uses the grid's data key as a
        ' row position, and its Delete case renumbers Index to keep the two aligned.
        dtReminder.Columns.Add("Index")
        For i = 0 To dtReminder.Rows.Count - 1
            dtReminder.Rows(i)("Index") = i
        Next
        dtReminder.AcceptChanges()
        LoadReminders()
    End Sub

    Private Sub LoadReminders()

        ' Rows marked "X" are waiting for deletion on save. They stay in the table but are hidden
        ' from the grid.
        dtReminder.DefaultView.RowFilter = "Status <> " & SQLQuotes2("X", DBType.DBString)
        ' Rows in edit mode (Edit=1) are listed first; the rest follow in date order. Binding the
        ' table uses its DefaultView, so this filter and sort apply.
        dtReminder.DefaultView.Sort = "Edit DESC, TargetDate"
        Me.dgReminders.DataSource = dtReminder
        Me.dgReminders.DataBind()
        HighlightRowOnHover(Me.Page, Me.dgReminders)
        Me.ViewState("dtReminder") = dtReminder

        Me.dgReminders.Visible = (dtReminder.Rows.Count > 0)

    End Sub

    Private Sub ChangePageControls()

        Dim iType As Integer
        Dim sSQL As String

        ' A missing lookup row gives 0. The result is kept in ViewState("TypeDispOrder").
        sSQL = "SELECT DispOrder FROM tblCtcLookup WHERE LookupCat = 'Medium' AND LookupKey = " & SQLQuotes2("Mtg", DBType.DBStringN)
        iType = NZInt(ExecSQLScalar(sSQL, 240, False, ""), 0)

        Me.btnSend.Text = "Save Details"
        ' With fewer than two files there is nothing to choose. Hiding the list by CSS visibility
        ' still renders it, so its selected value still posts back.
        If Me.ddlFileList.Items.Count < 2 Then
            Me.ddlFileList.Style.Add("visibility", "hidden")
        End If

        Me.ViewState("TypeDispOrder") = iType
    End Sub

    Private Sub EnablePageControls(ByVal bEnable As Boolean)
        Dim bAllowEnable As Boolean = True

        Me.txtSubject.Enabled = bEnable And bAllowEnable
        Me.txtTargetDate.Enabled = bEnable And bAllowEnable
        Me.txtTargetTime.Enabled = bEnable And bAllowEnable
        Me.btnSend.Enabled = bEnable And bAllowEnable
    End Sub

    ''' <summary>
    ''' Validates, then creates or updates the contact, replaces its recipients, and writes each
    ''' reminder. Each step runs only if the previous one succeeded.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click

        Dim bOK As Boolean
        Dim drRow As DataRow

        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        '-- save contact details
        dtRecp = Me.ViewState("dtRecp")

        ' CID differs from DCID only for a record opened by CID alone, or one already created on
        ' this page. A new page (both 0) or one opened by DCID creates a contact instead.
        If NZInt(Me.ViewState("CID"), 0) <> NZInt(Me.ViewState("DCID"), 0) Then
            ' The target comes from the time box when it has a value, otherwise from the date box.
            ' It is formatted as "d MMM yyyy HH:mm", so a date-only value is sent with 00:00.
            bOK = UpdateContact2(NZInt(Me.ViewState("CID"), 0), Nothing, Nothing, Nothing, Nothing, Format(IIf(txtTargetTime.xIsEmpty, txtTargetDate.xDate, txtTargetTime.xDateTime), "d MMM yyyy HH:mm"), "", _
                Me.txtSubject.Text, "", Me.ViewState("M"), "", Nothing, "O", Nothing, NZStr(dtRecp.Rows.Count, ""), Nothing, NZStr(Me.rteMessage.InfoID, ""), NZStr(-1, ""), Nothing, Me.ViewState("PJID"), "C", Nothing, "") > 0
        Else
            '--save a new record
            Me.ViewState("CID") = CreateContact2(NZStr(IGWebAppSecure.Main.GetCurrentLoginID(), ""), Nothing, Nothing, Nothing, Format(IIf(txtTargetTime.xIsEmpty, txtTargetDate.xDate, txtTargetTime.xDateTime), "d MMM yyyy HH:mm"), "", _
                        Me.txtSubject.Text, "", CStr(Me.ViewState("M")), "", Nothing, "O", Nothing, dtRecp.Rows.Count, Nothing, NZStr(Me.rteMessage.InfoID, ""), NZStr(-1, ""), Nothing, Me.ViewState("PJID"), "C", "Default", "")
            ' CID now holds the new id. It differs from DCID, so a second Send on the same page
            ' updates this record instead of creating another.
            bOK = (Me.ViewState("CID") > 0)
        End If

        '-- save contact info in tblCtcContactInfo
        If bOK Then bOK = SaveRecipient()

        '-- save reminder
        If bOK Then
            ' Reminders are written only after the contact and all recipients have saved.
            dtReminder = Me.ViewState("dtReminder")

            For Each drRow In dtReminder.Rows
                ' Reminders that already have a ContactInfoID are updated, including Status, so
                ' rows marked "X" are sent with that status. Rows without one are created.
                If NZInt(drRow("ContactInfoID"), 0) > 0 Then
                    ' The link is the page path with the first occurrence of the application path
                    ' removed, plus CID and PJID. The Email medium passes the default SMTP
                    ' address; any other medium passes Nothing.
                    UpdateReminderFromLoginID(CInt(drRow("ContactInfoID")), NZStr(IGWebAppSecure.Main.GetCurrentLoginID(), ""), NZStr(drRow("RoleID"), ""), _
                                              "Re: " & Me.txtSubject.Text, _
                                              drRow("Message"), drRow("Medium"), Replace(Me.Request.FilePath, Me.Request.ApplicationPath, "", 1, 1) & "?CID=" & Me.ViewState("CID") & "&PJID=" & Me.ViewState("PJID"), _
                                              Format(drRow("TargetDate"), "d MMM yyyy HH:mm"), drRow("Status"), _
                                              IIf(drRow("Medium") = "Email", GetDefaultEmailSettings.SMTPEmailAddr, Nothing), Nothing, Nothing, Me.ViewState("CID"), Me.ViewState("PJID"), Nothing, "")
                Else
                    CreateReminderFromLoginID(NZStr(IGWebAppSecure.Main.GetCurrentLoginID(), ""), NZStr(drRow("RoleID"), ""), _
                                              "Re: " & Me.txtSubject.Text, _
                                              drRow("Message"), drRow("Medium"), Replace(Me.Request.FilePath, Me.Request.ApplicationPath, "", 1, 1) & "?CID=" & Me.ViewState("CID") & "&PJID=" & Me.ViewState("PJID"), _
                                              Format(drRow("TargetDate"), "d MMM yyyy HH:mm"), _
                                              IIf(drRow("Medium") = "Email", GetDefaultEmailSettings.SMTPEmailAddr, Nothing), Nothing, Nothing, Me.ViewState("CID"), Me.ViewState("PJID"), "Default", "")
                End If
            Next
            ' Reloading from the database gives new reminders their ContactInfoID and clears any
            ' edit flags.
            LoadReminder()
        Else
            Me.lblError.Text &= "Error saving your request. Please contact the system administrator for help.<br>"
        End If

    End Sub

    ''' <summary>
    ''' Deletes every recipient row for CID, then inserts one per table row. It succeeds only if
    ''' every insert returned an id above 0. For example, with 3 rows and 2 successes it returns
    ''' False and adds an error, and the 2 inserted rows remain.
    ''' </summary>
    Private Function SaveRecipient() As Boolean
        Dim iResults As Integer
        Dim i As Integer
        Dim bOK As Boolean
        Dim drRow As DataRow

        '-- delete all contact info in tblCtcContactInfo
        DeleteAllContactInfo2(CInt(Me.ViewState("CID")), "")

        '-- save all the recipients in the dataset to table tblCtcContactInfo
        dtRecp = Me.ViewState("dtRecp")
        For Each drRow In dtRecp.Rows
            i = CreateContactInfo2(CInt(Me.ViewState("CID")), drRow("RoleID"), Nothing, "C", Nothing, Nothing, Me.lblError.Text)
            If i > 0 Then iResults += 1
        Next
        bOK = (dtRecp.Rows.Count = iResults)
        If Not bOK Then Me.lblError.Text &= "Error saving Attendees.<br>"

        Return bOK
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        ' The script runs when the response loads. If the opener window is still open and has an
        ' hRefresh field, it sets that field to 1 and submits the opener's first form, then closes
        ' this window.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", _
                                               "<script>if (window.opener && !window.opener.closed) {" & _
                                               "if (window.opener.document.getElementById('hRefresh') != null) " & _
                                               "{window.opener.document.getElementById('hRefresh').value = 1;" & _
                                               "window.opener.document.forms[0].submit();}}" & vbCrLf & _
                                               "self.close();</script>")
    End Sub

    ''' <summary>
    ''' Builds a URL to the contact view page with the current CID, mode, selected file and editor
    ''' InfoID, and requests a print job for it. The job is fetched only when a job id above 0 comes
    ''' back.
    ''' </summary>
    Private Sub btnPrint_Click(sender As Object, e As EventArgs) Handles btnPrint.Click
        Dim iJobID As Integer
        Dim sErrMsg As String = ""
        Dim sUrl = PrintAppProtocol & PrintAppIP & PrintAppName & _
            "/draraVel/Contacts/ProjectContactView.aspx?PJID=" & Request.QueryString("PJID") & _
            "&CID=" & ViewState("CID") & "&M=" & ViewState("M") & _
            "&fn=" & Me.ddlFileList.SelectedValue & "&iid=" & Me.rteMessage.InfoID
        iJobID = BizCubeMain.PrintMain.RequestPrintHTML(sUrl, "Default", 7, False, 100, "", "", True, sErrMsg)
        If iJobID > 0 Then BizCubeMain.PrintMain.FetchPrintJob(iJobID, True, 500, 500, sErrMsg, "")
    End Sub

    Private Sub ddlFileList_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlFileList.SelectedIndexChanged
        ' Switches the editor to the chosen attachment file.
        rteMessage.LoadFile(Me.ddlFileList.SelectedValue, Me.lblError.Text, False)
    End Sub

    ''' <summary>
    ''' Builds one startup script that lists the imgRemind client id of every row. The header starts
    ''' the script, each item appends a line, and the footer registers and clears it. Any row in
    ''' edit mode disables Send until it is updated or cancelled; ItemCommand enables it again
    ''' before rebinding.
    ''' </summary>
    Private Sub dgReminders_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgReminders.ItemDataBound

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            With e.Item.DataItem
                ' DataItem is a row view of dtReminder, so Edit is read from the bound row.
                If .Item("Edit") = 1 Then
                    btnSend.Enabled = False
                    Dim ddlVia As DropDownList
                    CType(e.Item.FindControl("txtRemindDate"), PeterBlum.PetersDatePackage.DateTextBox).xDateTimeFormatInfo = dtFI
                    CType(e.Item.FindControl("txtRemindTime"), PeterBlum.PetersDatePackage.TimeOfDayTextBox).xDateTimeFormatInfo = dtFI
                    ddlVia = e.Item.FindControl("ddlVia")
                    ' The stored medium is selected only if the list contains it, which avoids
                    ' setting SelectedValue to a value that is not in the list.
                    If Not ddlVia.Items.FindByValue(e.Item.DataItem("Medium")) Is Nothing Then ddlVia.SelectedValue = e.Item.DataItem("Medium")

                    ' The row number passed is ItemIndex + 1, so the third grid row passes 3.
                    CType(e.Item.FindControl("imgRemind"), HtmlImage).Attributes.Add("onclick", "showAdv('" & e.Item.FindControl("txtRemindTime").ClientID & "'," & e.Item.ItemIndex + 1 & ");")
                    CType(e.Item.FindControl("imgRemind"), HtmlImage).Src = Session("SkinPath") & "/images/draraVel/calcalws.gif"
                End If
                Me.ViewState("ReminderScript") &= "imgArray[imgArray.length] = '" & e.Item.FindControl("imgRemind").ClientID & "';" & vbCrLf
            End With
        ElseIf e.Item.ItemType = ListItemType.Header Then
            Me.ViewState("ReminderScript") = "<script>" & vbCrLf & "<!--" & vbCrLf
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ClientScript.RegisterStartupScript(Me.GetType(), "ReminderF", Me.ViewState("ReminderScript") _
                & "-->" & vbCrLf & "</script>")
            ' Removing the key keeps the script from being carried in ViewState to the next
            ' request.
            Me.ViewState.Remove("ReminderScript")
        End If
    End Sub

    ''' <summary>
    ''' Applies a row command to dtReminder, using the row's data key as its table position, then
    ''' rebinds.
    ''' </summary>
    Private Sub dgReminders_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgReminders.ItemCommand
        Dim TargetDate As PeterBlum.PetersDatePackage.DateTextBox
        Dim TargetTime As PeterBlum.PetersDatePackage.TimeOfDayTextBox
        Dim drRow As DataRow
        Dim i As Integer
        Dim ii As Integer
        Dim bOK As Boolean

        dtReminder = Me.ViewState("dtReminder")

        ii = Me.dgReminders.DataKeys(e.Item.ItemIndex)

        btnSend.Enabled = True
        Select Case e.CommandName
            Case "Duplicate"
                ' Copies every column of the row. For example, duplicating in a 3-row table adds a
                ' row with Index 3 and Edit 1. It has no ContactInfoID, so it is created on save.
                drRow = dtReminder.NewRow
                For i = 0 To dtReminder.Rows(ii).ItemArray.Length - 1
                    drRow(i) = dtReminder.Rows(ii)(i)
                Next
                drRow("Index") = dtReminder.Rows.Count
                drRow("Edit") = 1
                drRow("ContactInfoID") = DBNull.Value
                dtReminder.Rows.Add(drRow)
            Case "Update"
                bOK = True
                TargetTime = e.Item.FindControl("txtRemindTime")
                TargetDate = e.Item.FindControl("txtRemindDate")
                ' At least one of date or time is required; the time box wins when both are set.
                If TargetTime.xIsEmpty And TargetDate.xIsEmpty Then
                    Me.lblError.Text &= "Reminder Date/Time is required.<br>"
                    bOK = False
                End If
                If bOK Then
                    dtReminder.Rows(ii)("Edit") = 0
                    dtReminder.Rows(ii)("Message") = CType(e.Item.FindControl("txtReminderMsg"), TextBox).Text
                    dtReminder.Rows(ii)("TargetDate") = IIf(TargetTime.xIsEmpty, TargetDate.xDate, TargetTime.xDateTime)
                    dtReminder.Rows(ii)("Medium") = CType(e.Item.FindControl("ddlVia"), DropDownList).SelectedValue
                End If
            Case "Edit"
                dtReminder.Rows(ii)("Edit") = 1
            Case "Delete"
                ' A row never saved is removed immediately and the later rows renumbered. For
                ' example, deleting Index 1 of 4 turns the old 2 and 3 into 1 and 2. A saved row
                ' is only marked "X", which is applied on Send.
                If IsDBNull(dtReminder.Rows(ii)("ContactInfoID")) Then      '-- remove row
                    dtReminder.Rows(ii).Delete()
                    dtReminder.AcceptChanges()
                    For i = ii To dtReminder.Rows.Count - 1
                        dtReminder.Rows(i)("Index") = i
                    Next
                Else                                                                    '-- remove row when save
                    dtReminder.Rows(ii)("Status") = "X"
                End If
            Case "Cancel"
                dtReminder.Rows(ii)("Edit") = 0
        End Select
        LoadReminders()
    End Sub

    ''' <summary>
    ''' Checks that a person is picked first, then that a date or time is given. It then appends a
    ''' new, non-editing reminder with Status "N". Afterwards it clears the person, time and
    ''' message, but the date box keeps its value.
    ''' </summary>
    Private Sub btnNewReminder_Click(sender As Object, e As EventArgs) Handles btnNewReminder.Click
        Dim drRow As DataRow
        Dim bOK As Boolean = True

        If Me.txtRoleID.RoleID <= 0 Then
            Me.lblError.Text &= "Please pick a person to add to reminder.<br>"
            bOK = False
        ElseIf Me.txtReminderTime.xIsEmpty And Me.txtReminderDate.xIsEmpty Then
            Me.lblError.Text &= "Reminder Date/Time is required.<br>"
            bOK = False
        End If

        If bOK Then
            dtReminder = Me.ViewState("dtReminder")
            drRow = dtReminder.NewRow
            drRow("RoleID") = Me.txtRoleID.RoleID
            drRow("DisplayName") = Me.txtRoleID.Text
            drRow("Message") = Me.txtReminderMessage.Text
            drRow("TargetDate") = IIf(Me.txtReminderTime.xIsEmpty, Me.txtReminderDate.xDate, Me.txtReminderTime.xDateTime)
            drRow("Medium") = Me.ddlRemindVia.SelectedValue
            drRow("Status") = "N"
            drRow("Edit") = "0"
            drRow("ContactInfoID") = DBNull.Value
            drRow("Index") = dtReminder.Rows.Count
            dtReminder.Rows.Add(drRow)
            LoadReminders()

            Me.txtRoleID.RoleID = -1
            Me.txtReminderTime.SetEmpty()
            Me.txtReminderMessage.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Adds one reminder per recipient, set to the current time and the chosen medium. Each is in
    ''' edit mode, so Send stays disabled until each one is updated or cancelled. A person who
    ''' already has a reminder gets another.
    ''' </summary>
    Private Sub lbnInsertAllReminder_Click(sender As Object, e As EventArgs) Handles lbnInsertAllReminder.Click
        dtReminder = Me.ViewState("dtReminder")
        dtRecp = Me.ViewState("dtRecp")
        Dim i As Integer
        Dim drRow As DataRow

        For i = 0 To dtRecp.Rows.Count - 1
            drRow = dtReminder.NewRow
            drRow("RoleID") = dtRecp.Rows(i)("RoleID")
            drRow("DisplayName") = dtRecp.Rows(i)("DisplayName")
            drRow("Message") = ""
            drRow("TargetDate") = Now()
            drRow("Medium") = Me.ddlRemindVia.SelectedValue
            drRow("Status") = "N"
            drRow("Edit") = "1"
            drRow("ContactInfoID") = DBNull.Value
            drRow("Index") = dtReminder.Rows.Count
            dtReminder.Rows.Add(drRow)
        Next
        LoadReminders()
    End Sub

    ''' <summary>
    ''' A RoleID of -1 means nothing is picked. A person already in the table is not added again.
    ''' GetRoleDetails fills only sOrg here, which becomes the Organisation column. The picker is
    ''' reset in both cases.
    ''' </summary>
    Private Sub txtNewRecipient_OnChange(sender As Object, e As EventArgs) Handles txtNewRecipient.OnChange
        Dim drRow As DataRow

        If Me.txtNewRecipient.RoleID = -1 Then Exit Sub

        dtRecp = Me.ViewState("dtRecp")

        '-- check if this person is already in the list
        If dtRecp.Select("RoleID = " & Me.txtNewRecipient.RoleID).Length = 0 Then
            drRow = dtRecp.NewRow
            Dim sOrg As String = ""
            GetRoleDetails(Me.txtNewRecipient.RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, sOrg, _
                           Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                           Nothing, Nothing, Nothing, Nothing, Nothing)
            drRow("DisplayName") = Me.txtNewRecipient.Text
            drRow("Organisation") = sOrg
            drRow("RoleID") = Me.txtNewRecipient.RoleID
            drRow("RoleType") = iProject.iProject.GetProjectRolesRoleType(Me.ViewState("PJID"), "draraVel", Me.txtNewRecipient.RoleID, Nothing)

            dtRecp.Rows.Add(drRow)
        End If
        Me.txtNewRecipient.RoleID = -1
        Me.txtNewRecp.Text = ""
        LoadRecipients()
    End Sub

    Private Sub dgRecipients_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgRecipients.ItemCommand
        Dim drRow As DataRow
        Dim drMatch As DataRow()

        dtRecp = Me.ViewState("dtRecp")
        ' Here the data key is the RoleID, so every row for that person is matched. Accepting
        ' after each Delete drops the rows at once, which keeps them out of ViewState and out of
        ' SaveRecipient's loop.
        drMatch = dtRecp.Select("RoleID = " & Me.dgRecipients.DataKeys(e.Item.ItemIndex))
        Select Case e.CommandName
            Case "Delete"
                For Each drRow In drMatch
                    drRow.Delete()
                    dtRecp.AcceptChanges()
                Next
        End Select
        LoadRecipients()

    End Sub

End Class

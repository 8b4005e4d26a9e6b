Option Explicit On

Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PeterBlum.PetersDatePackage

''' <summary>
''' Serves one contact record for one person, in a pop-up window. On the first request it keeps the
''' person ID and an optional contact-info ID from the query string in view state and checks view
''' permission. It then fills the medium and organisation lists and loads the contact and its
''' reminders. The chosen medium decides the address choices (LoadVia) and which fields, validators
''' and labels show (ChangePageControls). Reminders live in a DataTable kept in view state under
''' dtReminder, which the grid commands and the new-reminder button change in memory; only
''' btnSend_Click writes them, after the contact itself is created or updated. Opening an existing
''' record sets its Status to 'E' when the current login may edit it, and Close turns 'E' back into
''' 'C' or 'P'.
''' </summary>
Public Class SngContact
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' On the first request this checks permission and loads everything. On postbacks it only
    ''' re-applies row highlighting, so LoadData and LoadReminder do not rerun and overwrite what
    ''' the user typed or the view-state reminder table.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The date and time boxes get the shared format on every request, postbacks included,
        ' before any of their values are read.
        txtTargetDate.xDateTimeFormatInfo = DTFI
        txtTargetTime.xDateTimeFormatInfo = DTFI
        txtReminderDate.xDateTimeFormatInfo = DTFI
        txtReminderTime.xDateTimeFormatInfo = DTFI
        lblError.Text = ""
        ' An empty time box defaults to the current time. For an existing record, LoadData later
        ' replaces it with the stored contacted date.
        If txtTargetTime.Text = "" Then txtTargetTime.xDateTime = Now
        If Not IsPostBack Then
            ' The IDs are kept in view state so that postbacks use the first request's values. A
            ' missing or non-numeric CIID means a new contact, which every
            ' IsNumeric(ViewState("CIID")) check below relies on.
            ViewState("PID") = Request.QueryString("PID")
            ViewState("CIID") = Request.QueryString("CIID")

            'draraVel View Permission Checkpoint
            If HavePersonPermission(CType(ViewState("PID"), Integer), Permission.View) = False Then
                ' Without view permission, a script closes the window and nothing is loaded. The
                ' check runs only on the first request.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If
            'Load Type drop-down
            ddlType.ConnectionString = ConnStr
            ddlType.Populate(False)

            'Load Organisation drop-down
            ddlOrganisation.SQLString = "SELECT RoleID, ISNULL(Organisation,'Personal') as Organisation FROM tblCtcRoles WHERE PersonID = " & CInt(ViewState("PID"))
            ' The organisation list holds each role of this person, with a null organisation shown
            ' as 'Personal'. Its RoleID values are what LoadVia looks up with Rows.Find.
            ddlOrganisation.ConnectionString = ConnStr
            ddlOrganisation.Populate(False)

            lbnPreview.Attributes.Add("onclick", "document.getElementById('frmPreview').src = (/^https?:\/\//.test(document.getElementById('txtUrlMsg').value)?'':'/'+window.location.pathname.split('/')[1])+document.getElementById('txtUrlMsg').value;return false;")
            txtMsg.Attributes.Add("onkeyup", "doWordCount();")
            btnSend.ClientSideFuncCall = "checkURL('/iKB/InfoNugget/ExtFunc/FileAccess.aspx?FileID=',document.getElementById('rtaEdit_hfldf'))"

            ' LoadData runs after both lists are filled because it selects values in them.
            LoadData()
            LoadReminder()
        Else
            'Highlight row
            HighlightRowOnHover(Page)
        End If

    End Sub

    ''' <summary>
    ''' Shows the person's display name and, when CIID is numeric, the stored contact. It ends with
    ''' ChangePageControls so the layout matches the selected medium, except when the contact row is
    ''' not found.
    ''' </summary>
    Private Sub LoadData()
        Dim strSQL As String
        Dim drX As DataTable
        Dim drV As DataRow
        Dim bEnable As Boolean

        'Load page values
        strSQL = "SELECT DisplayName FROM tblCtcPersons WHERE PersonID = " & CInt(ViewState("PID"))
        lblName.Text = NZStr(ExecSQLScalar(strSQL))

        If IsNumeric(ViewState("CIID")) Then
            ' This update both claims the record for editing and tests the right to edit. It sets
            ' Status to 'E' only when the current login is the ContactPerson and either the status
            ' is 'P' or 'E' with RecCount 1, or the medium is Tel or Mtg. The count of affected
            ' rows becomes bEnable, so 0 rows leaves the form read-only.
            strSQL = "UPDATE tblCtcContactInfo SET Status = 'E' " _
                & "FROM tblCtcContact INNER JOIN tblCtcContactInfo " _
                & "ON tblCtcContact.ContactID = tblCtcContactInfo.ContactID " _
                & "WHERE ContactInfoID = " & CInt(ViewState("CIID")) _
                & " AND ContactPerson = " & IGWebAppSecure.Main.GetCurrentLoginID _
                & " AND (((Status = 'P' OR Status = 'E') AND RecCount = 1) OR Medium = 'Tel' OR Medium = 'Mtg')"
            bEnable = ExecSQLNonQuery(strSQL) <> 0

            ' ContactedDate falls back to the contact's TargetDate when the info row has no
            ' ContactDate, and ContactedVia falls back to 'Nil'.
            strSQL = "SELECT TOP 1 tblCtcContact.ContactPerson, tblCtcContact.Medium, ISNULL(tblCtcContactInfo.ContactDate, tblCtcContact.TargetDate) AS ContactedDate, " _
                & "tblCtcContact.Subject, tblCtcContact.Message AS Message, tblCtcContact.URL, tblCtcContactInfo.Status, " _
                & "isnull(tblCtcContactInfo.ContactedVia, 'Nil') AS ContactedVia, tblCtcRoles.RoleID, tblCtcContactInfo.Remarks, tblCtcContact.FromAddress, " _
                & "tblCtcContact.RecCount, tblCtcContact.InfoID, FileID " _
                & "FROM tblCtcContact INNER JOIN tblCtcContactInfo " _
                & "ON tblCtcContact.ContactID = tblCtcContactInfo.ContactID " _
                & "INNER JOIN tblCtcRoles " _
                & "ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID " _
                & "WHERE ContactInfoID = " & CInt(ViewState("CIID"))
            drX = New DataTable()
            ' The return value is treated as the row count. Zero stops here, which also skips
            ' ChangePageControls.
            If ExecSQLDR(strSQL, drX) = 0 Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrDT", "<script>alert('Contact record not found. Please inform the system administrator.')</script>;")
                Exit Sub
            End If

            drV = drX.Rows(0)

            ' Type and organisation are selected before LoadVia, since LoadVia builds the via list
            ' from those two selections.
            ddlType.SelectedValue = CStr(drV("Medium"))
            ddlOrganisation.SelectedValue = CStr(drV("RoleID"))
            LoadVia()

            ' A stored via value that is not in the rebuilt list (for example 'Nil') is inserted
            ' first and selected, so the saved value still shows.
            If ddlContactedVia.Items.FindByValue(CStr(drV("ContactedVia"))) Is Nothing Then
                ddlContactedVia.Items.Insert(0, New ListItem(CStr(drV("ContactedVia")), CStr(drV("ContactedVia"))))
                ddlContactedVia.SelectedIndex = 0
            Else
                ddlContactedVia.SelectedValue = CStr(drV("ContactedVia"))
            End If

            If IsNumeric(drV("InfoID")) Then rtaEdit.InfoID = CInt(drV("InfoID"))
            If IsNumeric(drV("FileID")) Then rtaEdit.FileID = CInt(drV("FileID"))

            txtSubject.Text = NZStr(drV("Subject"))
            txtReplyAdd.Text = NZStr(drV("FromAddress"))
            txtUrlMsg.Text = NZStr(drV("URL"))
            If IsDate(drV("ContactedDate")) Then txtTargetTime.xDateTime = CDate(drV("ContactedDate"))
            txtMsg.Text = NZStr(drV("Message"))
            ' The read-only state follows bEnable from the Status update and overrides the
            ' enabling that LoadVia did.
            ddlType.Enabled = bEnable
            Call EnablePageControls(bEnable)
            ' Remarks are shown only after LoadVia, because LoadVia clears lblError.
            lblError.Text = NZStr(drV("Remarks"))
        End If

        ChangePageControls()
    End Sub

    ''' <summary>
    ''' The medium's DispOrder in the lookup table picks the layout. 0 means a typed message in
    ''' txtMsg; any other value means a URL message shown in the preview frame. The value 1 also
    ''' shows tdMsgDetails.
    ''' </summary>
    Private Sub ChangePageControls()
        Dim strSQL As String
        Dim iDispOrder As Integer

        strSQL = "SELECT DispOrder FROM tblCtcLookup WHERE LookupCat = 'Medium' AND LookupKey = " & SQLQuotes2(ddlType.SelectedValue, DBType.DBStringN)
        iDispOrder = NZInt(ExecSQLScalar(strSQL))

        ' An existing record keeps the via list LoadData built. Only a new one rebuilds it here,
        ' with the button reading 'Send ' plus the medium's text for SMS and Email, or 'Save
        ' Details' otherwise.
        If IsNumeric(ViewState("CIID")) Then
            btnSend.Text = "Update"
        Else
            btnSend.Text = CType(IIf(ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Email", "Send " & ddlType.SelectedItem.Text, "Save Details"), String)
            LoadVia()
        End If

        rfReplyAdd.Enabled = ddlType.SelectedValue = "Email"
        revReplyAdd.Enabled = ddlType.SelectedValue = "Email"

        rtaEdit.TemplateID = ddlType.SelectedValue & "Add"

        rfUrlMsg.Enabled = iDispOrder <> 0
        revUrlMsg.Enabled = iDispOrder <> 0
        rfTxtMsg.Enabled = iDispOrder = 0
        ' For a URL-type medium, the text box still shows on an existing record that has message
        ' text and a blank URL. For example, DispOrder 2, CIID 5, txtMsg 'Hi' and an empty URL
        ' keep it visible. The preview frame appears only when the text box does not.
        txtMsg.Visible = iDispOrder = 0 Or (Len(txtMsg.Text) > 0 And Len(Trim(txtUrlMsg.Text)) = 0 And IsNumeric(ViewState("CIID")))
        frmPreview.Visible = iDispOrder <> 0 And Not txtMsg.Visible
        trEAdd.Visible = ddlType.SelectedValue = "Email"
        tdMsg.ColSpan = CType(IIf(iDispOrder = 0, "2", "1"), Integer)
        tdMsgDetails.Visible = iDispOrder = 1
        lblTxtMsg.Text = CType(IIf(iDispOrder = 0 Or txtMsg.Visible, "Message", "Message Preview"), String)
        lblTargetDate.Text = CType(IIf(ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Email", "Send After", "Contacted On"), String)

        ' Kept for btnSend_Click, which clears whichever of the message or the URL the current
        ' layout does not use.
        ViewState("TypeDispOrder") = iDispOrder
    End Sub

    Private Sub EnablePageControls(ByVal bEnable As Boolean)
        ddlOrganisation.Enabled = bEnable
        ddlContactedVia.Enabled = bEnable
        txtSubject.Enabled = bEnable
        txtReplyAdd.Enabled = bEnable
        txtUrlMsg.Enabled = bEnable
        txtMsg.Enabled = bEnable
        txtTargetDate.Enabled = bEnable
        txtTargetTime.Enabled = bEnable
        rtaEdit.Enabled = bEnable
        lbnPreview.Enabled = bEnable
        btnSend.Enabled = bEnable
    End Sub

    ''' <summary>
    ''' Rebuilds the contacted-via list from the person's roles. Addresses of the selected role come
    ''' first as plain entries, then new ones from other roles with a leading '*'. The two counts
    ''' set the status text and ViewState("Remarks"), and the form is enabled only if some address
    ''' was found. For media other than SMS, Email and Tel, the list stays empty and the form is
    ''' enabled.
    ''' </summary>
    Private Sub LoadVia()
        Dim strFieldM, strSQL, strVia As String
        Dim iCountP, iCountS As Integer
        Dim i, j As Integer
        Dim drV As DataTable
        Dim drX As DataRow
        Dim dc(0) As DataColumn

        strFieldM = ""
        iCountP = 0 : iCountS = 0

        ddlContactedVia.Items.Clear()
        lblError.Text = ""
        ' The remarks default to the text NULL and otherwise hold a text wrapped in single quotes.
        ViewState("Remarks") = "NULL"

        ddlContactedVia.Visible = (ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "Tel" Or ddlType.SelectedValue = "Fax")

        If ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "Tel" Then
            Select Case ddlType.SelectedValue
                Case "Email" : strFieldM = "tblCtcRoles.Email1, tblCtcRoles.Email2"
                Case "SMS" : strFieldM = "tblCtcRoles.Mobile"
                Case "Fax" : strFieldM = "tblCtcRoles.Fax"
                Case "Tel" : strFieldM = "tblCtcRoles.Tel1, tblCtcRoles.Tel2, tblCtcRoles.Mobile, tblCtcRoles.Fax"
            End Select

            ' RoleID is selected last, so columns 0 to Count-2 are only address fields. For Tel
            ' there are five columns, and indexes 0 to 3 are Tel1, Tel2, Mobile and Fax.
            strSQL = "SELECT " & strFieldM & ", RoleID FROM tblCtcRoles WHERE PersonID = " & CInt(ViewState("PID")) & " ORDER BY RoleID"
            drV = New DataTable()
            ExecSQLDR(strSQL, drV)

            ' RoleID is made the primary key so that Rows.Find can fetch the selected
            ' organisation's row.
            dc(0) = drV.Columns("RoleID")
            drV.PrimaryKey = dc

            For i = 0 To drV.Columns.Count - 2
                strVia = Trim(NZStr(drV.Rows.Find(ddlOrganisation.SelectedValue).Item(i)))
                If Len(strVia) > 0 Then
                    ' Duplicates within the selected role are skipped by text.
                    If ddlContactedVia.Items.FindByText(strVia) Is Nothing Then
                        iCountS += 1
                        ddlContactedVia.Items.Add(New ListItem(strVia, strVia))
                    End If
                End If
            Next

            For Each drX In drV.Rows
                If drX("RoleID") <> ddlOrganisation.SelectedValue Then
                    For j = 0 To drV.Columns.Count - 2
                        strVia = Trim(NZStr(drX(j)))
                        If Len(strVia) > 0 Then
                            ' Other roles are checked by value. An address the selected role
                            ' already listed is not added again with a '*', even though the
                            ' starred entries' text differs from their value.
                            If ddlContactedVia.Items.FindByValue(strVia) Is Nothing Then
                                iCountP += 1
                                ddlContactedVia.Items.Add(New ListItem("*" & strVia, strVia))
                            End If
                        End If
                    Next
                End If
            Next

            ' No address on any role gives one message. Addresses only on other roles (iCountS =
            ' 0) give the '1st degree' message. Otherwise the label stays empty.
            If iCountS + iCountP = 0 Then
                lblError.Text = "Status Report:<br>- " & lblName.Text & " (" & ddlOrganisation.SelectedItem.Text & ") record do not have a valid " & ddlType.SelectedItem.Text & " Contact Details.<br>"
                ViewState("Remarks") = "'Do not have a valid " & ddlType.SelectedItem.Text & " Contact Details.'"
            ElseIf iCountS = 0 Then
                lblError.Text = "Status Report:<br>- " & lblName.Text & " (" & ddlOrganisation.SelectedItem.Text & ") record do not have 1st degree " & ddlType.SelectedItem.Text & " Contact Details.<br>"
                ViewState("Remarks") = "'Do not have 1st degree " & ddlType.SelectedItem.Text & " Contact Details.'"
            End If

            EnablePageControls(iCountS + iCountP <> 0)
        Else
            Call EnablePageControls(True)
        End If

    End Sub

    ''' <summary>
    ''' For an existing contact, reads the reminder rows: info rows of contacts whose OContactID is
    ''' this record's ContactID, each with Edit 0. For a new contact, builds an empty table with the
    ''' same columns. Either way the table gets an Index column, a view that hides 'X' rows and
    ''' sorts by TargetDate, a grid bind and a copy in view state.
    ''' </summary>
    Private Sub LoadReminder()
        Dim strSQL As String
        Dim drV As New DataTable()
        Dim i As Integer

        If IsNumeric(ViewState("CIID")) Then
            strSQL = "SELECT CI2.RoleID, DisplayName, ISNULL(Message,'') AS Message, TargetDate, CI2.Status, Medium, CI2.ContactInfoID, 0 AS Edit " _
                & "FROM   tblCtcContactInfo CI1 INNER JOIN tblCtcContact C1 " _
                & "            ON CI1.ContactID = C1.OContactID " _
                & "            AND CI1.ContactInfoID = " & CInt(ViewState("CIID")) _
                & "       INNER JOIN tblCtcContactInfo CI2 " _
                & "            ON CI2.ContactID = C1.ContactID " _
                & "       INNER JOIN vwCtcPRoles PR " _
                & "            ON PR.RoleID = CI2.RoleID"
            ExecSQLDR(strSQL, drV)
        Else
            drV.Columns.Add("RoleID")
            drV.Columns.Add("DisplayName")
            drV.Columns.Add("Message")
            drV.Columns.Add("TargetDate", Now.GetType)
            drV.Columns.Add("Medium")
            drV.Columns.Add("ContactInfoID")
            drV.Columns.Add("Status")
            drV.Columns.Add("Edit")
        End If


        ' Index holds each row's position in Rows. ItemCommand uses the grid's key value as such a
        ' position, so Index must stay equal to the row's place in the table, whatever the view's
        ' sort and filter.
        drV.Columns.Add("Index")
        For i = 0 To drV.Rows.Count - 1
            drV.Rows(i).Item("Index") = i
        Next
        drV.AcceptChanges()

        ' Rows marked 'X' stay in the table but are hidden from the grid, so btnSend_Click can
        ' still send their status.
        drV.DefaultView.RowFilter = "Status <> " & SQLQuotes2("X", DBType.DBString)
        drV.DefaultView.Sort = "TargetDate"
        dgReminders.DataSource = drV
        dgReminders.DataBind()
        HighlightRowOnHover(Page, dgReminders)
        ' Grid commands, the new-reminder button and btnSend_Click all work on this view-state
        ' copy until Send writes it.
        ViewState("dtReminder") = drV
        dgReminders.Visible = (drV.Rows.Count > 0)
    End Sub

    ''' <summary>
    ''' Validates the page and saves the contact. It updates when CIID is numeric; otherwise it
    ''' creates the contact and keeps the new id in CIID. It then writes each reminder row under the
    ''' contact's ContactID and reloads the reminders with their new ids.
    ''' </summary>
    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim draraVelID As Integer
        Dim strError As String
        Dim drV As DataTable
        Dim drX As DataRow

        Page.Validate()
        If Not Page.IsValid Then Exit Sub

        ' For URL-type media the typed message is cleared, and the editor's file is deleted when
        ' the URL no longer points at it. For example, FileID 12 with a URL containing 'FileID=12'
        ' keeps the file. For text media the URL is cleared and any editor file is deleted.
        If ViewState("TypeDispOrder") <> 0 Then
            txtMsg.Text = ""
            If rtaEdit.FileID > -1 And InStr(txtUrlMsg.Text, "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?FileID=" & rtaEdit.FileID) = 0 Then RichTextFileDeletion(rtaEdit)
        Else
            txtUrlMsg.Text = ""
            If rtaEdit.FileID > -1 Then RichTextFileDeletion(rtaEdit)
        End If

        If ddlType.SelectedValue <> "Email" Then txtReplyAdd.Text = ""

        If IsNumeric(ViewState("CIID")) Then
            draraVelID = NZInt(ExecSQLScalar("SELECT ContactID FROM tblCtcContactInfo WHERE ContactInfoID = " & CInt(ViewState("CIID"))))

            Dim draraVelInfoID As Integer = CInt(ViewState("CIID"))
            ' Uses the time box when it is filled, else the date box, formatted as 'd MMM yyyy
            ' HH:mm'.
            Dim strTargetDate As String = Format(IIf(txtTargetTime.xIsEmpty, txtTargetDate.xDate, txtTargetTime.xDateTime), "d MMM yyyy HH:mm")
            Dim strFromAddress As String = txtReplyAdd.Text
            Dim strSubject As String = txtSubject.Text
            Dim strMessage As String = txtMsg.Text
            Dim strMedium As String = ddlType.SelectedValue
            Dim strURL As String = txtUrlMsg.Text
            Dim strDirection As String = "O"
            Dim strRoleID As String = ddlOrganisation.SelectedValue
            ' Email, SMS and Fax are saved with status 'P' and no contacted date. Other media are
            ' saved with status 'C' and the entered date.
            Dim strDate As String = CType(IIf(ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Fax", "", Format(IIf(txtTargetTime.xIsEmpty, txtTargetDate.xDate, txtTargetTime.xDateTime), "d MMM yyyy HH:mm")), String)
            Dim strStatus As String = CType(IIf(ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Fax", "P", "C"), String)
            Dim strRemark As String = lblError.Text
            Dim strContactedVia As String = ddlContactedVia.SelectedValue
            Dim strInfoID As String = NZStr(rtaEdit.InfoID)
            Dim strFileID As String = NZStr(rtaEdit.FileID)
            UpdateSingleContact2(draraVelInfoID, Nothing, Nothing, Nothing, Nothing, strTargetDate, strFromAddress, strSubject, strMessage, strMedium, strURL, Nothing, strDirection, Nothing, strRoleID, strDate, strStatus, strRemark, strContactedVia, Nothing, strInfoID, strFileID, Nothing, Nothing, Nothing, strError)
        Else
            ' The created record's identity goes into CIID, so from here on the page treats the
            ' record as existing, and the ContactID is read back from it.
            ViewState("CIID") = CreateSingleContact2(NZStr(IGWebAppSecure.Main.GetCurrentLoginID), Nothing, Nothing, Nothing, Format(txtTargetTime.xDateTime, "d MMM yyyy HH:mm"), CType(IIf(ddlType.SelectedValue = "Email", txtReplyAdd.Text, Nothing), String), txtSubject.Text, txtMsg.Text, ddlType.SelectedValue, txtUrlMsg.Text, Nothing, "O", Nothing, ddlOrganisation.SelectedValue, CType(IIf(ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Fax", Nothing, Format(txtTargetTime.xDateTime, "d MMM yyyy HH:mm")), String), CType(IIf(ddlType.SelectedValue = "Email" Or ddlType.SelectedValue = "SMS" Or ddlType.SelectedValue = "Fax", "P", "C"), String), lblError.Text, ddlContactedVia.SelectedValue, SingleContactReturn.Identity, Nothing, NZStr(rtaEdit.InfoID), NZStr(rtaEdit.FileID), Nothing, Nothing, "Default", strError)
            draraVelID = NZInt(ExecSQLScalar("SELECT ContactID FROM tblCtcContactInfo WHERE ContactInfoID = " & ViewState("CIID")))
        End If
        ' A refused create or update is shown, and no reminder is written for it.
        If Len(strError) > 0 Then lblError.Text = strError : Exit Sub

        ' Each reminder is written as a reply. It gets the subject 'Re: ' plus the contact
        ' subject, a URL back to this page with CIID and PID, the default SMTP sender for email
        ' reminders, and the contact's ContactID as parent. Rows with a ContactInfoID are updated
        ' with their own status, 'X' included; the others are created.
        drV = ViewState("dtReminder")
        For Each drX In drV.Rows
            If IsNumeric(drX("ContactInfoID")) Then 'Existing
                Dim draraVelInfoID As Integer = CInt(drX("ContactInfoID"))
                Dim strFromLoginID As String = NZStr(IGWebAppSecure.Main.GetCurrentLoginID)
                Dim strRoleID As String = NZStr(drX("RoleID"))
                Dim strSubject As String = "Re: " & txtSubject.Text
                Dim strMessage As String = drX("Message")
                Dim strMedium As String = drX("Medium")
                ' Replace with start 1 and count 1 removes only the first match of the application
                ' path. For example, '/app/SngContact.aspx' with '/app' gives '/SngContact.aspx'.
                Dim strURL As String = Replace(Request.FilePath, Request.ApplicationPath, "", 1, 1) & "?CIID=" & ViewState("CIID") & "&PID=" & ViewState("PID")
                Dim strTargetDate As String = Format(drX("TargetDate"), "d MMM yyyy HH:mm")
                Dim strStatus As String = drX("Status")
                Dim strFromAddress As String = CType(IIf(drX("Medium") = "Email", GetDefaultEmailSettings.SMTPEmailAddr, Nothing), String)
                Dim strParentID As String = NZStr(draraVelID)
                UpdateReminderFromLoginID(draraVelInfoID, strFromLoginID, strRoleID, strSubject, strMessage, strMedium, strURL, strTargetDate, strStatus, strFromAddress, Nothing, Nothing, strParentID, Nothing, Nothing, strError)
            Else 'New
                Dim strFromLoginID As String = NZStr(IGWebAppSecure.Main.GetCurrentLoginID)
                Dim strRoleID As String = NZStr(drX("RoleID"))
                Dim strSubject As String = "Re: " & txtSubject.Text
                Dim strMessage As String = NZStr(drX("Message"))
                Dim strMedium As String = NZStr(drX("Medium"))
                Dim strURL As String = Replace(Request.FilePath, Request.ApplicationPath, "", 1, 1) & "?CIID=" & ViewState("CIID") & "&PID=" & ViewState("PID")
                Dim strTargetDate As String = Format(drX("TargetDate"), "d MMM yyyy HH:mm")
                Dim strFromAddress As String = CType(IIf(drX("Medium") = "Email", GetDefaultEmailSettings.SMTPEmailAddr, Nothing), String)
                Dim strParentID As String = NZStr(draraVelID)
                Dim strTemplate As String = "Default"
                CreateReminderFromLoginID(strFromLoginID, strRoleID, strSubject, strMessage, strMedium, strURL, strTargetDate, strFromAddress, Nothing, Nothing, strParentID, Nothing, strTemplate, strError)
            End If
        Next
        ' The saved reminders are read back with their ids, so another Send updates them instead of adding them again.
        LoadReminder()
        ' Reminder errors are added after LoadReminder, which does not touch the label.
        lblError.Text &= strError

    End Sub

    Private Sub ddlOrganisation_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlOrganisation.SelectedIndexChanged
        LoadVia()
    End Sub

    ''' <summary>
    ''' A medium change both rebuilds the address list and switches the layout.
    ''' </summary>
    Private Sub ddlType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlType.SelectedIndexChanged
        LoadVia()
        ChangePageControls()
    End Sub

    ''' <summary>
    ''' Releases the edit claim that LoadData took. A row still in 'E' goes back to 'C' for Tel and
    ''' Mtg, or to 'P' otherwise; rows in other statuses are untouched.
    ''' </summary>
    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Dim strSQL As String

        If IsNumeric(ViewState("CIID")) Then
            strSQL = "UPDATE tblCtcContactInfo SET Status = CASE WHEN Medium LIKE 'Tel' OR Medium LIKE 'Mtg' THEN 'C' ELSE 'P' END " _
                & "FROM tblCtcContact INNER JOIN tblCtcContactInfo " _
                & "ON tblCtcContact.ContactID = tblCtcContactInfo.ContactID " _
                & "WHERE ContactInfoID = " & CInt(ViewState("CIID")) _
                & " AND Status = 'E'"
            ExecSQLNonQuery(strSQL)
        End If

        Response.Clear()
        ' The script sets the opener's hRefresh field to 1 and resubmits its form, then closes
        ' this window. It skips the opener step when the opener is gone or has no hRefresh field.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value = 1;window.opener.document.forms[0].submit();}}" & vbCrLf & "self.close();</script>")
    End Sub

    ''' <summary>
    ''' Any row in edit mode disables Send. Each ItemCommand re-enables it before rebinding, so Send
    ''' stays off only while some row is still open. The header starts a script in view state, each
    ''' data row appends its image id, and the footer registers the script and removes it.
    ''' </summary>
    Private Sub dgReminders_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgReminders.ItemDataBound
        Dim ddlVia As DropDownList

        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If e.Item.DataItem("Edit") = 1 Then
                btnSend.Enabled = False

                CType(e.Item.FindControl("txtRemindDate"), DateTextBox).xDateTimeFormatInfo = DTFI
                CType(e.Item.FindControl("txtRemindTime"), TimeOfDayTextBox).xDateTimeFormatInfo = DTFI

                ddlVia = CType(e.Item.FindControl("ddlVia"), DropDownList)
                If ddlVia.Items.FindByValue(e.Item.DataItem("Medium")) IsNot Nothing Then ddlVia.SelectedValue = e.Item.DataItem("Medium")

                ' showAdv gets the row's time box client id and the item index plus one.
                CType(e.Item.FindControl("imgRemind"), HtmlImage).Attributes.Add("onclick", "showAdv('" & e.Item.FindControl("txtRemindTime").ClientID & "'," & e.Item.ItemIndex + 1 & ");")
                CType(e.Item.FindControl("imgRemind"), HtmlImage).Src = Session("SkinPath") & "/images/draraVel/calcalws.gif"
            End If

            ViewState("strScript") &= "imgArray[imgArray.length] = '" & e.Item.FindControl("imgRemind").ClientID & "';"
        ElseIf e.Item.ItemType = ListItemType.Header Then
            ViewState("strScript") = "<script>" & vbCrLf & "<!--"
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ClientScript.RegisterStartupScript(Me.GetType(), "Reminder", ViewState("strScript") & "-->" & vbCrLf & "</script>")
            ViewState.Remove("strScript")
        End If
    End Sub

    ''' <summary>
    ''' Changes the view-state reminder table for the clicked row, using the grid's key as the row's
    ''' position in Rows. It then rebinds with the same filter and sort and saves the table back.
    ''' </summary>
    Private Sub dgReminders_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgReminders.ItemCommand
        Dim drRem As DataRow
        Dim dtV As DataTable
        Dim iPos, i As Integer
        Dim bError As Boolean

        dtV = ViewState("dtReminder")

        iPos = CInt(dgReminders.DataKeys.Item(e.Item.ItemIndex))

        btnSend.Enabled = True

        Select Case e.CommandName
            Case "Duplicate"
                drRem = dtV.NewRow
                ' Duplicate copies every column, then clears ContactInfoID so that Send creates
                ' the copy instead of updating the original. The copy gets the next Index and
                ' opens in edit mode.
                For i = 0 To dtV.Rows(iPos).ItemArray.Length - 1
                    drRem(i) = dtV.Rows(iPos).Item(i)
                Next
                drRem("ContactInfoID") = DBNull.Value
                drRem("Index") = dtV.Rows.Count
                drRem("Edit") = 1
                dtV.Rows.Add(drRem)
            Case "Update"
                bError = True

                Dim txtTime As TimeOfDayTextBox = CType(e.Item.FindControl("txtRemindTime"), TimeOfDayTextBox)
                Dim txtDate As DateTextBox = CType(e.Item.FindControl("txtRemindDate"), DateTextBox)

                ' bError True means the row may be saved. With neither a date nor a time it
                ' becomes False, the message is added, and the row stays in edit mode.
                If txtTime.xIsEmpty And txtDate.xIsEmpty Then lblError.Text &= "Reminder Date/Time is required.<br>" : bError = False

                If bError Then
                    dtV.Rows(iPos).Item("Edit") = 0
                    dtV.Rows(iPos).Item("Message") = CType(e.Item.FindControl("txtReminderMsg"), TextBox).Text
                    dtV.Rows(iPos).Item("TargetDate") = IIf(txtTime.xIsEmpty, txtDate.xDate, txtTime.xDateTime)
                    dtV.Rows(iPos).Item("Medium") = CType(e.Item.FindControl("ddlVia"), DropDownList).SelectedValue
                End If

            Case "Edit"
                dtV.Rows(iPos).Item("Edit") = 1
            Case "Delete"
                ' A row never saved is removed, and each later row's Index moves down by one to
                ' match its new position; deleting position 1 of 4 renumbers the old 2 and 3 as 1
                ' and 2. A saved row is only marked 'X', so that Send writes that status.
                If IsDBNull(dtV.Rows(iPos).Item("ContactInfoID")) Then
                    dtV.Rows(iPos).Delete()
                    dtV.AcceptChanges()
                    For i = iPos To dtV.Rows.Count - 1
                        dtV.Rows(i).Item("Index") = i
                    Next
                Else
                    dtV.Rows(iPos).Item("Status") = "X"
                End If
            Case "Cancel"
                dtV.Rows(iPos).Item("Edit") = 0
        End Select

        dtV.DefaultView.RowFilter = "Status <> " & SQLQuotes2("X", DBType.DBString)
        dtV.DefaultView.Sort = "TargetDate"
        dgReminders.DataSource = dtV
        dgReminders.DataBind()
        HighlightRowOnHover(Page, dgReminders)

        ViewState("dtReminder") = dtV
        dgReminders.Visible = (dtV.Rows.Count > 0)

    End Sub

    ''' <summary>
    ''' Requires a picked person and a date or time, then adds a row with Status 'N' and no
    ''' ContactInfoID, so that Send creates it. Afterwards the person, time and message are cleared,
    ''' while the date and the via choice stay for the next reminder.
    ''' </summary>
    Private Sub btnNewReminder_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNewReminder.Click

        Dim drR As DataRow
        Dim dtV As DataTable
        Dim bError As Boolean

        bError = True
        If txtRoleID.RoleID <= 0 Then
            lblError.Text &= "Please pick a person to add to reminder.<br>"
            bError = False
        ElseIf txtReminderTime.xIsEmpty And txtReminderDate.xIsEmpty Then
            lblError.Text &= "Reminder Date/Time is required.<br>"
            bError = False
        End If

        If bError Then
            dtV = ViewState("dtReminder")

            drR = dtV.NewRow

            drR("RoleID") = txtRoleID.RoleID
            drR("DisplayName") = txtRoleID.Text
            drR("Message") = txtReminderMessage.Text
            drR("TargetDate") = IIf(txtReminderTime.xIsEmpty, txtReminderDate.xDate, txtReminderTime.xDateTime)
            drR("Medium") = ddlRemindVia.SelectedValue
            drR("Status") = "N"
            drR("Edit") = "0"
            drR("ContactInfoID") = DBNull.Value
            ' The count before Add is the new row's position; with 3 rows it gets Index 3.
            drR("Index") = dtV.Rows.Count

            dtV.Rows.Add(drR)

            dtV.DefaultView.RowFilter = "Status <> " & SQLQuotes2("X", DBType.DBString)
            dtV.DefaultView.Sort = "TargetDate"
            dgReminders.DataSource = dtV
            dgReminders.DataBind()
            HighlightRowOnHover(Page, dgReminders)
            ViewState("dtReminder") = dtV
            dgReminders.Visible = (dtV.Rows.Count > 0)

            txtRoleID.RoleID = -1
            txtReminderTime.SetEmpty()
            txtReminderMessage.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' After the editor saves a file, the URL box points to the file-access page with its file and
    ''' info ids, which is the link btnSend_Click checks before deleting a file.
    ''' </summary>
    Private Sub rtaEdit_OnFileSaved(ByVal sender As Object, ByVal e As System.EventArgs) Handles rtaEdit.OnFileSaved
        txtUrlMsg.Text = "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?FileID=" & rtaEdit.FileID & "&IID=" & rtaEdit.InfoID & "&extAcc=0"
    End Sub

End Class

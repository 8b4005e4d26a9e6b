' Edits the stored email template named by the TemplateID query value, reached from and returning
' to EmailMessaging.aspx, and leads on to EmailMessaging3.aspx for the full send. The fields are
' loaded from tblCtc_MiscEmailTemplates only on first load, and every button first writes them
' back through SaveCriteria, so edits persist across navigation. A test send copies one recipient
' into tblCtc_MiscEmail_CurrentSend and queues a single message to the test address. Each queued
' message body is the template prefixed with a query header read against that current-send table.
Imports IGWebAppSecure

Partial Public Class EmailMessaging2 : Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set on every load from the TestOnly field; when True the Send button only saves.
    ''' </summary>
    Private Testing As Boolean = False

    ''' <summary>
    ''' Header put in front of each queued message body. Both queries read one recipient from
    ''' tblCtc_MiscEmail_CurrentSend for the ContactInfoID matching the Global.P2 placeholder:
    ''' Person joins on RoleID, PersonIMIS on iMIS_ID. Emptying that table therefore affects any
    ''' message still waiting.
    ''' </summary>
    Private Const PrependQry As String = "<!--<Init><Query|Person>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.EMAIL,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscEmail_CurrentSend ME ON CCI.RoleID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query><Query|PersonIMIS>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.EMAIL,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscEmail_CurrentSend ME ON CCI.iMIS_ID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query></Init>-->"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A TestOnly value of 1 enables testing; any other value leaves it off.
        Testing = (NZInt(TestOnly.Value, 0) = 1)
        If (Testing) Then lblStatus.Text = "(Testing)" Else lblStatus.Text = ""

        ' 60 * 60 = 3600 seconds.
        Server.ScriptTimeout = 60 * 60 'set to 60mins timeout


        ' Fill only on first load so postbacks keep the user's edits for SaveCriteria to store.
        If Not Page.IsPostBack Then
            RefreshData()
        End If
    End Sub

    Private Sub RefreshData()
        Dim SQL As String = "SELECT FromEmail,FromName,Subject,CommHistLog,MsgBody,TestEmail FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(Request.QueryString("TemplateID"), 0)
        Dim dt As DataTable = Nothing
        ' A positive result is taken as dt holding the template row; an unknown or missing
        ' TemplateID, which NZInt turns into 0, shows the error instead.
        If (ExecSQLDR(SQL, dt, 240, False, "") > 0) Then
            FromEmail.Text = NZStr(dt.Rows(0).Item("FromEmail"), "")
            FromName.Text = NZStr(dt.Rows(0).Item("FromName"), "")
            Subject.Text = NZStr(dt.Rows(0).Item("Subject"), "")
            CommHistLog.Text = NZStr(dt.Rows(0).Item("CommHistLog"), "")
            MsgBody.Text = NZStr(dt.Rows(0).Item("MsgBody"), "")
            TestEmail.Text = NZStr(dt.Rows(0).Item("TestEmail"), "")
        Else
            lblStatus.Text = "Invalid TemplateID selected!"
        End If
    End Sub

    Private Sub SaveCriteria()
        ' Writes every editable field back to the same template row, stamping the current login (0
        ' if none) and server time.
        Dim SQL As String = "UPDATE tblCtc_MiscEmailTemplates" &
            " SET FromEmail=" & SQLQuotes(FromEmail.Text, modData.DBType.DBStringN) &
            ",FromName=" & SQLQuotes(FromName.Text, modData.DBType.DBStringN) &
            ",Subject=" & SQLQuotes(Subject.Text, modData.DBType.DBStringN) &
            ",CommHistLog=" & SQLQuotes(CommHistLog.Text, modData.DBType.DBStringN) &
            ",MsgBody=" & SQLQuotes(MsgBody.Text, modData.DBType.DBStringN) &
            ",TestEmail=" & SQLQuotes(TestEmail.Text, modData.DBType.DBStringN) &
            ",ModifiedBy=" & NZInt(GetCurrentLoginID(), 0) &
            ",ModifiedDate=GETDATE()" &
            " FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(Request.QueryString("TemplateID"), 0)
        ExecSQLNonQuery(SQL, 240, False, "")
    End Sub

    Protected Sub btnPrev_Click(sender As Object, e As System.EventArgs) Handles btnPrev.Click
        SaveCriteria()

        ' Save first so returning to the previous step keeps the edits; the TemplateID is passed
        ' on so that page opens the same template.
        Response.Redirect("EmailMessaging.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0))

    End Sub

    Protected Sub btnSendEmail_Click(sender As Object, e As System.EventArgs) Handles btnSendEmail.Click
        SaveCriteria()

        If Not (Testing) Then
            ' Only a non-empty recipient list moves on to the sending step.
            Dim cnt As Integer = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtc_MiscEmail", 240, False, ""), 0)
            Dim ConID As Integer = 0

            If (cnt > 0) Then
                Response.Redirect("EmailMessaging3.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0))
            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the previous page to check!"
            End If
        End If
    End Sub

    Protected Sub btnTestSend_Click(sender As Object, e As System.EventArgs) Handles btnTestSend.Click
        SaveCriteria()

        ' Loose check: non-empty and containing both "@" and "." anywhere, so "a.b@c" passes.
        If (Len(TestEmail.Text) > 0 And InStr(TestEmail.Text, "@") > 0 And InStr(TestEmail.Text, ".") > 0) Then
            'do the testsend
            Dim SQL As String = "SELECT COUNT(*) FROM vwCtc_MiscEmail"
            Dim cnt As Integer = NZInt(ExecSQLScalar(SQL, 240, False, ""), 0)
            Dim ConID As Integer = 0

            If (cnt > 0) Then
                ' Waits until no message of an earlier batch is still pending, since those read the send table.
                If NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcContactInfo WHERE Status='P' AND ContactID IN (SELECT ContactID FROM tblCtc_MiscEmailSend)")) > 0 Then
                    lblStatus.Text = "The previous batch is still being sent - please try again once it has finished."
                    Exit Sub
                End If
                'clear table
                ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail_CurrentSend", 240, False, "")

                'insert just one record into tblCtc_MiscEmail_CurrentSend
                SQL = "INSERT INTO tblCtc_MiscEmail_CurrentSend (ID,FullName,Salutation,Surname,PrintedName,COMPANY,EMAIL,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy)" &
                        " SELECT TOP 1 ID,FullName,Salutation,Surname,PrintedName,COMPANY,EMAIL,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy FROM tblCtc_MiscEmail"
                ' Without ORDER BY, TOP 1 copies whichever row the server returns first; this
                ' recipient supplies the merge data for the test.
                ExecSQLNonQuery(SQL, 240, False, "")

                'write contacts record
                SQL = "INSERT INTO tblCtcContact" &
                    " (Subject, Message, ContactPerson, TargetDate, FromAddress, Medium, RecCount, Direction, BCCAddress, OStatus, SendViaSvcIndex)" &
                    " VALUES (" &
                    SQLQuotes(Subject.Text, modData.DBType.DBStringN) & ", " &
                    SQLQuotes(GetMsg(), modData.DBType.DBStringN) & ", 0, " &
                    "GETDATE(), " & SQLQuotes(FromEmail.Text, modData.DBType.DBStringN) & ", 'Email', 1, 'O', '', 'C', NULL); SELECT SCOPE_IDENTITY() AS ContactID"
                ' The batch inserts the contact and returns its new identity; a missing result
                ' becomes 0, which stops the send below.
                ConID = NZInt(ExecSQLScalar(SQL, 240, False, ""), 0) 'get new ContactID

                If (ConID > 0) Then
                    'put into tblCtcContactInfo to queue the message for sending
                    SQL = "INSERT INTO tblCtcContactInfo (ContactID, ContactDate, Status, ContactedVia, RoleID)" &
                        " SELECT TOP 1 " & ConID & ", NULL, 'P', " & SQLQuotes(TestEmail.Text, modData.DBType.DBStringN) & ", ID FROM tblCtc_MiscEmail_CurrentSend"
                    ' ContactedVia gets the test address while RoleID points at the copied
                    ' recipient, so the message goes to the tester but is personalised with that
                    ' person's data through the Person query.
                    If (ExecSQLNonQuery(SQL, 240, False, "") <= 0) Then
                        ModuleLog("!!! Err inserting records into tblCtcContactInfo: " & SQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                        lblStatus.Text = "The test email could not be queued - please try again."
                    Else
                        lblStatus.Text = "Test email sent to " & Server.HtmlEncode(TestEmail.Text) & "! Please give the email service up to 5 minutes to process this."
                    End If
                Else
                    'failed to create the contact record, go no further
                    ModuleLog("!!! Err creating ContactID: " & SQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                    lblStatus.Text = "The test email could not be queued - please try again."
                End If
            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the previous page to check!"
            End If
        Else
            lblStatus.Text = "Please enter a valid test email to send to."
        End If
    End Sub

    Private Function GetMsg() As String
        ' The query header must come first, ahead of the user's body text.
        Return (PrependQry & MsgBody.Text)
    End Function
End Class

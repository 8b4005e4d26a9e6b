' Second step of an SMS wizard: it loads the template named by the TemplateID query string into
' editable fields, writes those fields back before every button action, and either moves on to the
' confirmation page or queues one test message. Page_Load resets the testing flag on every request
' but fills the form only on the first GET, so postbacks keep the user's edits for SaveCriteria to
' store. The test send rebuilds tblCtc_MiscSMS_CurrentSend with a single recipient. It then queues
' one tblCtcContact row and one tblCtcContactInfo row addressed to the test number.
Imports iControls

Public Class SMSMessaging2
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Only btnSendSMS_Click checks this flag, so the test send and the saving of the template
    ''' still run in testing mode.
    ''' </summary>
    Private Testing As Boolean = False
    ''' <summary>
    ''' GetMsg puts this header in front of every queued body. Its two named queries join
    ''' tblCtcContactInfo to tblCtc_MiscSMS_CurrentSend, by RoleID for Person and by iMIS_ID for
    ''' PersonIMIS. Because of that join, the current-send table must hold the recipients while
    ''' their messages are pending. The {{Global.P2|sql}} token is left unfilled here.
    ''' </summary>
    Const PrependQry = "<!--<Init><Query|Person>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.Mobile,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscSMS_CurrentSend ME ON CCI.RoleID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query><Query|PersonIMIS>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.Mobile,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscSMS_CurrentSend ME ON CCI.iMIS_ID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query></Init>-->"

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Any value other than 1 leaves testing off.
        Testing = NZInt(TestOnly.Value, 0) = 1
        If Testing Then
            lblStatus.Text = "(Testing)"
        Else
            lblStatus.Text = ""
        End If
        Server.ScriptTimeout = 3600 'reqd as running time for big batches is indeterminate

        ' On postback the textboxes keep what the user typed, which the button handlers save;
        ' reloading here would overwrite those edits.
        If Page.IsPostBack = False Then
            RefreshData()
        End If

    End Sub

    Private Sub RefreshData()
        ' TemplateID goes through NZInt before it is joined into the SQL, so only an integer
        ' reaches the query.
        Dim strSQL As String = "SELECT FromSMS,CommHistLog,MsgBody,TestMobile FROM tblCtc_MiscSMSTemplates WHERE SMSTemplateID=" & NZInt(Request.QueryString("TemplateID"), 0)
        Dim tmpDT As DataTable = Nothing
        ' A positive return is taken to mean rows were found, and only the first row is used;
        ' otherwise the fields stay empty and the status shows the error.
        If ExecSQLDR(strSQL, tmpDT, 240, False, "") > 0 Then
            Dim drCurrent As DataRow
            drCurrent = tmpDT.Rows(0)

            FromSMS.Text = NZStr(drCurrent("FromSMS"), "")
            CommHistLog.Text = NZStr(drCurrent("CommHistLog"), "")
            MsgBody.Text = NZStr(drCurrent("MsgBody"), "")
            TestMobile.Text = NZStr(drCurrent("TestMobile"), "")
        Else
            lblStatus.Text = "Invalid TemplateID selected!"
        End If
    End Sub
    Private Sub SaveCriteria()
        ' All four fields are written back whatever changed, stamped with the current login and
        ' the server time; the affected-row count is not checked.
        Dim strSQL As String = "UPDATE tblCtc_MiscSMSTemplates SET " _
            & "FromSMS=" & SQLQuotes(FromSMS.Text, DBType.DBStringN) _
            & ",CommHistLog=" & SQLQuotes(CommHistLog.Text, DBType.DBStringN) _
            & ",MsgBody=" & SQLQuotes(MsgBody.Text, DBType.DBStringN) _
            & ",TestMobile=" & SQLQuotes(TestMobile.Text, DBType.DBStringN) _
            & ",ModifiedBy=" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",ModifiedDate=GETDATE()" _
              & " FROM tblCtc_MiscSMSTemplates " _
              & "WHERE SMSTemplateID=" & NZInt(Request.QueryString("TemplateID"), 0)
        ExecSQLNonQuery(strSQL, 240, False, "")
    End Sub

    Protected Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        'Save
        SaveCriteria()
        ' Because the template was saved first, edits made on this page are still there when step
        ' one reloads it.
        Response.Redirect("SMSMessaging.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0))
    End Sub
    Protected Sub btnSendSMS_Click(sender As Object, e As EventArgs) Handles btnSendSMS.Click
        ' The template is saved even in testing mode, before the flag is checked.
        SaveCriteria()
        If Testing = False Then
            ' The count only decides whether to move on; copying the recipients happens on
            ' SMSMessaging3.
            Dim intCnt As Integer = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtc_MiscSMS", 240, False, ""), 0)
            Dim intContactID As Integer = 0
            If intCnt > 0 Then
                Response.Redirect("SMSMessaging3.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0))
            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the previous page to check!"
            End If
        End If
    End Sub
    Protected Sub btnTestSend_Click(sender As Object, e As EventArgs) Handles btnTestSend.Click
        Dim strSQL As String
        Dim intCnt As Integer
        SaveCriteria()
        ' Only emptiness is checked; the number is otherwise used as typed.
        If Len(TestMobile.Text) > 0 Then
            strSQL = "SELECT COUNT(*) FROM vwCtc_MiscSMS"
            intCnt = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
            Dim intContactID As Integer = 0
            Dim blnQueued As Boolean = False
            If intCnt > 0 Then
                ' Waits until no message of an earlier batch is still pending, since those read the send table.
                If NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcContactInfo WHERE Status='P' AND ContactID IN (SELECT ContactID FROM tblCtc_MiscSMSSend)")) > 0 Then
                    lblStatus.Text = "The previous batch is still being sent - please try again once it has finished."
                    Exit Sub
                End If
                ' Clear existing records
                ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS_CurrentSend", 240, False, "")
                'Add the first selected person
                strSQL = "INSERT INTO tblCtc_MiscSMS_CurrentSend (ID,FullName,Salutation,Surname,PrintedName,COMPANY,Mobile,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy) SELECT TOP 1 ID,FullName,Salutation,Surname,PrintedName,COMPANY,Mobile,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy FROM tblCtc_MiscSMS"
                ExecSQLNonQuery(strSQL, 240, False, "")

                'Create a ContactID based on SMS details
                strSQL = "INSERT INTO tblCtcContact (Subject, Message, ContactPerson, TargetDate, FromAddress, Medium, RecCount, Direction, BCCAddress, OStatus, SendViaSvcIndex) VALUES (" _
                    & SQLQuotes(CommHistLog.Text & "_Test", DBType.DBStringN) _
                    & ", " & SQLQuotes(GetMsg(), DBType.DBStringN) _
                    & ", 0, GETDATE(), " & SQLQuotes(FromSMS.Text, DBType.DBStringN) _
                    & ", 'SMS', 1, 'O', '', 'C', NULL); SELECT SCOPE_IDENTITY() AS ContactID"
                intContactID = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
                If intContactID > 0 Then
                    ' ContactedVia is the test mobile, not the recipient's own Mobile, while
                    ' iMIS_ID is the copied row's ID. No tblCtc_MiscSMSSend row is written, so a
                    ' test never trips the pending-batch check.
                    strSQL = "INSERT INTO tblCtcContactInfo (ContactID, ContactDate, Status, ContactedVia, iMIS_ID) " _
                        & "SELECT TOP 1 " & intContactID & ", NULL, 'P', " & SQLQuotes(TestMobile.Text, DBType.DBStringN) & ", ID" _
                        & " FROM tblCtc_MiscSMS_CurrentSend"
                    ' Zero affected rows, for example an empty current-send table, is logged and
                    ' leaves blnQueued false.
                    If ExecSQLNonQuery(strSQL, 240, False, "") <= 0 Then
                        ModuleLog("!!! Err inserting records into tblCtcContactInfo: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                    Else
                        blnQueued = True
                    End If
                Else
                    ModuleLog("!!! Err creating ContactID: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                End If

                If blnQueued Then
                    ' The number is HTML-encoded because it echoes user input into the label.
                    lblStatus.Text = "Test SMS sent to " & Server.HtmlEncode(TestMobile.Text) & "! Please give the SMS service up to 5 minutes to process this."
                Else
                    lblStatus.Text = "The test SMS could not be queued - please try again."
                End If
            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the previous page to check!"
            End If
        Else
            lblStatus.Text = "Please enter a valid test SMS to send to."
        End If
    End Sub
    ''' <summary>
    ''' The stored template body stays without the header, which is added only at queue time.
    ''' </summary>
    Private Function GetMsg() As String
        Return PrependQry & MsgBody.Text
    End Function

End Class

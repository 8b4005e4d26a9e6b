' Final confirmation step of the SMS wizard: it shows the template's sender, log subject and
' recipient count, and queues the whole batch once the user types "SMS". LoadTemplateNRefreshData
' runs on every request, postbacks included. ASP.NET raises Load before click events, so the page
' fields are current when btnSendSMS_Click reads them. On send, the code first checks for a
' pending batch and then refills tblCtc_MiscSMS_CurrentSend. It then trims tblCtc_MiscSMS, creates
' one tblCtcContact row and adds one tblCtcContactInfo row per recipient plus a tblCtc_MiscSMSSend
' row linking template and contact. Finally it redirects to step one with Msg=Success.
Imports iControls

Public Class SMSMessaging3
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' In testing mode the send button returns at once without touching any table.
    ''' </summary>
    Private Testing As Boolean = False
    Const PrependQry = "<!--<Init><Query|Person>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.Mobile,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscSMS_CurrentSend ME ON CCI.RoleID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query><Query|PersonIMIS>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status,ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY,ME.Mobile,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscSMS_CurrentSend ME ON CCI.iMIS_ID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query></Init>-->"
    ''' <summary>
    ''' These four fields are refilled from the database on each request, not kept in view state.
    ''' </summary>
    Private MsgBody As String = ""
    Private FromSMS As String = ""
    Private SendCnt As Integer = 0
    Private CommHistLog As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Testing = NZInt(TestOnly.Value, 0) = 1
        If Testing Then
            lblStatus.Text = "(Testing)"
        Else
            lblStatus.Text = ""
        End If
        Server.ScriptTimeout = 3600 'reqd as running time for big batches is indeterminate

        LoadTemplateNRefreshData()

    End Sub

    Private Sub LoadTemplateNRefreshData()
        Dim strSQL As String = "SELECT FromSMS,CommHistLog,MsgBody FROM tblCtc_MiscSMSTemplates WHERE SMSTemplateID=" & NZInt(Request.QueryString("TemplateID"), 0)
        Dim tmpDT As DataTable = Nothing
        If ExecSQLDR(strSQL, tmpDT, 240, False, "") > 0 Then
            Dim drCurrent As DataRow
            drCurrent = tmpDT.Rows(0)

            MsgBody = NZStr(drCurrent("MsgBody"), "")
            FromSMS = NZStr(drCurrent("FromSMS"), "")
            CommHistLog = NZStr(drCurrent("CommHistLog"), "")
            ' The count comes from the view vwCtc_MiscSMS, while the copy below reads
            ' tblCtc_MiscSMS; the comparison after the copy depends on both.
            SendCnt = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtc_MiscSMS", 240, False, ""), 0)

            ' User-entered text is encoded before going into the label; the count is numeric.
            lblSMSDetails.Text = "CommHistLog: " & Server.HtmlEncode(CommHistLog) _
                & "<br />From: " & Server.HtmlEncode(FromSMS) _
                & "<br />No of persons: " & SendCnt

        Else
            lblStatus.Text = "Invalid TemplateID selected!"
            ' With no template row there is nothing to send, so the button is disabled.
            btnSendSMS.Enabled = False
        End If
    End Sub

    Protected Sub btnPrev_Click(sender As Object, e As EventArgs) Handles btnPrev.Click
        Response.Redirect("SMSMessaging2.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0))
    End Sub
    Protected Sub btnSendSMS_Click(sender As Object, e As EventArgs) Handles btnSendSMS.Click
        If Testing Then
            Exit Sub
        End If
        ' The comparison ignores case, so "sms" or "Sms" also pass; anything else only shows the
        ' prompt.
        If StrComp(SMSConfirm.Text, "SMS", CompareMethod.Text) = 0 Then

            Dim intCnt As Integer
            Dim intContactID As Integer = 0
            If SendCnt > 0 Then
                ' Rows in tblCtc_MiscSMSSend mark batch contacts, so only an earlier real batch
                ' with a 'P' row blocks here; test sends never do.
                If NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcContactInfo WHERE Status='P' AND ContactID IN (SELECT ContactID FROM tblCtc_MiscSMSSend)")) > 0 Then
                    lblStatus.Text = "The previous batch is still being sent - please try again once it has finished."
                    Exit Sub
                End If
                ' Clear existing records
                ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS_CurrentSend", 240, False, "")
                'Add the newly selected persons
                Dim strSQL As String = "INSERT INTO tblCtc_MiscSMS_CurrentSend (ID,FullName,Salutation,Surname,PrintedName,COMPANY,Mobile,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy) SELECT ID,FullName,Salutation,Surname,PrintedName,COMPANY,Mobile,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy FROM tblCtc_MiscSMS"
                ' The affected-row count is taken as the number of recipients copied and later
                ' becomes RecCount.
                intCnt = ExecSQLNonQuery(strSQL, 240, False, "")

                ' Only when the counts agree is the whole selection table emptied. E.g. SendCnt 50
                ' but intCnt 48 removes just the 48 copied IDs and leaves the rest in
                ' tblCtc_MiscSMS.
                If SendCnt = intCnt Then
                    ' Remove all selected persons
                    ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS", 240, False, "")
                Else ' Mismatch - simply remove those selected
                    ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS WHERE ID IN (SELECT ID FROM tblCtc_MiscSMS_CurrentSend)", 240, False, "")
                End If

                'Create a ContactID based on SMS details
                strSQL = "INSERT INTO tblCtcContact (Subject, Message, ContactPerson, TargetDate, FromAddress, Medium, RecCount, Direction, BCCAddress, OStatus, SendViaSvcIndex) VALUES (" _
                    & SQLQuotes(CommHistLog, DBType.DBStringN) _
                    & ", " & SQLQuotes(GetMsg(), DBType.DBStringN) _
                    & ", 0, GETDATE(), " & SQLQuotes(FromSMS, DBType.DBStringN) _
                    & ", 'SMS', " & intCnt _
                    & ", 'O', '', 'C', NULL); SELECT SCOPE_IDENTITY() AS ContactID"
                intContactID = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
                If intContactID > 0 Then
                    ' The batch adds one pending tblCtcContactInfo row per current-send row, each
                    ' with that person's Mobile and ID, then records who queued which template
                    ' under this ContactID.
                    strSQL = "INSERT INTO tblCtcContactInfo (ContactID, ContactDate, Status, ContactedVia, iMIS_ID) " _
                        & "SELECT " & intContactID & ", NULL, 'P', Mobile, ID" _
                        & " FROM tblCtc_MiscSMS_CurrentSend;" _
                        & " INSERT INTO tblCtc_MiscSMSSend (CreatedBy, SMSTemplateID, ContactID) VALUES (" _
                            & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) _
                            & "," & NZInt(Request.QueryString("TemplateID"), 0) _
                            & "," & intContactID _
                            & ");"
                    ' The steps above are not undone on failure, so tblCtc_MiscSMS has already
                    ' been trimmed when this error shows.
                    If ExecSQLNonQuery(strSQL, 240, False, "") <= 0 Then
                        lblStatus.Text = "!!! Err inserting records into tblCtcContactInfo"
                        ModuleLog("!!! Err inserting records into tblCtcContactInfo: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                    Else
                        ' Response.Redirect ends the request here, so nothing after it runs on
                        ' success.
                        Response.Redirect("SMSMessaging.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID"), 0) & "&Msg=Success")
                    End If
                Else
                    lblStatus.Text = "!!! Err creating ContactID"
                    ModuleLog("!!! Err creating ContactID: " & strSQL, modLogging.SeverityLvl.ErrorNotify, False, False)
                End If

            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the first page to check!"
            End If
        Else
            lblStatus.Text = "<= To send, enter 'SMS' into the box on your left and click 'Queue to send'"
        End If
    End Sub
    ''' <summary>
    ''' The header is joined to the saved body only when the contact row is built.
    ''' </summary>
    Private Function GetMsg() As String
        Return PrependQry & MsgBody
    End Function
End Class

' The page is the last step of an email-sending flow. Each load reads the template named by the
' TemplateID query value and shows its sender, subject, log text and recipient count. After the
' user types a confirmation, the click handler queues the send: it copies recipients from
' tblCtc_MiscEmail into tblCtc_MiscEmail_CurrentSend, creates one tblCtcContact row holding the
' message, then adds a pending tblCtcContactInfo row per recipient and a tblCtc_MiscEmailSend
' link. The click handler reads page fields filled during Page_Load, which ASP.NET runs before
' postback events in the same request.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI.Page
Imports Telerik.Web.UI
Imports IGWebAppSecure

Public Class EmailMessaging3
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Read again from the hidden TestOnly control on every load; while true, the send handler
    ''' changes nothing.
    ''' </summary>
    Dim Testing As Boolean = False

    ''' <summary>
    ''' Prepended to every queued message body, this block holds two queries that join contact info
    ''' to tblCtc_MiscEmail_CurrentSend, on RoleID or on iMIS_ID, filtered by the {{Global.P2|sql}}
    ''' placeholder. Because they read the current-send table, that table has to keep a batch's rows
    ''' until the batch is sent.
    ''' </summary>
    Private Const PrependQry As String = "<!--<Init><Query|Person>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status," _
                                              & "ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY," _
                                              & "ME.EMAIL,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL " _
                                              & "FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscEmail_CurrentSend ME " _
                                              & "ON CCI.RoleID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query>" _
                                              & "<Query|PersonIMIS>SELECT CCI.ContactID,CCI.ContactDate,CCI.Status," _
                                              & "ME.ID,ME.FullName,ME.Salutation,ME.Surname,ME.PrintedName,ME.COMPANY," _
                                              & "ME.EMAIL,ME.GENDER,ME.PI_RACE,ME.PI_RELIGION,ME.PI_LANG_PREF,ME.CP_EXCL_ALL " _
                                              & "FROM tblCtcContactInfo CCI INNER JOIN tblCtc_MiscEmail_CurrentSend ME " _
                                              & "ON CCI.iMIS_ID=ME.ID WHERE CCI.ContactInfoID={{Global.P2|sql}}</Query></Init>-->"

    ''' <summary>
    ''' These fields are filled by LoadTemplateNRefreshData on every request, since the page object
    ''' is rebuilt on each postback.
    ''' </summary>
    Dim Subject As String = ""
    Dim MsgBody As String = ""
    Dim FromName As String = ""
    Dim FromEmail As String = ""
    Dim SendCnt As Integer = 0
    Dim CommHistLog As String = ""

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' A TestOnly value of 1 turns testing on; any other value leaves it off.
        Testing = NZInt(TestOnly.Value, 0) = 1
        If Testing Then
            lblStatus.Text = "(Testing)"
        Else
            lblStatus.Text = ""
        End If
        'Allow the page to timeout after 3600 seconds - 1 HOUR
        Server.ScriptTimeout = 3600
        LoadTemplateNRefreshData()
    End Sub

    Private Sub LoadTemplateNRefreshData()
        ' TemplateID passes through NZInt before it is concatenated, so the SQL receives a number
        ' and not the raw query text.
        Dim SQL As String = "SELECT FromEmail,FromName,Subject,CommHistLog,MsgBody FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(Request.QueryString("TemplateID"))
        Dim dt As DataTable = Nothing
        ' Only the first returned row is used; when no row matches, the send button is disabled.
        If ExecSQLDR(SQL, dt) > 0 Then
            MsgBody = NZStr(dt.Rows(0)("MsgBody"))
            FromName = NZStr(dt.Rows(0)("FromName"))
            FromEmail = NZStr(dt.Rows(0)("FromEmail"))
            Subject = NZStr(dt.Rows(0)("Subject"))
            CommHistLog = NZStr(dt.Rows(0)("CommHistLog"))
            ' The count comes from the view vwCtc_MiscEmail, not the table; it is compared later
            ' with the number of rows actually copied.
            SendCnt = NZInt(ExecSQLScalar("SELECT COUNT(*) FROM vwCtc_MiscEmail"))
            lblEmailDetails.Text = "Subject: " & Subject & "<br />From: " & FromName & " (" & FromEmail & ")<br />CommHistLog: " & CommHistLog & "<br />No of persons: " & SendCnt
        Else
            lblStatus.Text = "Invalid TemplateID selected!"
            btnSendEmail.Enabled = False
        End If
    End Sub

    Protected Sub btnPrev_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnPrev.Click
        ' Going back keeps the same TemplateID.
        Response.Redirect("EmailMessaging2.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID")))
    End Sub

    Protected Sub btnSendEmail_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSendEmail.Click
        ' In testing mode the handler returns before any database write.
        If Testing Then Exit Sub
        ' The comparison ignores case, so "email" is accepted too.
        If StrComp(EmailConfirm.Text, "EMAIL", CompareMethod.Text) = 0 Then

            Dim ContactID As Integer = 0
            If SendCnt > 0 Then
                Dim qry As String
                ' Waits until no message of an earlier batch is still pending, since those read the send table.
                If NZInt(ExecSQLScalar("SELECT COUNT(*) FROM tblCtcContactInfo WHERE Status='P' AND ContactID IN (SELECT ContactID FROM tblCtc_MiscEmailSend)")) > 0 Then
                    lblStatus.Text = "The previous batch is still being sent - please try again once it has finished."
                    Exit Sub
                End If
                ' Clears the previous batch so the copy below holds only this send's recipients.
                ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail_CurrentSend")
                qry = "INSERT INTO tblCtc_MiscEmail_CurrentSend (ID,FullName,Salutation,Surname,PrintedName,COMPANY,EMAIL,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy) SELECT ID,FullName,Salutation,Surname,PrintedName,COMPANY,EMAIL,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL,CreatedBy FROM tblCtc_MiscEmail"
                Dim RecCnt As Integer = ExecSQLNonQuery(qry)
                ' Keep only those that didn't make it into tblCtc_MiscEmail_CurrentSend due to value being too long
                If SendCnt = RecCnt Then
                    ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail")
                Else
                    'Added criteria for ID so that "RecipientList" reflects only members who have been moved to tblCtc_MiscEmail_CurrentSend
                    '(a member will not be moved over if there is an error due to the Value string exceeding the maximum field value)
                    ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail WHERE ID IN (SELECT ID FROM tblCtc_MiscEmail_CurrentSend)")
                End If
                ' One batch inserts the contact row and returns its new identity. FromAddress
                ' joins the email and the name with '|', and RecCount stores the copied count.
                qry = "INSERT INTO tblCtcContact " _
                    & "(Subject, Message, ContactPerson, TargetDate, FromAddress, Medium, RecCount, Direction, BCCAddress, OStatus, SendViaSvcIndex) " _
                    & "VALUES (" & SQLQuotes(Subject, DBType.DBStringN) & ", " & SQLQuotes(GetMsg(), DBType.DBStringN) _
                    & ", 0, GETDATE(), " & SQLQuotes(FromEmail & "|" & FromName, DBType.DBStringN) _
                    & ", 'Email', " & RecCnt & ", 'O', '', 'C', NULL); SELECT SCOPE_IDENTITY() AS ContactID"
                ContactID = NZInt(ExecSQLScalar(qry))
                If ContactID > 0 Then
                    ' Each copied recipient gets a pending 'P' row whose RoleID is its ID, which
                    ' is the key the Person query joins on. Those pending rows are also what the
                    ' check before copying waits on.
                    qry = "INSERT INTO tblCtcContactInfo (ContactID, ContactDate, Status, ContactedVia, RoleID) " _
                        & "SELECT " & ContactID & ", NULL, 'P', Email, ID FROM tblCtc_MiscEmail_CurrentSend; " _
                        & "INSERT INTO tblCtc_MiscEmailSend (CreatedBy, EmailTemplateID, ContactID) " _
                        & "VALUES (" & NZInt(GetCurrentLoginID()) & "," & NZInt(Request.QueryString("TemplateID")) _
                        & "," & ContactID & ");"
                    ' An affected count of zero or less counts as failure. On success the user is
                    ' redirected to the first page with Msg=Success.
                    If ExecSQLNonQuery(qry) <= 0 Then
                        lblStatus.Text = "!!! Err inserting records into tblCtcContactInfo"
                        ModuleLog("!!! Err inserting records into tblCtcContactInfo: " & qry, SeverityLvl.ErrorNotify)
                    Else
                        Response.Redirect("EmailMessaging.aspx?TemplateID=" & NZInt(Request.QueryString("TemplateID")) & "&Msg=" & "Success")
                    End If
                Else
                    lblStatus.Text = "!!! Err creating ContactID"
                    ModuleLog("!!! Err creating ContactID: " & qry, SeverityLvl.ErrorNotify)
                End If
            Else
                lblStatus.Text = "There is no-one to send to in your list - please go back to the first page to check!"
            End If
        Else
            lblStatus.Text = "<= To send, enter 'EMAIL' into the box on your left and click 'Queue to send'"
        End If
    End Sub

    ''' <summary>
    ''' The stored message is the query block followed by the template body.
    ''' </summary>
    Private Function GetMsg() As String
        Return PrependQry & MsgBody
    End Function

End Class

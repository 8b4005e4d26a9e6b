' Receives Mandrill webhook posts and passes each reported email event to the database.
' ProcessRequest requires a Key query value and parses the mandrill_events field with JsonFx. For
' each event that has a msg with an email, it runs one SQL batch calling
' spCtc_Mandrill_ProcessEvent and passes the key along. Events run in array order, and the first
' procedure failure or exception stops the request, so earlier events stay stored and later ones
' are never sent. Failures go through ReturnError with status 420, while a full pass, or no events
' at all, answers OK.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports JsonFx
Public Class Email_Mandrill
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest

        '## Define which resturn code to report on unseccessful request
        '# - Mandrill may unsubscribe the webhook if error codes are too generic, hence more specific codes
        '#  Mandrill won't unsubscribe on codes 400-417 and 421-499 (but we should not use these)
        '#       https://mandrill.zendesk.com/hc/en-us/articles/205582507-What-is-a-web-hook-

        Dim sKey As String = NZStr(context.Request.QueryString("Key"), "")
        If Len(sKey) <= 0 Then
            ReturnError(context, "Invalid or missing key")
            Exit Sub
        End If

        ' Request.Params searches query string, form, cookies and server variables together, so
        ' the events are found whether they come as a form field or in the query.
        Dim sRaw As String = NZStr(context.Request.Params("mandrill_events"), "")

        ' With no events nothing is parsed or stored, and the response is still the plain OK text.
        If Len(sRaw) > 0 Then
            Dim json = New JsonFx.Json.JsonReader()
            Dim evts As Object = Nothing
            Try
                ' JsonReader.Read with no target type gives late-bound objects; the code below
                ' indexes the result as an array and reads members such as msg by late binding,
                ' which needs Option Strict Off.
                evts = json.Read(sRaw)
            Catch ex As Exception
                ModuleLog("Email_Mandrill.ashx Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                evts = Nothing
                ' A parse failure is logged and the request ends here without ReturnError or the
                ' OK text, so no 420 status is set.
                Exit Sub
            End Try
            Try
                ' Example: with three events where the second gets a failure message back, the
                ' first is already stored, the response is 420, and the third never reaches the
                ' procedure.
                For i As Integer = 0 To UBound(evts)
                    Try
                        '# Basic Check to validate the JSON is what we expect:
                        If Not HasProperty(evts(i), "msg") Then
                            ModuleLog("Email_Mandrill not processed no msg:" & vbNewLine & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            Continue For      'no point compaing it:
                        End If
                        Dim oMsg As Object = evts(i).msg
                        If Not HasProperty(oMsg, "email") Then
                            ModuleLog("Email_Mandrill not processed no email:" & vbNewLine & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            Continue For      'no point compaing it:
                        End If

                        ' The event type is lowercased so the procedure always receives one case
                        ' for the action name.
                        Dim action As String = LCase(NZStr((evts(i).event), ""))
                        Dim sUnique As String = NZStr((evts(i)._id), "")
                        Dim nTime As Int64 = NZLng((evts(i).ts), 0)
                        Dim sEmailTo As String = NZStr((oMsg.email), "")

                        Dim sSubject As String = NZStr((oMsg.subject), "")
                        Dim sState As String = NZStr((oMsg.state), "")
                        Dim sFrom As String = NZStr((oMsg.sender), "") 'From
                        Dim md As Object = Nothing
                        Dim CIID As Integer = 0
                        Dim sEmailCC As String = ""
                        ' CIID and EmailTo come only from the message metadata; without metadata
                        ' they keep 0 and the empty default.
                        If HasProperty(oMsg, "metadata") Then
                            md = oMsg.metadata
                            CIID = NZInt(GetProperty(md, "CIID", True), 0)
                            sEmailCC = NZStr(GetProperty(md, "EmailTo", True), "")

                        End If
                        ' reason is never assigned for these events, so the procedure always
                        ' receives it empty.
                        Dim reason As String = ""
                        ' The procedure takes eleven positional inputs and then two OUTPUT
                        ' parameters, so the argument order here must match its signature. The
                        ' trailing SELECT folds the outputs into one scalar: N'OK' on success, or
                        ' otherwise the procedure's message. Text values go through SQLQuotes with
                        ' the type named, while nTime and CIID are concatenated as numbers.
                        Dim sSQL As String = "DECLARE @Success bit, @RetMsg nvarchar(max); EXEC [dbo].[spCtc_Mandrill_ProcessEvent] " &
                                                        SQLQuotes(action, DBType.DBString) & ", " &
                                                        SQLQuotes(sUnique, DBType.DBString) & ", " &
                                                        nTime & ", " &
                                                        SQLQuotes(sEmailTo, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sSubject, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sFrom, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sState, DBType.DBString) & ", " &
                                                        CIID & ", " &
                                                        SQLQuotes(sEmailCC, DBType.DBStringN) & ", " &
                                                        SQLQuotes(reason, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sKey, DBType.DBStringN) &
                                                        ", @Success OUTPUT, @RetMsg OUTPUT; SELECT CASE WHEN @Success<>0 THEN N'OK' ELSE @RetMsg END AS RetMsg;"
                        Dim sRet As String = NZStr(ExecSQLScalar(sSQL, 240, False, ""), "")
                        If sRet <> "OK" Then
                            ' The key is masked by replacing exactly the quoted text SQLQuotes
                            ' produced for it in the batch.
                            ModuleLog("Email_Mandrill ERROR: " & sRet & vbNewLine & "SQL: " & Replace(sSQL, SQLQuotes(sKey, DBType.DBStringN), "'***'") & vbNewLine & "RAW: " & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            ReturnError(context, "Email_Mandrill ERROR: " & sRet)
                            Exit Sub
                        End If


                    Catch ex As Exception
                        ' Any exception while handling one event stops the whole request, unlike
                        ' the missing msg or email checks, which only skip that event.
                        ModuleLog("Email_Mandrill not processed unexpected error:" & ex.Message & vbNewLine & "RAW: " & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                        ReturnError(context, "Email_Mandrill not processed unexpected error:" & ex.Message)
                        Exit Sub
                    End Try
                Next i
            Catch ex As Exception
                ' Reached when the loop itself fails, for example when UBound meets a parsed value
                ' that is not an array.
                ModuleLog("Email_Mandrill.ashx Iterate Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                ReturnError(context, "Email_Mandrill.ashx Iterate Err: " & ex.Message)
                Exit Sub
            Finally
                evts = Nothing
            End Try
        End If
        context.Response.Write("OK")
    End Sub
    ''' <summary>
    ''' Sends status 420 with the message as the body; TrySkipIisCustomErrors keeps IIS from
    ''' replacing that body with its own error page.
    ''' </summary>
    Private Sub ReturnError(ByRef context As HttpContext, ErrMsg As String)
        context.Response.StatusCode = 420  '## 420 is our error code - no defined standard we found, so safe to use a number that won't be taken on in the future (420..xxx). See here: https://mandrill.zendesk.com/hc/en-us/articles/205582507-What-is-a-web-hook-
        context.Response.StatusDescription = "Error"    '# Does not throw error though, so display text is not that important
        context.Response.TrySkipIisCustomErrors = True  'https://stackoverflow.com/questions/792838/servere-return-400-error-to-http-client
        context.Response.Write(ErrMsg)
    End Sub

    ''' <summary>
    ''' False makes ASP.NET create a new handler instance for each request.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

End Class

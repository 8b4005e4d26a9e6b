' Receives SendGrid event webhook posts, whose body is a JSON array of events, and passes each
' event to the database. ProcessRequest logs all request parameters, requires a Key query value,
' reads the raw body and parses it with JsonFx. For each event with event and email members, it
' runs one SQL batch calling spCtc_SendGrid_ProcessEvent, with the key as its last input. Events
' run in array order, and the first procedure failure or exception stops the request through
' ReturnError with status 420. Earlier events stay stored, later ones are not sent, and a full
' pass or an empty body answers OK.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Script.Services
Imports System.IO
Imports JsonFx

Public Class Email_SendGrid
    Implements System.Web.IHttpHandler
    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        ' Parameters are logged before the key check, so requests without a key are recorded too.
        LogRequestParamAllKeys("SendGridLog", "", True)
        Dim sKey As String = NZStr(context.Request.QueryString("Key"), "")
        If Len(sKey) <= 0 Then
            ReturnError(context, "Invalid or missing key")
            Exit Sub
        End If

        ' The body is read from HttpContext.Current rather than the context argument. Seeking to 0
        ' first makes ReadToEnd return the whole body even if something earlier in the request
        ' already moved the stream position.
        Dim sr As StreamReader = New System.IO.StreamReader(Web.HttpContext.Current.Request.InputStream)
        sr.BaseStream.Seek(0, SeekOrigin.Begin)
        Dim sRaw As String = sr.ReadToEnd()
        sr = Nothing

        If Len(sRaw) > 0 Then
            Dim json = New JsonFx.Json.JsonReader()
            Dim evts As Object = Nothing
            Try
                ' A parse failure ends the request with neither the OK text nor a 420 status.
                evts = json.Read(sRaw)
            Catch ex As Exception
                ModuleLog("Email_SendGrid.ashx Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                evts = Nothing
                Exit Sub
            End Try
            Try
                ' Example: with three events where the second gets a failure message back, the
                ' first is stored, the response is 420, and the third is never sent.
                For i As Integer = 0 To UBound(evts)
                    Try
                        ' Every event is logged at DebugInfo before any check, so skipped events
                        ' still appear in the log.
                        ModuleLog("zzz To process sendgrid event:" & vbNewLine & GetJSONStr_Raw(evts(i)), modLogging.SeverityLvl.DebugInfo, True, False)

                        '# Basic Check to validate the JSON is what we expect:
                        If Not HasProperty(evts(i), "event") Then
                            ModuleLog("Email_SendGrid not processed no event:" & vbNewLine & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            Continue For      'no point compaing it:
                        End If
                        If Not HasProperty(evts(i), "email") Then
                            ModuleLog("Email_SendGrid not processed no email:" & vbNewLine & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            Continue For      'no point compaing it:
                        End If

                        Dim action As String = LCase(NZStr((evts(i).event), ""))
                        Dim sEmailTo As String = NZStr(GetProperty(evts(i), "email", False), "")
                        Dim nTime As Int64 = NZLng(GetProperty(evts(i), "timestamp", False), 0)

                        ' smtp-id has to be read by name through GetProperty because a hyphen
                        ' cannot appear in a late-bound member access.
                        Dim sUnique As String = NZStr(GetProperty(evts(i), "smtp-id", False), "")
                        Dim sMessageID As String = NZStr(GetProperty(evts(i), "sg_message_id", False), "")
                        ' CIID and EmailTo are read from the event's top level, not from a
                        ' metadata object as in the Mandrill handler.
                        Dim CIID As Integer = NZInt(GetProperty(evts(i), "CIID", False), 0) 'custom variable
                        Dim sEmailCC As String = NZStr(GetProperty(evts(i), "EmailTo", False), "") '## CC also sent as param to Sendgrid

                        ' The whole event JSON is sent as reason, so the procedure receives every
                        ' field, including those not extracted above.
                        Dim reason As String = NZStr(GetJSONStr_Raw(evts(i)), "")

                        ' The procedure takes nine positional inputs and then the two OUTPUT
                        ' parameters. sMessageID goes second and smtp-id fifth, an order different
                        ' from the Mandrill call, so it must match this procedure's own signature.
                        Dim sSQL2 As String = "DECLARE @Success bit, @RetMsg nvarchar(max); EXEC [dbo].[spCtc_SendGrid_ProcessEvent] " &
                                                        SQLQuotes(action, DBType.DBString) & ", " &
                                                        SQLQuotes(sMessageID, DBType.DBString) & ", " &
                                                        nTime & ", " &
                                                        SQLQuotes(sEmailTo, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sUnique, DBType.DBStringN) & ", " &
                                                        CIID & ", " &
                                                        SQLQuotes(sEmailCC, DBType.DBStringN) & ", " &
                                                        SQLQuotes(reason, DBType.DBStringN) & ", " &
                                                        SQLQuotes(sKey, DBType.DBStringN) &
                                                        ", @Success OUTPUT, @RetMsg OUTPUT; SELECT CASE WHEN @Success<>0 THEN N'OK' ELSE @RetMsg END AS RetMsg;"
                        ' The quoted key is replaced by '***' so it is not written to the debug
                        ' log.
                        ModuleLog("zzz Email_SendGrid SQL to Run:" & vbNewLine & Replace(sSQL2, SQLQuotes(sKey, DBType.DBStringN), "'***'") & vbNewLine, modLogging.SeverityLvl.DebugInfo, True, False)
                        Dim sRet As String = NZStr(ExecSQLScalar(sSQL2, 240, False, ""), "")
                        If sRet <> "OK" Then
                            ModuleLog("Email_SendGrid ERROR: " & sRet & vbNewLine & "SQL: " & Replace(sSQL2, SQLQuotes(sKey, DBType.DBStringN), "'***'") & vbNewLine & "RAW: " & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                            ReturnError(context, "Email_SendGrid ERROR: " & sRet)
                            Exit Sub
                        End If

                    Catch ex As Exception
                        ' An exception in one event stops the whole request rather than skipping
                        ' that event alone.
                        ModuleLog("Email_SendGrid not processed unexpected error:" & ex.Message & vbNewLine & "RAW: " & GetJSONStr_Raw(evts(i)) & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify, False, False)
                        ReturnError(context, "Email_SendGrid not processed unexpected error:" & ex.Message)
                        Exit Sub
                    End Try


                Next i
            Catch ex As Exception
                ' Reached when the loop itself fails, such as UBound on a parsed value that is not
                ' an array.
                ModuleLog("Email_SendGrid.ashx Iterate Err: " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
                ReturnError(context, "Email_SendGrid.ashx Iterate Err: " & ex.Message)
                Exit Sub
            Finally
                evts = Nothing
            End Try
        End If

        context.Response.Write("OK")
    End Sub
    ''' <summary>
    ''' Same response as in the Mandrill handler: status 420 with the message as the body, and IIS
    ''' custom error pages bypassed.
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

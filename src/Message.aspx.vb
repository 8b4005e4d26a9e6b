' Renders a stored contact message as an HTML page for one recipient. The recipient is picked by
' the CIID query value, and the page only shows it when the SC value matches GetContactInfoIDCode.
' Page_Load calls LoadData, which reads the contact row and then either reuses the cached HTML
' body or builds it from the stored message plus the content fetched from an optional URL. The
' built body is wrapped in html/body tags and cached. Every request then passes the body through
' TransmorgifyText and, when HitCount is set, through ReplaceHRef, which points links at
' RedirectMe.aspx. Every failure path ends in LoadErrorMsg's fixed notice.
Imports draraVel.modData
Imports draraVel.modLogging
Imports draraVel.modCacheHelper
Imports System.Web
Imports System.Text.RegularExpressions
Public Class Message
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' There is no IsPostBack check, so every request, postbacks included, runs the full load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        LoadData()
    End Sub

    ''' <summary>
    ''' Uses On Error GoTo with labels. ErrShow handles an SC mismatch, ErrorHandler handles
    ''' exceptions, a missing row and an empty fetched body, and every path leaves through ErrExit.
    ''' </summary>
    Private Sub LoadData()
        On Error GoTo ErrorHandler
        ' A missing or non-numeric CIID falls back to 0. Because the value is an Integer, only a
        ' number is concatenated into the WHERE clause below.
        Dim ContactInfoID As Integer = NZInt(Request.QueryString("CIID"), 0)
        ModuleLog("zzzMessage.aspx BEGIN ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
        Dim strSQL As String = "SELECT TOP 1 tblCtcContact.ContactPerson, tblCtcContact.ContactID, tblCtcContactInfo.RoleID, tblCtcContact.Message, tblCtcContact.URL, Medium " & _
                               "FROM tblCtcContact INNER JOIN tblCtcContactInfo ON tblCtcContact.ContactID = tblCtcContactInfo.ContactID " & _
                               "WHERE ContactInfoID = " & ContactInfoID
        Dim objDT As New DataTable
        If ExecSQLDR(strSQL, objDT, 240, False, "") > 0 Then
            Dim objDR As DataRow = objDT.Rows(0)
            Dim ContactID As Integer = NZInt(objDR("ContactID"), 0)
            Dim RoleID As Integer = NZInt(objDR("RoleID"), 0)
            Dim ContactPerson As Integer = NZInt(objDR("ContactPerson"), 0)
            Dim CurrentSC As String = GetContactInfoIDCode(RoleID, ContactID, ContactInfoID)
            ' On a mismatch, the correct link is written to the debug log and the generic notice
            ' is shown. Nothing is logged as an error.
            If Request.QueryString("SC") <> CurrentSC Then
                ModuleLog("Message.aspx No access - to view, use:" & vbCrLf & AppProtocol & AppIP & AppName & "/draraVel/Contacts/Message.aspx?CIID=" & ContactInfoID & "&SC=" & CurrentSC, SeverityLvl.DebugInfo, True, True)
                GoTo ErrShow
            End If
            ' The key is the ContactID and the ContactInfoID, so each recipient of the contact
            ' has their own cached body.
            Dim strMsg As String = NZStr(HttpContext.Current.Cache("CID" & CStr(ContactID) & "-" & CStr(ContactInfoID)), "")

            ' An empty cache entry means the body must be built. A cached body skips the query's
            ' URL and Message columns entirely.
            If Len(strMsg) = 0 Then
                Dim strRedirect As String = "/draraVel/Contacts/Message.aspx?CIID=" & CStr(ContactInfoID) & "&SC=" & CurrentSC
                Dim strURL As String = Trim(NZStr(objDR("URL"), ""))
                ' Placeholders are filled before the URL is used. For example, with RoleID 42,
                ' "?R={{RoleID}}" becomes "?R=42".
                strURL = Replace(strURL, "{{RoleID}}", RoleID)
                strURL = Replace(strURL, "{{ContactInfoID}}", ContactInfoID)
                If Len(strURL) > 0 Then
                    ' URLs starting with "/" or "../" are fetched through the impersonating helper
                    ' as ContactPerson. Any other URL goes to getAttachmentBody2.
                    If strURL.StartsWith("/") OrElse strURL.StartsWith("../") Then
                        ' Builds the role ID followed by eight pipes, such as "42||||||||". It is
                        ' stored under GenPKey, for example "17-305" for ContactPerson 17 and
                        ' ContactInfoID 305.
                        Dim strRemedyTemp As String = NZStr(RoleID, "")
                        For i As Integer = 1 To 8
                            strRemedyTemp &= "|"
                        Next
                        Dim GenPKey As String = ContactPerson & "-" & CStr(ContactInfoID)
                        'Try inserting role value into PrintMain.tblMainTempStore
                        Dim MainTempStoreID As Integer = BizCubeMain.PrintMain.InsertDataValue(GenPKey, strRemedyTemp, IGWebAppSecure.Main.GetCurrentLoginID, 1)
                        ' A failed insert is only logged, and the fetch still goes ahead.
                        If MainTempStoreID <= 0 Then ModuleLog("Message.aspx tblMainTempStore not found", SeverityLvl.ErrorLogOnly, False, False)
                        ' Appends P1 and then makes the first separator a "?". For example,
                        ' "/a.aspx" becomes "/a.aspx&P1=42" and then "/a.aspx?P1=42".
                        ' "/a.aspx?x=1" becomes "/a.aspx?x=1&P1=42". Any other "?" in the URL also
                        ' turns into "&".
                        If InStr(strURL, "&P1=", vbTextCompare) <= 0 AndAlso InStr(strURL, "?P1=", vbTextCompare) <= 0 Then strURL = Replace(Replace(strURL & "&P1=" & RoleID, "?", "&"), "&", "?", 1, 1)
                        ModuleLog("zzzMessage.aspx getAttachmentBodyViaImpersonation2 BEGIN ContactInfoID: " & ContactInfoID & ", strURL: " & strURL, SeverityLvl.DebugInfo, True, True)
                        ' The fetched URL carries GenPKey as PKey, the same key used for the
                        ' temp-store insert above.
                        strMsg = getAttachmentBodyViaImpersonation2(ContactPerson, AppProtocol & AppIP, AppName, strURL & "&PKey=" & Server.UrlEncode(GenPKey), False, "", EmailAppProtocol & EmailAppIP, EmailAppName, AppProtocol & AppIP & AppName & strRedirect)
                        ModuleLog("zzzMessage.aspx getAttachmentBodyViaImpersonation2 END ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
                    Else
                        ModuleLog("zzzMessage.aspx getAttachmentBody2 BEGIN ContactInfoID: " & ContactInfoID & ", strURL: " & strURL, SeverityLvl.DebugInfo, True, True)
                        strMsg = getAttachmentBody2(strURL, False, "", Nothing, AppProtocol & AppIP & AppName & strRedirect)
                        ModuleLog("zzzMessage.aspx getAttachmentBody2 END ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
                    End If
                    If Len(strMsg) <= 0 Then
                        ModuleLog("Empty body - no message!", SeverityLvl.ErrorLogOnly, False, False) : GoTo ErrorHandler
                    End If

                    ' The body is assembled in this order: the EmailSMS keyword prefix, then the
                    ' stored Message text, then the fetched content.
                    strMsg = getKeywordParseSQL("EmailSMS") & NZStr(objDR("Message"), "") & strMsg

                Else
                    strMsg = getKeywordParseSQL("EmailSMS") & NZStr(objDR("Message"), "")
                End If

                ' Each tag is checked on its own, case-insensitively. Body tags are added before
                ' html tags, so plain text becomes "<html><body>text</body></html>".
                If InStr(strMsg, "<body", vbTextCompare) = 0 Then strMsg = "<body>" & strMsg
                If InStr(strMsg, "</body>", vbTextCompare) = 0 Then strMsg = strMsg & "</body>"
                If InStr(strMsg, "<html", vbTextCompare) = 0 Then strMsg = "<html>" & strMsg
                If InStr(strMsg, "</html>", vbTextCompare) = 0 Then strMsg = strMsg & "</html>"
                ' Bodies from URLs containing /Reports/ are not cached. An empty URL is cached.
                If InStr(strURL, "/Reports/", vbTextCompare) = 0 Then
                    ModuleLog("Caching ContactID:" & ContactID, SeverityLvl.DebugInfo, False, True)
                    ' The entry has a ten-minute sliding expiry and a file dependency keyed on
                    ' "CtcMsg" and ContactID. When that dependency fires, the entries for every
                    ' recipient of the contact are dropped together.
                    HttpContext.Current.Cache.Insert("CID" & CStr(ContactID) & "-" & CStr(ContactInfoID), strMsg, GetCacheFileDependency("CtcMsg", CStr(ContactID), ""), Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(10))
                Else
                    ModuleLog("Report detected, no caching is done", SeverityLvl.DebugInfo, False, True)
                End If
            Else
                ModuleLog("Loaded ContactID " & ContactID & " from cache", SeverityLvl.DebugInfo, False, True)
            End If
            ModuleLog("zzzMessage.aspx Before TransmorgifyText ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
            ' Runs after the cache step, so the cache holds the body before this transformation.
            ' The Medium = "Email" test is passed for two separate flags.
            strMsg = TransmorgifyText(strMsg, Nothing, RoleID, ContactInfoID, "", NZStr(objDR("Medium"), "") = "Email", NZStr(objDR("Medium"), "") = "Email", True, "")
            ModuleLog("zzzMessage.aspx After TransmorgifyText ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
            If HitCount Then strMsg = ReplaceHRef(strMsg, ContactID, RoleID)
            litMessage.Text = strMsg
            objDR = Nothing

            ' If the transformation leaves nothing, the error notice replaces the empty output.
            If Len(litMessage.Text) = 0 Then
                LoadErrorMsg() : GoTo ErrExit
            End If

            ' DC=1 HTML-decodes the final text after links have been rewritten.
            If NZInt(Request.QueryString("DC"), 0) = 1 Then
                litMessage.Text = HttpContext.Current.Server.HtmlDecode(litMessage.Text)
            End If
        Else
            ModuleLog("Message.aspx no results SQL: " & strSQL, SeverityLvl.ErrorLogOnly, False, False)
            GoTo ErrorHandler
        End If

' The shared exit point for success and for every error path.
ErrExit:
        objDT = Nothing
        ModuleLog("zzzMessage.aspx END ContactInfoID: " & ContactInfoID, SeverityLvl.DebugInfo, True, True)
        Exit Sub
ErrShow:
        LoadErrorMsg() : GoTo ErrExit
ErrorHandler:
        ModuleLog("Message.aspx Error occurs (no/msg): " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorLogOnly, False, False)
        LoadErrorMsg() : GoTo ErrExit
    End Sub

    ''' <summary>
    ''' Overwrites whatever litMessage already holds.
    ''' </summary>
    Private Sub LoadErrorMsg()
        litMessage.Text = "<html><body><span style='color:red;'>The message you are trying to access is not available.</span></body></html>"
    End Sub

    ''' <summary>
    ''' The '#EmailURLRef' anchor is renamed to "hraf" so none of the href patterns can match it,
    ''' and it is restored at the end. The "URLCount" &amp; ContactID cache entry holds the URL
    ''' list. When that entry exists, it drives the rewrite; otherwise the URLs come from
    ''' GetURLCountDetails rows or, when there are none, from scanning the message's anchors.
    ''' </summary>
    Private Function ReplaceHRef(ByVal Msg As String, ByVal ContactID As Integer, ByVal RoleID As Integer) As String
        _CleanMsgURLRef(Msg)
        Msg = Replace(Msg, "href='#EmailURLRef'", "hraf='#EmailURLRef'", , , vbTextCompare)
        Dim strResult As String
        Dim strURL As String
        Dim URLID As Integer
        Dim objDT As DataTable
        Dim strURLList As String
        Dim strErr As String
        Dim objDR As DataRow
        Dim intOpen As Integer
        Dim intClose As Integer
        Dim objMatch As Match
        Dim arrPair() As String
        Dim strPair As String
        Try
            strResult = Msg
            If Cache("URLCount" & ContactID) Is Nothing Then
                ' Entries are appended as "ID»URL«" after a leading "«", so the string starts and
                ' ends with "«". For example, "«5»x.htm«9»y.htm«" is cached as "5»x.htm«9»y.htm".
                strURLList = "«"
                strErr = ""
                objDT = GetURLCountDetails(ContactID, strErr)
                If Not objDT Is Nothing Then
                    If objDT.Rows.Count > 0 Then
                        For Each objDR In objDT.Rows
                            strURL = NZStr(objDR("URL"), "")
                            URLID = NZInt(objDR("URLID"), 0)
                            ' The pattern matches the literal URL whether it is single-quoted,
                            ' double-quoted or unquoted. It replaces it with a double-quoted
                            ' RedirectMe link whose code comes from GetURLIDCode(URLID, RoleID).
                            strResult = Regex.Replace(strResult, "href\s*=\s*('" & Regex.Escape(strURL) & "'|""" & Regex.Escape(strURL) & """|" & Regex.Escape(strURL) & ")", "href=""" & RedirectProtocol & AppIP & AppName & "/draraVel/Contacts/RedirectMe.aspx?SC=" & GetURLIDCode(URLID, RoleID) & """")
                            strURLList = strURLList & URLID & "»" & strURL & "«"
                        Next
                    Else
                        ' Matches anchor tags whose href, after an optional quote, does not start
                        ' with "#". The match ignores case.
                        objMatch = Regex.Match(Msg, "\<a [^>]*href\s*=\s*(?<url>('[^#][^']+')|(""[^#][^""]+"")|([^#][^ >]+))[^>]*\>", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
                        Do While objMatch.Success
                            strURL = objMatch.Groups("url").ToString()
                            intOpen = InStr(strURL, "{{", vbTextCompare)
                            intClose = InStr(strURL, "}}", vbTextCompare)
                            ' URLs that still contain a "{{...}}" placeholder are skipped.
                            If intOpen > 0 And intClose > 0 And intOpen < intClose Then
                                strURL = ""
                            End If
                            If Len(strURL) > 0 Then
                                Dim strFirst As String = Left(strURL, 1)
                                ' Strips the surrounding quotes by dropping the first and last
                                ' characters.
                                If strFirst = "'" OrElse strFirst = """" Then
                                    If Len(strURL) > 1 Then
                                        strURL = Mid(strURL, 2, Len(strURL) - 2)
                                    End If
                                End If
                                ' Compares the first seven characters in upper case, so mailto:
                                ' and callto: links keep their original href.
                                Dim strScheme As String = UCase(Left(strURL, 7))
                                If strScheme = "MAILTO:" OrElse strScheme = "CALLTO:" Then
                                    strURL = ""
                                Else
                                    URLID = CreateURLCount(strURL, ContactID, Nothing)
                                    ' CreateURLCount can return the same URLID for a repeated
                                    ' link. Since Regex.Replace already rewrote every occurrence,
                                    ' duplicates are skipped.
                                    If InStr(strURLList, "«" & URLID & "»") = 0 Then
                                        strResult = Regex.Replace(strResult, "href\s*=\s*('" & Regex.Escape(strURL) & "'|""" & Regex.Escape(strURL) & """|" & Regex.Escape(strURL) & ")", "href=""" & RedirectProtocol & AppIP & AppName & "/draraVel/Contacts/RedirectMe.aspx?SC=" & GetURLIDCode(URLID, RoleID) & """")
                                        strURLList = strURLList & URLID & "»" & strURL & "«"
                                    End If
                                End If
                            End If
                            objMatch = objMatch.NextMatch()
                        Loop
                    End If
                    ' A list containing only "«" is not cached. Otherwise the list goes in through
                    ' the Cache indexer with no expiry or dependency.
                    If Len(strURLList) > 1 Then
                        Cache("URLCount" & ContactID) = Mid(strURLList, 2, Len(strURLList) - 2)
                    End If
                Else
                    ModuleLog(strErr, SeverityLvl.ErrorLogOnly, False, False)
                End If
            Else
                ' Only IDs and URLs are cached, so the redirect codes are recomputed with the
                ' current RoleID on each call.
                For Each strPair In Split(CStr(Cache("URLCount" & ContactID)), "«")
                    arrPair = Split(strPair, "»")
                    URLID = CInt(arrPair(0))
                    strURL = arrPair(1)
                    strResult = Regex.Replace(strResult, "href\s*=\s*('" & Regex.Escape(strURL) & "'|""" & Regex.Escape(strURL) & """|" & Regex.Escape(strURL) & ")", "href=""" & RedirectProtocol & AppIP & AppName & "/draraVel/Contacts/RedirectMe.aspx?SC=" & GetURLIDCode(URLID, RoleID) & """")
                Next
            End If
        Catch ex As Exception
            ' On any exception, the input is returned with its links unrewritten. The "hraf"
            ' marker is still restored below.
            strResult = Msg
            ModuleLog("Error occurs (no/msg): " & Err.Number & "/" & Err.Description, SeverityLvl.ErrorLogOnly, False, False)
        End Try
        strResult = Replace(strResult, "hraf='#EmailURLRef'", "href='#EmailURLRef'", , , vbTextCompare)
        Return strResult
    End Function
End Class

Imports System.Text
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports Telerik.Web.UI.RadToolBar
Imports IGWebAppSecure
Imports System.Web.UI.WebControls

Imports ClosedXML.Excel
Imports System.Web

Partial Public Module draraVel

#Region " This module contains general functions "

    ''' <summary>
    ''' The page is fetched at most a few times until the rendered body is non-empty. The counter i
    ''' and a limit of 3 go to IsInfiniteLoop, and the i &gt;= 3 test below reuses that same counter
    ''' to tell a run-out retry loop from a successful fetch.
    ''' </summary>
    Private Function _getWebPage2(ByVal strUrl As String, ByRef strResultMsg As String) As String
        Dim res As String = ""
        On Error GoTo Err

        Dim oHU As aspNetEmail.HtmlUtility = Nothing
        Dim i As Integer = 0
        Do
            If oHU Is Nothing = False Then oHU = Nothing

            ' A new HtmlUtility is built on each pass, so nothing from a failed load carries over
            ' into the next attempt.
            oHU = New aspNetEmail.HtmlUtility
            oHU.TimeOut = 120000
            oHU.FollowHttpRedirects = True
            oHU.FollowMetaTagRedirects = True
            oHU.CssOption = aspNetEmail.CssOption.ConvertStyleSheet
            oHU.AllowFileScheme = True
            oHU.ResolveHrefs = False
            oHU.SetHtmlBaseTag = False
            oHU.SetUrlContentBase = False

            oHU.LoadUrl(strUrl)
            oHU.Render()
        Loop Until Len(oHU.ToHtmlPart.Body) > 0 Or IsInfiniteLoop(i, strResultMsg, 3)

        ' The licence text is checked before anything else. When it is found, the result message
        ' is replaced rather than appended, and an empty string is returned instead of the page.
        If InStr(oHU.ToHtmlPart.Body, "System licence has expired", CompareMethod.Text) > 0 Then
            strResultMsg = "System licence has expired"
        ElseIf i >= 3 And Len(oHU.ToHtmlPart.Body) = 0 Then
            strResultMsg = "Empty Body"
        Else
            res = oHU.ToHtmlPart.Body
        End If

Do_Nothing:
        oHU = Nothing
        Return res

Err:
        ' The error text is appended with a trailing "<br>" so the caller can show several
        ' messages in one HTML block. Control then jumps to Do_Nothing, which returns whatever res
        ' holds.
        strResultMsg &= "Error " & Err.Number & " during URL retrieve: " & Err.Description & "<br>"
        ModuleLog("Error " & Err.Number & " during URL retrieve: " & Err.Description, modLogging.SeverityLvl.DebugInfo)
        GoTo Do_Nothing

    End Function

    Private Function _getWebPageViaImpersonation2(ByVal ImpersonateID As Integer, ByVal strAppPath As String, ByVal strRelUrl As String, ByRef strResultMsg As String) As String
        On Error GoTo Err
        Dim res As String = ""

        ' The impersonation key is generated once, before the loop, so every retry reuses the same
        ' URL. The mail version builds a new key on each attempt.
        Dim strUrl As String = strAppPath & "/Security/Impersonate.aspx?ImpKey=" & Main.GenExtImpersonationKey(ConnStr, ImpersonateID, 120, strRelUrl)
        Dim oHU As aspNetEmail.HtmlUtility = Nothing
        Dim i As Integer = 0
        Do
            If oHU Is Nothing = False Then oHU = Nothing

            oHU = New aspNetEmail.HtmlUtility
            oHU.TimeOut = 120000
            oHU.FollowHttpRedirects = True
            oHU.FollowMetaTagRedirects = True
            oHU.CssOption = aspNetEmail.CssOption.ConvertStyleSheet
            oHU.AllowFileScheme = True
            oHU.ResolveHrefs = False
            oHU.SetHtmlBaseTag = False
            oHU.SetUrlContentBase = False

            oHU.LoadUrl(strUrl)
            oHU.Render()
        Loop Until Len(oHU.ToHtmlPart.Body) > 0 Or IsInfiniteLoop(i, strResultMsg, 3)

        If InStr(oHU.ToHtmlPart.Body, "System licence has expired", CompareMethod.Text) > 0 Then
            strResultMsg = "System licence has expired"
        ElseIf i >= 3 And Len(oHU.ToHtmlPart.Body) = 0 Then
            strResultMsg = "Empty Body"
        Else
            res = oHU.ToHtmlPart.Body
        End If

Do_Nothing:
        oHU = Nothing
        Return res

Err:
        strResultMsg &= "Error " & Err.Number & " during URL retrieve: " & Err.Description & "<br>"
        ModuleLog("Error " & Err.Number & " during URL retrieve: " & Err.Description, modLogging.SeverityLvl.DebugInfo)
        GoTo Do_Nothing

    End Function


    ''' <summary>
    ''' When a ParserKey is given, the stored parse text is put in front of the message and the
    ''' combined text is handed to PrintMain.TransmorgifyText. If the key is Nothing, the message
    ''' passes through unchanged; an empty-string key is not Nothing, so it still triggers a lookup.
    ''' </summary>
    Friend Function TransmorgifyText(ByVal Message As String, Optional ByVal ParserKey As String = Nothing, Optional ByVal Param1 As String = "", Optional ByVal Param2 As String = "", Optional ByVal Param3 As String = "", Optional ByVal ParamHTMLEncode As Boolean = True, Optional ByVal ParamReplaceCRLF As Boolean = True, Optional ByVal ParamBlankAddSpc As Boolean = True, Optional ByRef strErrorMsg As String = "") As String
        Dim strPreParse As String = ""
        If ParserKey Is Nothing = False Then
            strPreParse = getKeywordParseSQL(ParserKey)
        End If
        Return BizCubeMain.PrintMain.TransmorgifyText(strPreParse & Message, ConnStr, Param1, Param2, Param3, ParamHTMLEncode, ParamReplaceCRLF, ParamBlankAddSpc, strErrorMsg, False, "")
    End Function
    Friend Function getKeywordParseSQL(ByVal LookupKey As String) As String
        ' The lookup category is fixed, so only the key varies between parsers.
        Dim strSQL = "SELECT Description FROM tblCtcLookup WHERE LookupCat = 'KeywordParseSQL' AND LookupKey = " & SQLQuotes2(LookupKey, DBType.DBStringN)
        Dim strRtn As String = NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
        If Len(strRtn) = 0 Then
            ' Captures(0) is the whole match, and Mid from position 17 skips the 16 characters of
            ' "Initial Catalog=". For example, "Initial Catalog=Sales;…" logs "Sales".
            ModuleLog(LookupKey & " Parser not in lookup table of database " & Mid(System.Text.RegularExpressions.Regex.Match(ConnStr, "Initial Catalog=([^;]+)").Captures(0).ToString, 17) & ".", modLogging.SeverityLvl.DebugInfo)
        End If
        Return strRtn
    End Function

#End Region

#Region " This module contains global functions for draraVel "
    ''' <summary>
    ''' The NULLs become 0 and the parts are joined with "|", the same layout GetContactInfoIDCode
    ''' produces, so both routes give the same code for the same row.
    ''' </summary>
    Private Function _GetContactInfoIDCode(ByVal ContactInfoID As Integer) As String
        ' This function returns the Contact Info ID Code which replaces the exposed URL ID
        Dim strRoleContactID As String = NZStr(ExecSQLScalar("SELECT TOP 1 CAST(ISNULL(RoleID,0) AS NVARCHAR)+'|'+CAST(ISNULL(ContactID,0) AS NVARCHAR)+'|'+CAST(ISNULL(ContactInfoID,0) AS NVARCHAR) FROM tblCtcContactInfo WHERE ContactInfoID = " & ContactInfoID, 240, False, ""), "")
        Return Encrypt(strRoleContactID)
    End Function
    Friend Function GetContactInfoIDCode(ByVal RoleID As Integer, ByVal ContactID As Integer, ByVal ContactInfoID As String) As String
        ' This function returns the Contact Info ID Code which replaces the exposed URL ID
        Return Encrypt(RoleID & "|" & ContactID & "|" & ContactInfoID)
    End Function
    Friend Function GetURLIDCode(ByVal URLID As Integer, ByVal RoleID As Integer) As String
        ' This function returns the Contact Info ID Code which replaces the exposed URL ID
        Return Encrypt(URLID & "|" & RoleID)
    End Function
    ''' <summary>
    ''' The outputs are set only when the decrypted text splits into exactly two parts. Otherwise
    ''' URLID and RoleID keep the values the caller passed in. Each part is converted with NZInt and
    ''' a default of 0.
    ''' </summary>
    Friend Sub GetURLID(ByVal URLIDCode As String, ByRef URLID As Integer, ByRef RoleID As Integer)
        ' This function obtains the URL ID and role id from the code.
        Dim arrst As String() = Split(Decrypt(URLIDCode), "|")
        If arrst.Length = 2 Then
            URLID = NZInt(arrst(0), 0)
            RoleID = NZInt(arrst(1), 0)
        End If
    End Sub

    ''' <summary>
    ''' Encrypt and Decrypt build cTripleDES with the same arguments, so the codes made by the
    ''' GetXxxIDCode functions can only be read back through Decrypt.
    ''' </summary>
    Friend Function Encrypt(ByVal Data As String) As String

        ' Set up Triple DES module
        Dim Enc As New cTripleDES("TRIPLEDES_KEY_PLACEHOLDER", "TRIPLEDES_SECRET_PLACEHOLDER")

        ' Triple DES encode the Data
        Encrypt = Enc.EncryptToAlphaNum(Data)

        ' Clean-up
        Enc = Nothing
    End Function

    Friend Function Decrypt(ByVal Data As String) As String

        ' Set up Triple DES module
        Dim Dec As New cTripleDES("TRIPLEDES_KEY_PLACEHOLDER", "TRIPLEDES_SECRET_PLACEHOLDER")

        ' Triple DES decode the data
        Decrypt = Dec.DecryptFrAlphaNum(Data)

        ' Clean-up
        Dec = Nothing
    End Function

    ''' <summary>
    ''' Every entry from this module is written under the "draraVel" source name. Callers that give
    ''' no severity get ErrorNotify.
    ''' </summary>
    Friend Sub ModuleLog(ByVal strData As String, Optional ByVal NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False, Optional ByVal ForceDoNotLogToDB As Boolean = False)
        Log("draraVel", strData, NotifySeverityLevel, ForceLogToTxtFile, ForceDoNotLogToDB)
    End Sub
    Private Sub LogTbl(ByVal DT As DataTable, Optional ByVal LogIfDebugLvlEqOrAbove As Integer = 0, Optional ByVal NotifySeverityLevel As SeverityLvl = SeverityLvl.ErrorNotify, Optional ByVal ForceLogToTxtFile As Boolean = False)
        ' The table is dumped only when the module's DebugLevel is at or above the threshold.
        If DebugLevel >= LogIfDebugLvlEqOrAbove Then
            ' The output is a header line of column names followed by one line per row, each value
            ' preceded by a tab. For example, columns A and B with one row (1, 2) give CRLF TAB A
            ' TAB B CRLF TAB 1 TAB 2.
            Dim strData As String = vbCrLf
            For Each col As DataColumn In DT.Columns
                strData &= vbTab & col.ColumnName
            Next
            For Each dr As DataRow In DT.Rows
                strData &= vbCrLf
                For Each col As DataColumn In DT.Columns
                    strData &= vbTab & NZStr(dr(col.ColumnName), "")
                Next
            Next
            ' Database logging is never suppressed here, whatever the caller passes.
            Log("draraVel", strData, NotifySeverityLevel, ForceLogToTxtFile, False)
        End If
    End Sub
    Private Sub _addlinkToPanel(ByVal panelNum As Panel, ByVal PageName As String, ByVal strQueryString As String, ByVal lnkText As String, ByVal bSelected As Boolean, ByVal bAddOnClick As Boolean, ByVal strSubmitID As String, ByVal strRedirectID As String)
        Dim ddnBtn As New HyperLink
        ' The selected tab gets its own CSS class, and its click is cancelled so the current page
        ' is not reloaded.
        ddnBtn.CssClass = IIf(bSelected, "Selectedtablink", "tablink")
        ddnBtn.Text = lnkText
        If bSelected Then
            ddnBtn.Attributes.Add("onClick", "return false;")
        ElseIf bAddOnClick Then
            ' The script acts only when the hidden field hHaveChanged is 1, and it resets that
            ' field first so the prompt appears once. If the user agrees, the target URL goes into
            ' the redirect field and the submit button is clicked, with return false cancelling
            ' the link so the save postback can do the redirect. If the user declines, or there
            ' are no changes, it returns true and the link navigates normally.
            ddnBtn.Attributes.Add("onClick", "if (document.getElementById('hHaveChanged').value == 1) {" _
                                    & "document.getElementById('hHaveChanged').value = 0;" _
                                    & "if (confirm('Changes have been made.\nDo you wish to save?')) {" _
                                    & IIf(strRedirectID <> "", "document.getElementById('" & strRedirectID & "').value = '" & ScriptQuotes(PageName & strQueryString) & "';", "") _
                                    & IIf(strSubmitID <> "", "document.getElementById('" & strSubmitID & "').click();return false;", "") _
                                    & "}} return true;")
        End If
        ddnBtn.Style.Add("margin-right", "5px")
        ' The URL is the page name with the query string appended as given, so strQueryString must
        ' carry its own leading "?".
        ddnBtn.NavigateUrl = PageName & strQueryString
        panelNum.Controls.Add(ddnBtn)
    End Sub
    Private Function _GetVersionNo() As String
        ' The result is the executing assembly's version followed by its file location in
        ' brackets.
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString & " (" & System.Reflection.Assembly.GetExecutingAssembly.Location & ")"
    End Function
    Friend Function GetCtcLookupDesc(ByVal Category As String, ByVal Key As String) As String
        ' This function Gets the Description from the Contact Lookup table. For the given Category and Key
        Dim strSQL As String = "SELECT TOP 1 Description FROM tblCtcLookup WHERE (LookupCat=" & SQLQuotes(Category, DBType.DBStringN) & ") AND (LookupKey=" & SQLQuotes(Key, DBType.DBStringN) & ")"
        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function

    Friend Sub SearchExport_PopulateOptions(ByRef DDL As DropDownList, ByVal IsAdmin As Boolean, ByVal ClearExistingOptions As Boolean)
        ' When clearing, a placeholder with an empty value is put at index 0 and selected. Without
        ' clearing, the lookup options are appended after any existing items, which can repeat
        ' entries on a second call.
        If ClearExistingOptions = True Then
            DDL.Items.Clear()
            DDL.Items.Add(New ListItem(" - Export To Excel (XLSX) - ", ""))
            DDL.SelectedIndex = 0
        End If

        Dim rsTemp As DataTable = Nothing
        ' Admins and other users draw from separate lookup categories, ordered by DispOrder and
        ' then by Description.
        Dim SQL As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat=" & SQLQuotes(IIf(IsAdmin = True, "SearchExport_Admin", "SearchExport"), DBType.DBStringN) & " ORDER BY DispOrder, Description"
        If ExecSQLDR(SQL, rsTemp, 240, False, "") > 0 Then
            Dim dr As DataRow
            For Each dr In rsTemp.Rows
                DDL.Items.Add(New ListItem(NZStr(dr("Description"), ""), NZStr(dr("LookupKey"), "")))
            Next
        End If
    End Sub

    Friend Function SearchExport_ProcessExport(ByRef DDL As DropDownList, ByVal P As System.Web.UI.Page) As Boolean
        ' The selected value is searched case-insensitively for ".part" or ".json". Only then is a
        ' popup script registered, and True tells the caller the export was handled; any other
        ' value returns False.
        If InStr(DDL.SelectedValue, ".part", CompareMethod.Text) > 0 OrElse InStr(DDL.SelectedValue, ".json", CompareMethod.Text) > 0 Then
            P.ClientScript.RegisterClientScriptBlock(P.GetType, "Export", "<script>" & Main.JSPopupWindowCall(DDL.SelectedValue, "Export", 300, 200, True, True, False, True) & "</script>")
            Return True
        End If
        Return False
    End Function
#End Region

#Region " These routines are for maintaining Temp Contacts for Security Rights "

    Public Function SaveTempPersonalContactsToActual(ByVal TempPersonID As Integer, ByRef strError As String) As Integer
        Dim rsTempPerson As New DataTable
        ' TOP 1 takes a single temp person row for the given PersonID.
        Dim SQL As String = "SELECT TOP 1 * FROM tblCtcTempPersons WHERE PersonID=" & TempPersonID

        ' Delete from the temp tables later when all OK
        Dim strDelSQL As String = "DELETE FROM tblCtcTempPersonSecurity WHERE PersonID=" & TempPersonID & ";"
        ' The delete is built up front but runs only after the real contact is created. Security
        ' rows are removed before the person row.
        strDelSQL &= "DELETE FROM tblCtcTempPersons WHERE PersonID=" & TempPersonID
        If ExecSQLDR(SQL, rsTempPerson, 240, False, "") > 0 Then
            ' The temp person have Role = 1 as is Personal Contact
            Dim dr As DataRow = rsTempPerson.Rows(0)
            ' A LoginID of zero or less is passed as Nothing, and the "Default" security template
            ' is always used. With no temp row, nothing is created or deleted and the function
            ' returns 0.
            SaveTempPersonalContactsToActual = CreatePersonContact2(NZStr(dr("Title"), ""), NZStr(dr("FirstName"), ""), NZStr(dr("MiddleName"), ""), NZStr(dr("LastName"), ""), NZStr(dr("Suffix"), ""), NZStr(dr("DisplayName"), ""), NZStr(dr("Sex"), ""), _
                                         NZStr(dr("BirthdayDD"), ""), NZStr(dr("BirthdayMM"), ""), NZStr(dr("BirthdayYY"), ""), NZStr(dr("Remarks"), ""), IIf(NZInt(dr("LoginID"), 0) > 0, NZInt(dr("LoginID"), 0), Nothing), "Default", strError)
            ' The temp rows are kept unless a positive new ID comes back, so a failed create can
            ' be retried from the same temp data.
            If SaveTempPersonalContactsToActual > 0 Then ExecSQLNonQuery(strDelSQL, 240, False, "")
        End If
    End Function
    Public Function SaveTempRolesContactsToActual(ByVal PersonID As Integer, ByVal TempRoleID As Integer, ByRef strError As String) As Integer
        Dim rsTempRoles As New DataTable
        ' The temp role's data is copied to a real role linked to PersonID, which is the ID the
        ' personal-contact step returns.
        Dim SQL As String = "SELECT TOP 1 * FROM tblCtcTempRoles WHERE RoleID=" & TempRoleID
        Dim strDelSQL As String = "DELETE FROM tblCtcTempRoles  WHERE RoleID=" & TempRoleID

        If ExecSQLDR(SQL, rsTempRoles, 240, False, "") > 0 Then
            Dim dr As DataRow = rsTempRoles.Rows(0)
            SaveTempRolesContactsToActual = CreateRoleContact4(PersonID, NZStr(dr("Organisation"), ""), NZStr(dr("Designation"), ""), NZStr(dr("Department"), ""), NZStr(dr("Address"), ""), NZStr(dr("AddrP1"), ""), _
                                      NZStr(dr("AddrP2"), ""), NZStr(dr("AddrP3"), ""), NZStr(dr("AddrP4"), ""), NZStr(dr("AddrP5"), ""), NZStr(dr("City"), ""), NZStr(dr("State"), ""), NZStr(dr("Country"), ""), _
                                      NZStr(dr("PostalCode"), ""), NZStr(dr("Tel1"), ""), NZStr(dr("Tel2"), ""), NZStr(dr("Fax"), ""), NZStr(dr("Mobile"), ""), NZStr(dr("Email1"), ""), NZStr(dr("Email2"), ""), _
                                      NZStr(dr("Website1"), ""), NZStr(dr("Website2"), ""), NZStr(dr("InfoID"), ""), strError)
            ' As with persons, the temp role row is deleted only when a positive role ID comes
            ' back.
            If SaveTempRolesContactsToActual > 0 Then ExecSQLNonQuery(strDelSQL, 240, False, "")
        End If
    End Function

    Public Function DeleteTempContacts(ByVal TempPersonID As Integer, ByVal TempRoleID As Integer) As Integer
        ' All the deletes are sent to the database in a single batch call.
        Dim SQL As String = "DELETE FROM tblCtcTempPersonSecurity WHERE PersonID=" & TempPersonID & ";"
        SQL &= "DELETE FROM tblCtcTempPersons WHERE PersonID=" & TempPersonID
        SQL &= "DELETE FROM tblCtcTempRoles  WHERE RoleID=" & TempRoleID
        ExecSQLNonQuery(SQL, 240, False, "")
    End Function

#End Region

#Region " Public procedures/functions for draraVel "

    ' for API and WSvc
    Public Function CreateContact2WSvcIndex(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String, ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String, _
                                                  Optional ByVal RecCount As Integer = 1, Optional ByVal Amount As String = Nothing, Optional ByVal InfoID As String = Nothing, Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, Optional ByVal strProjectID As String = Nothing, Optional ByVal Status As String = "P", Optional ByVal TemplateID As String = "Default", Optional ByVal SvcIndex As String = "", Optional ByRef strError As String = "") As Integer
        ' Edit permission on the chosen template is checked before anything is created.
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Contact) Then  ' Check Security for the template
            Return _CreateContactWSvcIndex(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, RecCount, Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, SvcIndex, strError)
        Else
            ' On denial the message is appended and nothing is created. Because no value is
            ' assigned, the Integer result is 0.
            strError &= "You do not have sufficient permissin to use that security template.<br>"
        End If
    End Function

#End Region
End Module

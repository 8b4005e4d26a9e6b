Imports System.Web
Imports draraVel.modData
Imports draraVel.modJSON
Imports draraVel.draraVel
Imports draraVel.modLogging
Imports IGWebAppSecure.Main
Imports iKnowledgeBase.iKnowledgeBase

''' <summary>
''' HTTP handler that runs contact searches and returns lookup lists as JSON, chosen by the "Action"
''' request parameter. Because it implements IReadOnlySessionState, it can read session state, but
''' ASP.NET does not take the session write lock for it.
''' </summary>
Public Class JSONSearch
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

    ''' <summary>
    ''' PreprocessWebPart runs first; if it returns False the handler stops without a reply of its
    ''' own. Otherwise Data holds what preprocessing produced, and only DoSearch uses it. Any
    ''' runtime error jumps to ErrorHandler, which logs the error and sends the generic AJAX result
    ''' code.
    ''' </summary>
    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        On Error GoTo ErrorHandler

        Dim IsJSONRequired As Boolean
        Dim Data As Object, SuccessMsg As String, ErrMsg As String, ErrCode As ResultCodes
        'Preprocess Request - Dont try to parse Request data as JSON - Don't check UploadedDocIDs
        If Not PreprocessWebPart(context, Data, True, False, False) Then Exit Sub
        ' The action is lower-cased, so matching ignores case. A missing or unknown action matches
        ' no case and the request ends with no JSON written.
        Select Case LCase(context.Request.Params("Action"))
            Case "search" : Call DoSearch(Data)
            Case "getgrouptypes" : Call GetGroupTypes()
            Case "getgrouproles" : Call GetGroupRoles()
            Case "gettagnames" : Call GetTagNames()
            Case "getrelationships" : Call GetRelationships()
            Case "getachievements" : Call GetAchievements()
            Case "getachievementresults" : Call GetAchievementResults()
        End Select
        Exit Sub

ErrorHandler:
        ModuleLog("Error in DraraVel.JSONSearch.ashx.ProcessRequest() : " & Err().Number & ", Description: " & Err().Description & ", Error: " & Err().ToString(), SeverityLvl.ErrorNotify)
        Call SendJSON(ResultCodes.AJAX, "AJAX Error-Please retry. If this happens again, please inform support.")
    End Sub

    ''' <summary>
    ''' Builds one T-SQL batch. The first non-empty criterion (general, then tag name, then group)
    ''' seeds tblCtcSearchEntity_Results with an INSERT. Each later criterion deletes rows whose
    ''' RoleID it does not return, so the criteria intersect. Example: general gives roles 1,2,3 and
    ''' tag gives 2,3,9, leaving 2 and 3; if group then gives only 5, no rows remain and the batch
    ''' jumps to EXIT_OK.
    ''' </summary>
    Private Sub DoSearch(ByVal Data As Object)
        Dim SearchSQL As String = ""
        ' The builder runs once for the length test and again for the text. An empty result jumps
        ' to EXIT_OK, so the client still gets the search ID with a success code rather than an
        ' error.
        If HasProperty(Data, "GeneralSearch") AndAlso Len(General_SearchSQL(Data.GeneralSearch)) > 0 Then SearchSQL = "INSERT INTO tblCtcSearchEntity_Results (SearchID,RoleID) SELECT @SearchID,RoleID FROM (" & General_SearchSQL(Data.GeneralSearch) & ") Res; IF @@ROWCOUNT<=0 GOTO EXIT_OK;" & vbCrLf
        If HasProperty(Data, "TagNameSearch") AndAlso Len(TagName_SearchSQL(Data.TagNameSearch)) > 0 Then
            If Len(SearchSQL) <= 0 Then
                SearchSQL = "INSERT INTO tblCtcSearchEntity_Results (SearchID,RoleID) SELECT @SearchID,RoleID FROM (" & TagName_SearchSQL(Data.TagNameSearch) & ") Res; IF @@ROWCOUNT<=0 GOTO EXIT_OK;" & vbCrLf
            Else
                SearchSQL &= "DELETE FROM tblCtcSearchEntity_Results WHERE SearchID=@SearchID AND RoleID NOT IN (" & TagName_SearchSQL(Data.TagNameSearch) & "); IF NOT EXISTS (SELECT TOP 1 1 FROM tblCtcSearchEntity_Results WHERE SearchID=@SearchID) GOTO EXIT_OK;" & vbCrLf
            End If
        End If
        If HasProperty(Data, "GroupSearch") AndAlso Len(Group_SearchSQL(Data.GroupSearch)) > 0 Then
            If Len(SearchSQL) <= 0 Then
                SearchSQL = "INSERT INTO tblCtcSearchEntity_Results (SearchID,RoleID) SELECT @SearchID,RoleID FROM (" & Group_SearchSQL(Data.GroupSearch) & ") Res; IF @@ROWCOUNT<=0 GOTO EXIT_OK;" & vbCrLf
            Else
                SearchSQL &= "DELETE FROM tblCtcSearchEntity_Results WHERE SearchID=@SearchID AND RoleID NOT IN (" & Group_SearchSQL(Data.GroupSearch) & "); IF NOT EXISTS (SELECT TOP 1 1 FROM tblCtcSearchEntity_Results WHERE SearchID=@SearchID) GOTO EXIT_OK;" & vbCrLf
            End If
        End If
        ' With no criteria, nothing is logged or written to the database.
        If Len(SearchSQL) <= 0 Then Call SendJSON(ResultCodes.NoSearchCriteria, "Nothing to search.") : Exit Sub
        'Make a provision that if the person running the search is attached to a role such as a site administrator or super user, 
        'they can see the entire search results
        SearchSQL &= "IF NOT EXISTS (SELECT TOP 1 1 FROM tblCtcLookup L INNER JOIN tblCtcRoleTags RT ON RT.TagName=L.LookupKey AND L.LookupCat='CtcAdminRoleTags' INNER JOIN tblCtcRoles R ON RT.RoleID=R.RoleID INNER JOIN tblCtcPersons P ON R.PersonID=P.PersonID WHERE P.LoginID=@LoginID) EXEC dbo.spCtc_SearchContacts2 @LoginID,@SearchID;" & vbCrLf
        ' The explicit GOTO skips over EXIT_ERR in normal flow; without it the batch would fall
        ' into EXIT_ERR and return -1. RETURN stops EXIT_ERR from reaching EXIT_OK.
        SearchSQL &= "GOTO EXIT_OK;" & vbCrLf & "EXIT_ERR: SELECT -1 AS RetVal; RETURN;" & vbCrLf & "EXIT_OK: SELECT @SearchID AS RetVal;" & vbCrLf
        ' The prefix logs the raw search JSON and the generated SQL, then takes the new identity
        ' as @SearchID. If there is none, it jumps to EXIT_ERR. The whole script runs as one
        ' scalar call, so the RetVal it selects is the result. NZInt turns a null into 0.
        Dim Res As Int32 = NZInt(ExecSQLScalar("DECLARE @SearchID int, @LoginID int; SET @LoginID=" & GetCurrentLoginID() & "; INSERT INTO tblCtcSearchEntity_Log (LoginID, SearchJSON, SearchSQL) VALUES (@LoginID," & SQLQuotes(GetJSONStr_Raw(Data), DBType.DBStringN) & "," & SQLQuotes(SearchSQL, DBType.DBStringN) & "); SET @SearchID=SCOPE_IDENTITY(); IF ISNULL(@SearchID,0)<=0 GOTO EXIT_ERR;" & vbCrLf & SearchSQL), 0)
        ' Res is -1 from EXIT_ERR or 0 from a null result; a positive value is the search ID, sent
        ' as text.
        If Res <= 0 Then Call SendJSON(ResultCodes.SearchAborted, "Search error.") : Exit Sub
        If Res > 0 Then Call SendJSON(ResultCodes.Success, "Search successful.", CStr(Res))

    End Sub

    ''' <summary>
    ''' SearchData is an array of items with Field and Value. Each pair with both parts non-empty
    ''' adds one or more conditions, all joined with AND. It returns "" if no pair qualified.
    ''' </summary>
    Private Function General_SearchSQL(ByVal SearchData As Object) As String
        Dim SrchFld As String, SrchVal As String, SrchStr As String = ""
        For iSearchCnt As Integer = 0 To UBound(SearchData)
            SrchFld = GetProperty(SearchData(iSearchCnt), "Field")
            SrchVal = GetProperty(SearchData(iSearchCnt), "Value")
            If Len(SrchFld) > 0 AndAlso Len(SrchVal) > 0 Then
                Dim DataIsString As Boolean = False
                ' A leading "=" on the field is removed and asks for the whole value to be matched
                ' by prefixing "=" to it.
                If Left(SrchFld, 1) = "=" Then DataIsString = True : SrchFld = Mid(SrchFld, 2) '=Specifies that the data is a string
                ' Values that are dates or contain a doubled quote, "=", ">" or "<" are passed
                ' whole. This test comes first, so it overrides the "=" field prefix.
                If IsDate(SrchVal) OrElse InStr(SrchVal, """""") > 0 OrElse InStr(SrchVal, "=") > 0 OrElse InStr(SrchVal, ">") > 0 OrElse InStr(SrchVal, "<") > 0 Then 'If the SrchVal is a date, search for the exact string
                    Call BuildGeneralSearchCriteria(SrchFld, Trim(SrchVal), SrchStr)
                ElseIf DataIsString Then
                    Call BuildGeneralSearchCriteria(SrchFld, "=" & Trim(SrchVal), SrchStr)
                Else
                    ' Otherwise each space-separated word becomes its own ANDed condition. For
                    ' example, "john smith" gives one condition for "john" and one for "smith".
                    ' Empty pieces from repeated spaces are skipped.
                    Dim s As String() = Split(SrchVal, " ")
                    For i As Integer = 0 To UBound(s)
                        If Len(Trim(s(i))) > 0 Then Call BuildGeneralSearchCriteria(SrchFld, Trim(s(i)), SrchStr)
                    Next
                End If
            End If
        Next
        If Len(SrchStr) <= 0 Then Return ""
        Return "SELECT RoleID FROM vwCtcPRoles WHERE " & SrchStr
    End Function
    ''' <summary>
    ''' The value is used as the LIKE pattern exactly as given; an empty value gives "".
    ''' </summary>
    Private Function RoleData_SearchSQL(ByVal SearchFld As String, ByVal SearchVal As String) As String
        If Len(SearchVal) <= 0 Then Return ""
        Return "SELECT RoleID FROM tblCtcRoleData WHERE FieldName=" & SQLQuotes(SearchFld, DBType.DBStringN) & " AND FieldData LIKE " & SQLQuotes(SearchVal, DBType.DBStringN)
    End Function
    ''' <summary>
    ''' The tag name must match exactly; one tag name per search.
    ''' </summary>
    Private Function TagName_SearchSQL(ByVal SearchData As String) As String
        If Len(SearchData) <= 0 Then Return ""
        Return "SELECT RoleID FROM tblCtcRoleTags WHERE TagName=" & SQLQuotes(SearchData, DBType.DBStringN)
    End Function
    ''' <summary>
    ''' Each supplied filter is ANDed. The join leads from the group layout to child groups, their
    ''' roles and the role tags, so a role matches through the TagName its group role carries.
    ''' </summary>
    Private Function Group_SearchSQL(ByVal SearchData As Object) As String
        Dim SrchStr As String = ""
        Dim GroupType As String = GetProperty(SearchData, "GroupType")
        If Len(GroupType) > 0 Then SrchStr = "G.GroupType=" & SQLQuotes(GroupType, DBType.DBStringN)
        Dim RoleName As String = GetProperty(SearchData, "RoleName")
        If Len(RoleName) > 0 Then SrchStr &= IIf(SrchStr <> "", " AND ", "") & "GR.RoleName=" & SQLQuotes(RoleName, DBType.DBStringN)
        Dim GroupID As Integer = NZInt(GetProperty(SearchData, "GroupID"))
        Dim SubgroupDepth As Integer = NZInt(GetProperty(SearchData, "SubgroupDepth"))
        ' When IncludeSubgroups is present and false, the depth is forced to 0. The depth is
        ' compared with GL.Matrix by equality, not as a maximum, and only when GroupID > 0.
        If HasProperty(SearchData, "IncludeSubgroups") AndAlso Not CBool(GetProperty(SearchData, "IncludeSubgroups")) Then SubgroupDepth = 0
        If GroupID > 0 Then SrchStr &= IIf(SrchStr <> "", " AND ", "") & "GL.ParentGroupID=" & GroupID & " AND GL.Matrix=" & SubgroupDepth
        ' Role-type flags are ORed inside parentheses, then ANDed with the rest. Bits 4 and 2 are
        ' tested singly; "& 6 = 0" matches rows with neither bit set. Leaders plus NonMembers
        ' gives "(GR.GroupRoleBitMask & 4 = 4 OR GR.GroupRoleBitMask & 6 = 0)".
        Dim RList As String = ""
        'Check Role Type
        If HasProperty(SearchData, "RoleType_Leaders") AndAlso GetProperty(SearchData, "RoleType_Leaders") Then RList &= IIf(RList <> "", " OR ", "") & "GR.GroupRoleBitMask & 4 = 4" 'Leader 4
        If HasProperty(SearchData, "RoleType_Members") AndAlso GetProperty(SearchData, "RoleType_Members") Then RList &= IIf(RList <> "", " OR ", "") & "GR.GroupRoleBitMask & 2 = 2" 'Member 2
        If HasProperty(SearchData, "RoleType_NonMembers") AndAlso GetProperty(SearchData, "RoleType_NonMembers") Then RList &= IIf(RList <> "", " OR ", "") & "GR.GroupRoleBitMask & 6 = 0"
        If Len(RList) > 0 Then SrchStr &= IIf(SrchStr <> "", " AND ", "") & "(" & RList & ")"
        If Len(SrchStr) <= 0 Then Return ""
        ' DISTINCT keeps one row per role when it matches through several groups or tags.
        Return "SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName WHERE " & SrchStr
    End Function
    ''' <summary>
    ''' Like the other lookup subs, it loads a DataTable, wraps it as Tbl on an ExpandoObject, logs
    ''' the query at DebugInfo and sends it. The join also carries the RoleID condition built by
    ''' GetRolecipientString2.
    ''' </summary>
    Private Sub GetGroupTypes()
        Dim DR As DataTable = Nothing
        Dim QRY As String = "SELECT DISTINCT GroupType FROM tblCtcGroups G INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID")
        Call ExecSQLDR(QRY, DR)
        Dim Data As Object = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetGroupTypes(): GroupType retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GroupTypes retrieved succesfully.", Data)
    End Sub
    Private Sub GetGroupRoles()
        Dim DR As DataTable = Nothing
        Dim QRY As String = "SELECT RoleName FROM vwCtcGroupRoleName ORDER BY RoleName;"
        Call ExecSQLDR(QRY, DR)
        Dim Data As Object = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetGroupRoles(): GroupRoles retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GroupRoles retrieved succesfully.", Data)
    End Sub
    Private Sub GetTagNames()
        Dim DR As DataTable, Data As Object
        ' The first TagNameMask lookup key is read as a Boolean; if it is missing, NZBool gives
        ' False.
        Dim QueryTagNamesWithMasks As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"), False)
        Dim QRY As String = String.Empty
        DR = Nothing
        ' MaskRole falls back to the tag name itself. Both queries leave out tag names used by
        ' group roles.
        If QueryTagNamesWithMasks Then
            QRY = "SELECT TN.TagName,ISNULL(MaskRole,TN.TagName) as MaskRole FROM tblCtcTagNames TN LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
        Else
            QRY = "SELECT TN.TagName FROM tblCtcTagNames TN WHERE TN.TagName NOT IN (SELECT DISTINCT TagName FROM tblCtcGroupRoles) ORDER BY TN.DispOrder"
        End If
        Call ExecSQLDR(QRY, DR) : Data = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetTagNames(): GetTagNames retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GetTagNames retrieved succesfully.", Data)
    End Sub
    Private Sub GetRelationships()
        Dim DR As DataTable = Nothing
        Dim QRY As String = "SELECT DISTINCT RelKeyAB FROM tblCtcRelationSetUp ORDER BY RelKeyAB;"
        Call ExecSQLDR(QRY, DR)
        Dim Data As Object = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetRelationships(): GetRelationships retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GetRelationships retrieved succesfully.", Data)
    End Sub

    ''' <summary>
    ''' Lists lookup category Milestone.
    ''' </summary>
    Private Sub GetAchievements()
        Dim DR As DataTable = Nothing
        Dim QRY As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat= N'Milestone' ORDER BY DispOrder, Description"
        Call ExecSQLDR(QRY, DR)
        Dim Data As Object = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetAchievements(): GetAchievements retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GetAchievements retrieved succesfully.", Data)
    End Sub
    ''' <summary>
    ''' Lists lookup category MilestoneStatus.
    ''' </summary>
    Private Sub GetAchievementResults()
        Dim DR As DataTable = Nothing
        Dim QRY As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'MilestoneStatus' ORDER BY DispOrder;"
        Call ExecSQLDR(QRY, DR)
        Dim Data As Object = New Dynamic.ExpandoObject : Data.Tbl = New JSONRetTbl(DR)
        ModuleLog("Error in JSONSearch.ashx.GetAchievements(): GetAchievements retrieved succesfully. Query: " & QRY, SeverityLvl.DebugInfo)
        Call SendJSON_Dynamic(ResultCodes.Success, "GetAchievements retrieved succesfully.", Data)
    End Sub

    ''' <summary>
    ''' The field may name several columns separated by "|", which are split into an array for
    ''' GetStrWhere. The result is appended with AND to the ByRef accumulator.
    ''' </summary>
    Private Sub BuildGeneralSearchCriteria(ByVal SearchParam As String, ByVal SearchFor As String, ByRef strWhere As String)
        strWhere &= IIf(strWhere <> "", " AND ", "") & GetStrWhere(System.Text.RegularExpressions.Regex.Split(SearchParam, "\|"), SearchFor, draraVelPickerTextBox.Matching.LikeMatch, True)
    End Sub
    ''' <summary>
    ''' False gives each request a new handler instance.
    ''' </summary>
    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property
End Class

' Looks up what a person may do on a group's role page and caches the answer per person and group.
' GetGroupRolePgPermissions fills its ByRef outputs with defaults, then reads them either from two
' pipe-delimited cache entries or from one stored-procedure call. It writes both entries back in a
' fixed field order that the cache-reading branch depends on. The three functions after it each
' run one scalar query and return a converted value with a fallback.
Imports System.Web

Module iCtcGroupRoles
    Friend Sub GetGroupRolePgPermissions(ByVal PersonID As Integer, ByVal GroupID As Integer, ByRef CanViewGroup As Boolean, ByRef CanAddGroupRole As Boolean, ByRef CanEditDelGroupRole As Boolean, ByRef CanRemoveAllGroupRolesFrPerson As Boolean, ByRef CanSelectPerson As Boolean, ByRef EditPersonURL As String, ByRef EditPersonURL_Width As Integer, ByRef EditPersonURL_Height As Integer, ByRef AllowedRoleAssgn() As String, ByRef RoleDelRequestDesc As String, ByRef CanRequestRemoveAllGroupRolesFrPerson As Boolean, ByRef AllowedRoleDelRequest() As String)
        'retrieves permissions for Group Role Page. 
        'IMPORTANT*** : JavaScript uses same cache for GroupRolePg, dataview checkbox
        Dim CacheKey As String = String.Concat(PersonID, "|", GroupID) 'cache msg is pipe delimited
        ' For PersonID 12 and GroupID 5 the keys are "12|5" and "12|5|B". The "|B" suffix keeps
        ' the second entry apart from the first.
        Dim CacheKey2 As String = String.Concat(PersonID, "|", GroupID & "|B") 'cache msg is pipe delimited

        ' These defaults are what the caller gets when no cache entry exists and the query returns
        ' no rows.
        CanViewGroup = False
        CanAddGroupRole = False
        CanEditDelGroupRole = False
        CanRemoveAllGroupRolesFrPerson = False
        CanSelectPerson = False
        EditPersonURL_Width = 900
        EditPersonURL_Height = 600
        EditPersonURL = ""
        ' ReDim to -1 gives a zero-length array rather than Nothing, so callers can take its
        ' length without a null check.
        ReDim AllowedRoleAssgn(-1)
        RoleDelRequestDesc = "Request removal"
        CanRequestRemoveAllGroupRolesFrPerson = False
        ReDim AllowedRoleDelRequest(-1)

        ' Both entries must be present. If only one is cached, the database branch runs again and
        ' rewrites whatever it can cache.
        If HttpContext.Current.Cache(CacheKey) IsNot Nothing AndAlso HttpContext.Current.Cache(CacheKey2) IsNot Nothing Then
            'get same out of cache
            Dim arr() As String, arrLen As Integer, i As Integer
            arr = Split(NZStr(HttpContext.Current.Cache(CacheKey), ""), "|")

            CanViewGroup = (CInt(arr(0)) <> 0)
            CanAddGroupRole = (CInt(arr(1)) <> 0)
            CanEditDelGroupRole = (CInt(arr(2)) <> 0)
            CanRemoveAllGroupRolesFrPerson = (CInt(arr(3)) <> 0)
            CanSelectPerson = (CInt(arr(4)) <> 0)
            EditPersonURL = NZStr(arr(5), "")
            EditPersonURL_Width = NZInt(arr(6), 0)
            EditPersonURL_Height = NZInt(arr(7), 0)

            'AllowedRoleAssgn array (can be empty)
            i = 8
            ' Fields 0-7 are fixed, so every element from index 8 onward is a role. For
            ' "1|0|1|0|1|u|900|600|A|B", UBound is 9 and arrLen is 2, so A and B are copied. An
            ' empty role list leaves one trailing empty element, which matches what Split gives on
            ' the database branch.
            arrLen = UBound(arr) - 7
            ReDim AllowedRoleAssgn(arrLen - 1)
            Array.Copy(arr, i, AllowedRoleAssgn, 0, arrLen)
            'Cache CacheKey2
            arr = Split(NZStr(HttpContext.Current.Cache(CacheKey2), ""), "|")
            ' The second entry has the layout description|flag|roles. For "Ask|1|X|Y", UBound is
            ' 3, so arrLen is 3 - 1 = 2 and the roles X and Y are copied starting at index 2.
            RoleDelRequestDesc = NZStr(arr(0), "")
            CanRequestRemoveAllGroupRolesFrPerson = (CInt(arr(1)) <> 0)
            'AllowedRoleDelRequest array (can be empty)
            i = 2
            arrLen = UBound(arr) - 1
            ReDim AllowedRoleDelRequest(arrLen - 1)
            Array.Copy(arr, i, AllowedRoleDelRequest, 0, arrLen)
        Else
            Dim DT As DataTable, SQL As String, objTmp As String, RoleDelRequestObjTmp As String
            'CanPersonEditDeleteGroupRole returns 1-admin, 2-leader(can do everything), 4-Can edit/delete
            SQL = "DECLARE @CanViewGroup bit,@CanAddGroupRole bit,@CanEditDelGroupRole bit,@CanRemoveAllGroupRolesFrPerson bit,@CanSelectPerson bit,@EditPersonURL nvarchar(250),@EditPersonURL_Width int,@EditPersonURL_Height int,@AllowedRoleAssgn nvarchar(max),@RoleDelRequestDesc nvarchar(50),@CanRequestRemoveAllGroupRolesFrPerson bit,@AllowedRoleDelRequest nvarchar(max); EXEC dbo.spCtc_GroupRolePgPermissions2 " & PersonID & "," & GroupID & ",@CanViewGroup OUTPUT,@CanAddGroupRole OUTPUT,@CanEditDelGroupRole OUTPUT,@CanRemoveAllGroupRolesFrPerson OUTPUT,@CanSelectPerson OUTPUT,@EditPersonURL OUTPUT,@EditPersonURL_Width OUTPUT,@EditPersonURL_Height OUTPUT,@AllowedRoleAssgn OUTPUT, @RoleDelRequestDesc OUTPUT, @CanRequestRemoveAllGroupRolesFrPerson OUTPUT, @AllowedRoleDelRequest OUTPUT; SELECT @CanViewGroup AS CanViewGroup,@CanAddGroupRole AS CanAddGroupRole,@CanEditDelGroupRole AS CanEditDelGroupRole,@CanRemoveAllGroupRolesFrPerson AS CanRemoveAllGroupRolesFrPerson,@CanSelectPerson AS CanSelectPerson,@EditPersonURL AS EditPersonURL,@EditPersonURL_Width AS EditPersonURL_Width,@EditPersonURL_Height AS EditPersonURL_Height,@AllowedRoleAssgn AS AllowedRoleAssgn,@RoleDelRequestDesc AS RoleDelRequestDesc,@CanRequestRemoveAllGroupRolesFrPerson AS CanRequestRemoveAllGroupRolesFrPerson,@AllowedRoleDelRequest AS AllowedRoleDelRequest;"
            DT = Nothing
            ' Only the first row is read. When the count is zero, every output keeps the default
            ' set above.
            If ExecSQLDR(SQL, DT, 240, False, "") > 0 Then
                CanViewGroup = (NZInt(DT.Rows.Item(0).Item("CanViewGroup"), 0) <> 0)
                CanAddGroupRole = (NZInt(DT.Rows.Item(0).Item("CanAddGroupRole"), 0) <> 0)
                CanEditDelGroupRole = (NZInt(DT.Rows.Item(0).Item("CanEditDelGroupRole"), 0) <> 0)
                CanRemoveAllGroupRolesFrPerson = (NZInt(DT.Rows.Item(0).Item("CanRemoveAllGroupRolesFrPerson"), 0) <> 0)
                CanSelectPerson = (NZInt(DT.Rows.Item(0).Item("CanSelectPerson"), 0) <> 0)
                EditPersonURL = NZStr(DT.Rows.Item(0).Item("EditPersonURL"), "")
                EditPersonURL_Width = NZInt(DT.Rows.Item(0).Item("EditPersonURL_Width"), 0)
                EditPersonURL_Height = NZInt(DT.Rows.Item(0).Item("EditPersonURL_Height"), 0)
                AllowedRoleAssgn = Split(NZStr(DT.Rows.Item(0).Item("AllowedRoleAssgn"), ""), "|")
                ' The width and height are corrected before the cache string is built, so cached
                ' values already hold the 900/600 fallbacks. Only the width is checked against 100
                ' and only the height against 50.
                If EditPersonURL_Width < 100 Then EditPersonURL_Width = 900
                If EditPersonURL_Height < 50 Then EditPersonURL_Height = 600
                'save to cache
                RoleDelRequestDesc = NZStr(DT.Rows.Item(0).Item("RoleDelRequestDesc"), "")
                CanRequestRemoveAllGroupRolesFrPerson = (NZInt(DT.Rows.Item(0).Item("CanRequestRemoveAllGroupRolesFrPerson"), 0) <> 0)
                AllowedRoleDelRequest = Split(NZStr(DT.Rows.Item(0).Item("AllowedRoleDelRequest"), ""), "|")

                ' The positions must match the reads from the cache above. A "|" inside
                ' EditPersonURL would shift every later index, so such a URL is not cached.
                objTmp = IIf(CanViewGroup, "1|", "0|") & IIf(CanAddGroupRole, "1|", "0|") & IIf(CanEditDelGroupRole, "1|", "0|") & IIf(CanRemoveAllGroupRolesFrPerson, "1|", "0|") & IIf(CanSelectPerson, "1|", "0|") & EditPersonURL & "|" & EditPersonURL_Width & "|" & EditPersonURL_Height & "|" & NZStr(DT.Rows.Item(0).Item("AllowedRoleAssgn"), "")
                ' The sliding expiration resets the 10 minutes on each access, and there is no
                ' absolute expiry. The entry is also tied to the dependency returned for "CTCG"
                ' and this group.
                If InStr(EditPersonURL, "|") = 0 Then HttpContext.Current.Cache.Insert(CacheKey, objTmp, GetCacheFileDependency("CTCG", GroupID, ""), System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(10))
                'save 2 cache
                RoleDelRequestObjTmp = RoleDelRequestDesc & IIf(CanRequestRemoveAllGroupRolesFrPerson, "|1|", "|0|") & NZStr(DT.Rows.Item(0).Item("AllowedRoleDelRequest"), "")
                ' A "|" inside the description would shift the flag out of index 1, so in that
                ' case this entry is not cached and the database branch runs on every call.
                If InStr(RoleDelRequestDesc, "|") = 0 Then HttpContext.Current.Cache.Insert(CacheKey2, RoleDelRequestObjTmp, GetCacheFileDependency("CTCG2", GroupID, ""), System.Web.Caching.Cache.NoAbsoluteExpiration, TimeSpan.FromMinutes(10))
            End If
        End If
    End Sub
    Friend Function IsMasterGroupAdmin(ByVal LoginID As Integer) As Boolean
        Dim SQL As String
        ' The query counts "MasterGroupAdmin" lookup rows whose Description, aliased as Target,
        ' satisfies the condition generated for this LoginID.
        SQL = "SELECT Count(*) FROM (SELECT LookupCat, Description as Target FROM tblCtcLookup) LK WHERE LookupCat='MasterGroupAdmin' AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(LoginID, "Target")
        ' The count is converted with NZBool, with False as the fallback for a null result.
        Return NZBool(ExecSQLScalar(SQL, 240, False, ""), False)
    End Function
    Friend Function getGroupDescription(ByVal GroupID As Integer) As String
        'returns GroupDescription
        Dim SQL As String
        ' When no group has this ID, the scalar result is empty and NZStr turns it into "".
        SQL = "SELECT GroupDescription FROM tblCtcGroups WHERE GroupID=" & GroupID
        Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
    End Function
    Friend Function getGroupLeader(ByVal GroupID As Integer) As String
        'returns list of group leaders(),separated by , next to each other
        Dim SQL As String
        ' GroupID is passed through SQLQuotes as a DBStringN, so the function gets it as a quoted
        ' string rather than a bare integer.
        SQL = "SELECT dbo.fnCtc_GetGroupNamesByBitmask(" & SQLQuotes(GroupID, DBType.DBStringN) & ",4)" '4 = Members having Can Edit/Del for Group Personel
        Return NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
    End Function
End Module

' Data-access routines for contact records in tblCtcContact, their per-role rows in
' tblCtcContactInfo, tracked URLs with hit counts, and role and person lookups. Every routine
' builds SQL text from its arguments and runs it through the shared ExecSQL helpers; the Custom
' variants take an explicit connection string. Failures are reported by appending text to the
' ByRef strError argument, not by throwing. RecCount on a contact links the routines: a negative
' value marks a contact waiting for a mass insert, which _InsertMassContactInfo replaces with the
' inserted count or the absolute value, and _DeleteContactInfo lowers it by one.
Imports iConnect.iConnect
Imports IXRORIO.System.Web
Imports System.Web

Partial Public Module draraVel

#Region "Contact"
    ''' <summary>
    ''' Partial update of one contact. For each optional argument, Nothing leaves the column
    ''' untouched and an empty string writes NULL. Numeric columns get NULL for non-numeric text,
    ''' and TargetDate gets GETDATE() when the text is not a date. RecCount differs: it is set only
    ''' when numeric and is otherwise left alone. Status is cut to its first character before it is
    ''' stored in OStatus.
    ''' </summary>
    Private Function _UpdateContact(ByVal ContactID As Integer, _
                            ByVal ContactPersonLoginID As String, _
                            ByVal RoleTag As String, _
                            ByVal FilterCond As String, _
                            ByVal FilterRoleTag As String, _
                            ByVal TargetDate As String, _
                            ByVal FromAddress As String, _
                            ByVal Subject As String, _
                            ByVal Message As String, _
                            ByVal Medium As String, _
                            ByVal URL As String, _
                            ByVal Misc As String, _
                            ByVal Direction As String, _
                            ByVal BCCAddress As String, _
                            ByVal RecCount As String, _
                            ByVal Amount As String, _
                            ByVal InfoID As String, _
                            ByVal FileID As String, _
                            ByVal OContactID As String, _
                            ByVal strProjectID As String, _
                            ByVal Status As String, _
                            ByVal TemplateID As String, _
                            ByRef strError As String) As Integer
        ' On any runtime error control jumps past the Return, so the function yields 0 and
        ' strError gains an "<li>" entry.
        On Error GoTo ErrHandler
        Dim strSQL As String, rowAffected As Integer, strInit As String

        ' Each assignment is written with a leading ", ". For example, Subject = "Hi" and Amount =
        ' "x", with everything else Nothing, gives ", Subject = <quoted Hi>, Amount = NULL".
        strSQL = _
            IIf(IsNumeric(RecCount), ", RecCount = " & NZInt(RecCount), "") & _
            IIf(ContactPersonLoginID Is Nothing, "", ", ContactPerson = " & IIf(IsNumeric(ContactPersonLoginID), ContactPersonLoginID, "NULL")) & _
            IIf(RoleTag Is Nothing, "", ", RoleTag = " & IIf(RoleTag = "", "NULL", SQLQuotes2(RoleTag, DBType.DBStringN))) & _
            IIf(FilterCond Is Nothing, "", ", FilterCond = " & IIf(FilterCond = "", "NULL", SQLQuotes2(FilterCond, DBType.DBStringN))) & _
            IIf(FilterRoleTag Is Nothing, "", ", FilterRoleTag = " & IIf(FilterRoleTag = "", "NULL", SQLQuotes2(FilterRoleTag, DBType.DBStringN))) & _
            IIf(TargetDate Is Nothing, "", ", TargetDate = " & IIf(IsDate(TargetDate), SQLQuotes2(TargetDate, DBType.DBDateTime), "GETDATE()")) & _
            IIf(FromAddress Is Nothing, "", ", FromAddress = " & IIf(FromAddress = "", "NULL", SQLQuotes2(FromAddress, DBType.DBStringN))) & _
            IIf(Subject Is Nothing, "", ", Subject = " & IIf(Subject = "", "NULL", SQLQuotes2(Subject, DBType.DBStringN))) & _
            IIf(Message Is Nothing, "", ", Message = " & IIf(Message = "", "NULL", SQLQuotes2(Message, DBType.DBStringN))) & _
            IIf(Medium Is Nothing, "", ", Medium = " & IIf(Medium = "", "NULL", SQLQuotes2(Medium, DBType.DBStringN))) & _
            IIf(URL Is Nothing, "", ", URL = " & IIf(URL = "", "NULL", SQLQuotes2(URL, DBType.DBStringN))) & _
            IIf(Misc Is Nothing, "", ", Misc = " & IIf(Misc = "", "NULL", SQLQuotes2(Misc, DBType.DBStringN))) & _
            IIf(Direction Is Nothing, "", ", Direction = " & IIf(Direction = "", "NULL", SQLQuotes2(Direction, DBType.DBStringN))) & _
            IIf(BCCAddress Is Nothing, "", ", BCCAddress = " & IIf(BCCAddress = "", "NULL", SQLQuotes2(BCCAddress, DBType.DBStringN))) & _
            IIf(Amount Is Nothing, "", ", Amount = " & IIf(IsNumeric(Amount), NZDec(Amount), "NULL")) & _
            IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), NZInt(InfoID), "NULL")) & _
            IIf(FileID Is Nothing, "", ", FileID = " & IIf(IsNumeric(FileID), NZInt(FileID), "NULL")) & _
            IIf(OContactID Is Nothing, "", ", OContactID = " & IIf(IsNumeric(OContactID), NZInt(OContactID), "NULL")) & _
            IIf(strProjectID Is Nothing, "", ", ProjectID = " & IIf(strProjectID = "", "NULL", SQLQuotes2(strProjectID, DBType.DBStringN))) & _
            IIf(Status Is Nothing, "", ", OStatus = " & IIf(Status = "", "NULL", SQLQuotes2(Left(Status, 1), DBType.DBStringN)))

        ' A length of 2 or less means no column was requested. In that case no UPDATE runs and
        ' rowAffected stays 0. Mid(strSQL, 3) removes the first ", ".
        If Len(strSQL) > 2 Then
            strInit = "UPDATE tblCtcContact SET " & Mid(strSQL, 3) & " WHERE ContactID = " & ContactID
            rowAffected = ExecSQLNonQuery(strInit)
        End If

        ' Security is updated even when no column changed. Its affected-row count is added to the
        ' UPDATE's count, so the result can exceed 1.
        If Not TemplateID Is Nothing Then
            rowAffected = rowAffected + UpdateContactSecurity(ContactID, TemplateID, strError)
        End If

        Return rowAffected
ErrHandler:
        strError &= "<li>" & "draraVel._UpdateContact Err " & Err.Number & "/" & Err.Description

    End Function

#End Region

#Region "Contact Info"
    ''' <summary>
    ''' Partial update of one contact-info row, using the same rule: Nothing skips the column and an
    ''' empty string sets it to NULL. A non-date ContactDate becomes NULL. Remarks are appended to
    ''' the stored text instead of replacing it, and the result is kept to its first 255 characters.
    ''' </summary>
    Private Function _UpdateContactInfo(ByVal ContactInfoID As Integer, _
                            ByVal RoleID As String, _
                            ByVal ContactDate As String, _
                            ByVal Status As String, _
                            ByVal ContactedVia As String, _
                            ByVal Remarks As String, _
                            ByRef strError As String) As Integer
        On Error GoTo ErrHandler
        Dim strSQL As String, rowAffected As Integer, strInit As String

        strSQL = _
            IIf(RoleID Is Nothing, "", ", RoleID = " & IIf(RoleID = "", "NULL", NZInt(RoleID))) & _
            IIf(ContactDate Is Nothing, "", ", ContactDate = " & IIf(IsDate(ContactDate), SQLQuotes2(ContactDate, DBType.DBDateTime), "NULL")) & _
            IIf(Status Is Nothing, "", ", Status = " & IIf(Status = "", "NULL", SQLQuotes2(Status, DBType.DBStringN))) & _
            IIf(ContactedVia Is Nothing, "", ", ContactedVia = " & IIf(ContactedVia = "", "NULL", SQLQuotes2(ContactedVia, DBType.DBStringN))) & _
            IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", "SUBSTRING(ISNULL(Remarks,'') + " & SQLQuotes2(Remarks, DBType.DBStringN) & ",1,255)"))

        ' The contact-info UPDATE runs only when at least one column was requested. Otherwise 0 is
        ' returned.
        If Len(strSQL) > 2 Then
            strInit = "UPDATE tblCtcContactInfo SET " & Mid(strSQL, 3) & " WHERE ContactInfoID = " & ContactInfoID
            rowAffected = ExecSQLNonQuery(strInit)
        End If

        Return rowAffected
ErrHandler:
        strError &= "<li>" & "draraVel._UpdateContactInfo Err " & Err.Number & "/" & Err.Description
    End Function

    ''' <summary>
    ''' Deletes one contact-info row and lowers its parent contact's RecCount by one. The return
    ''' value counts only the deleted info rows.
    ''' </summary>
    Private Function _DeleteContactInfo(ByVal ContactInfoID As Integer, _
                                        ByRef strError As String) As Integer
        On Error GoTo ErrHandler
        Dim TmpSQL As String, rowAffected As Integer, ContactID As Integer

        ' The parent ContactID is read before the DELETE, because the lookup filters on the
        ' ContactInfoID that the DELETE removes.
        ContactID = GetNextNo2("ContactID", "tblCtcContactInfo", "WHERE ContactInfoID = " & ContactInfoID) - 1

        TmpSQL = "DELETE FROM tblCtcContactInfo " & _
                 "WHERE ContactInfoID = " & ContactInfoID
        rowAffected = ExecSQLNonQuery(TmpSQL)
        ' The decrement runs even when the DELETE removed no rows, and its own row count is not
        ' returned.
        TmpSQL = "UPDATE tblCtcContact SET RecCount = RecCount - 1 WHERE ContactID = " & ContactID
        ExecSQLNonQuery(TmpSQL)

        Return rowAffected
ErrHandler:
        strError &= "<li>" & "draraVel._DeleteContactInfo Err " & Err.Number & "/" & Err.Description
    End Function

    ''' <summary>
    ''' Removes every info row of a contact and returns the count. RecCount on the contact is not
    ''' changed here.
    ''' </summary>
    Private Function _DeleteAllContactInfo(ByVal ContactID As Integer, _
                                        ByRef strError As String) As Integer

        On Error GoTo ErrHandler
        Dim TmpSQL As String
        TmpSQL = "DELETE FROM tblCtcContactInfo " & _
                 "WHERE ContactID = " & ContactID
        Return ExecSQLNonQuery(TmpSQL)
ErrHandler:
        strError &= "<li>" & "draraVel._DeleteAllContactInfo Err " & Err.Number & "/" & Err.Description
    End Function

    ''' <summary>
    ''' Deletes a contact together with its dependent rows, after first removing any linked
    ''' knowledge-base item.
    ''' </summary>
    Private Function _DeleteContact(ByVal ContactID As Integer, _
                                    ByRef strError As String) As Integer

        On Error GoTo ErrHandler

        Dim iKBID As Integer
        ' A positive InfoID means a knowledge-base item is attached. Its latest version's files,
        ' then that version, then the item itself are deleted in that order. If any step returns
        ' False, the function exits with 0, no table rows are deleted, and the step's message
        ' stays in strError.
        iKBID = NZInt(ExecSQLScalar("SELECT InfoID FROM tblCtcContact WHERE ContactID = " & ContactID))
        If iKBID > 0 Then
            Dim CurVersion As String = iKnowledgeBase.KBAPI.GetLatestVersion(iKBID)
            If iKnowledgeBase.KBAPI.DelAllVerFiles(iKBID, CurVersion, strError) Then
                If iKnowledgeBase.KBAPI.DelNuggetVersion(iKBID, CurVersion, strError) Then
                    If Not iKnowledgeBase.KBAPI.DeleteNugget(iKBID, strError) Then Exit Function
                Else
                    Exit Function
                End If
            Else
                Exit Function
            End If
        End If

        Dim TmpSQL As String

        ' Dependent rows are deleted before their parents in a single batch. Special-date roles
        ' are deleted through their join to special dates, followed by special dates, info rows
        ' and security rows, and finally the contact itself.
        TmpSQL = "DELETE SDR FROM tblCtcSpecialDatesRoles " & _
                 "SDR INNER JOIN tblCtcSpecialDates SD " & _
                 "ON SD.SDID = SDR.SDID" & _
                 " WHERE SD.ContactID = " & ContactID & ";" & _
                 "DELETE FROM tblCtcSpecialDates" & _
                 " WHERE ContactID = " & ContactID & ";" & _
                 "DELETE FROM tblCtcContactInfo" & _
                 " WHERE ContactID = " & ContactID & ";" & _
                 "DELETE FROM tblCtcContactSecurity" & _
                 " WHERE ContactID = " & ContactID & ";" & _
                 "DELETE FROM tblCtcContact" & _
                 " WHERE ContactID = " & ContactID & ";"

        Return ExecSQLNonQuery(TmpSQL)

ErrHandler:
        ' This handler's message has no "<li>" prefix and ends with "<br>", unlike the other
        ' handlers here.
        strError &= "draraVel._DeleteContact Err " & Err.Number & "/" & Err.Description & "<br>"

    End Function

    ''' <summary>
    ''' Fills tblCtcContactInfo for a contact waiting for a mass insert, adding one row with Status
    ''' 'F' per matching person. The inserted count is then written to RecCount. No error handler is
    ''' set here, so runtime errors reach the caller.
    ''' </summary>
    Private Function _InsertMassContactInfo(ByVal ContactID As Integer, ByRef strError As String, ByVal CurrentLoginID As Integer) As Integer
        Dim strSQL As String, strParam As String, rowAffected As Integer, drContactInfo As DataTable
        Dim drRow As DataRow

        strParam = "RoleTag, FilterCond, FilterRoleTag, Medium, ContactPerson"
        ' A row is returned only when all of these hold: the contact has a negative RecCount, its
        ' OStatus is not 'F', its Medium is listed under the 'MassSend' lookup category, and it
        ' has no info rows yet. The LEFT JOIN with HAVING COUNT(ContactInfoID) = 0 enforces the
        ' last condition, because COUNT skips the NULLs from unmatched joins.
        strSQL = "SELECT " & strParam & " " & _
                 "FROM tblCtcContact " & _
                    "INNER JOIN tblCtcLookup ON tblCtcLookup.Description = tblCtcContact.Medium AND tblCtcLookup.LookupCat = 'MassSend' " & _
                    "LEFT OUTER JOIN tblCtcContactInfo ON tblCtcContact.ContactID = tblCtcContactInfo.ContactID " & _
                 "WHERE RecCount < 0 AND tblCtcContact.OStatus != 'F' AND tblCtcContact.ContactID = " & ContactID & " " & _
                 "GROUP BY " & strParam & " HAVING COUNT(ContactInfoID) = 0"
        'tblCtcLookup Condition to make sure Medium exists
        drContactInfo = New DataTable
        If ExecSQLDR(strSQL, drContactInfo) > 0 Then
            drRow = drContactInfo.Rows(0)

            strSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status) " & _
                     "SELECT ContactID, MAX(tblCtcRoles.RoleID), 'F' " & _
                     "FROM tblCtcContact " & _
                        "CROSS JOIN tblCtcRoles " & _
                        "INNER JOIN "
            ' Candidate roles come from one of two sources. Without a RoleTag, they are the
            ' current login's shortlist entries with SearchID 0. Otherwise they are the roles
            ' tagged with the contact's RoleTag column.
            If IsDBNull(drRow("RoleTag")) Then
                strSQL &= "tblCtcShortlist ON tblCtcRoles.RoleID = tblCtcShortlist.RoleID " & _
                    "WHERE LoginID = " & CurrentLoginID & " AND SearchID = 0"
            Else
                strSQL &= "tblCtcRoleTags ON tblCtcRoles.RoleID = tblCtcRoleTags.RoleID " & _
                    "WHERE TagName = RoleTag"
            End If

            strSQL &= " AND RecCount < 0 AND ContactID = " & ContactID
            Dim blnValidFilter As Boolean = True
            ' A filter applies only when both FilterCond and FilterRoleTag are set. It compares
            ' each role against the roles carrying FilterRoleTag, using the operator that
            ' _GetFilterOperator has checked.
            If Not IsDBNull(drRow("FilterCond")) And Not IsDBNull(drRow("FilterRoleTag")) Then
                Dim strFilterOp As String = _GetFilterOperator(drRow("FilterCond").ToString())
                ' An unrecognised operator skips the INSERT entirely, and the contact is then
                ' handled as if no role matched.
                If strFilterOp = "" Then
                    blnValidFilter = False
                Else
                    strSQL &= " AND tblCtcRoles.RoleID " & strFilterOp & " (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(drRow("FilterRoleTag"), DBType.DBStringN) & ")"
                End If
            End If
            ' Grouping by PersonID gives one row per person. MAX(RoleID) picks that person's
            ' highest matching role.
            strSQL &= " GROUP BY ContactID, tblCtcRoles.PersonID"
            If blnValidFilter Then
                rowAffected = ExecSQLNonQuery(strSQL)
            Else
                rowAffected = 0
            End If

            ' With zero inserts, strError is overwritten (not appended) with the failing query.
            ' OStatus 'F' then excludes this contact from later runs of the selection query.
            If rowAffected = 0 Then     'No matching roleTag
                strError = "Error inserting records into tblCtcContactInfo."
                strError &= " Query: " & strSQL
                strSQL = "UPDATE tblCtcContact SET OStatus = 'F' WHERE ContactID = " & ContactID
                ExecSQLNonQuery(strSQL)
            Else
                ' RecCount changes from the negative marker to the real count. For example, -1
                ' with three persons inserted becomes 3. UpdateContactViaCID2 is then called with
                ' the contact's Medium.
                strSQL = "UPDATE tblCtcContact SET RecCount = " & rowAffected & " WHERE ContactID = " & ContactID
                ExecSQLNonQuery(strSQL)

                UpdateContactViaCID2(ContactID, drRow("Medium"), strError)
            End If
            drRow = Nothing
        Else    'No records need to be inserted
            rowAffected = 0
            strError = "Error inserting records into tblCtcContactInfo. One of the following might have occured:" & vbCrLf & _
                " » RoleTag not available." & vbCrLf & _
                " » Medium not in tblCtcLookup 'MassSend' Category." & vbCrLf & _
                " » ContactInfo already existed." & vbCrLf & _
                " » Contact already deleted."
            ' No eligible contact was found. ABS turns a negative marker positive, for example -4
            ' becomes 4, so this contact is no longer picked up as pending.
            strSQL = "UPDATE tblCtcContact SET RecCount = ABS(RecCount) WHERE ContactID = " & ContactID
            ExecSQLNonQuery(strSQL)
        End If

        Return rowAffected
    End Function

    ''' <summary>
    ''' Normalises a filter operator and returns it only when it is on the allowed list; otherwise
    ''' it returns "". Whitespace runs collapse to one space and the text is upper-cased, so "  not
    ''' in " becomes "NOT IN" and "&lt;&gt; all" becomes "&lt;&gt; ALL".
    ''' </summary>
    Private Function _GetFilterOperator(ByVal FilterCond As String) As String
        Dim strOp As String = String.Join(" ", FilterCond.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)).ToUpperInvariant()
        If strOp = "IN" OrElse strOp = "NOT IN" Then Return strOp
        Dim arrParts() As String = strOp.Split(" "c)
        ' A comparison operator is accepted alone or followed by ANY, SOME or ALL. Three or more
        ' words, such as "= ANY X", are rejected. Empty or blank input normalises to "", which
        ' matches no case and returns "".
        If arrParts.Length <= 2 Then
            Select Case arrParts(0)
                Case "=", "<>", "!=", "<", ">", "<=", ">=", "!<", "!>"
                    If arrParts.Length = 1 OrElse arrParts(1) = "ANY" OrElse arrParts(1) = "SOME" OrElse arrParts(1) = "ALL" Then Return strOp
            End Select
        End If
        Return ""
    End Function

#End Region

#Region "URL Count"
    ''' <summary>
    ''' Reads every tracked URL of a contact from the given connection. When no row is found, an
    ''' error note is appended, and the empty table is still returned.
    ''' </summary>
    Private Function _GetURLCountDetails(ByVal _ConnStr As String, ByVal ContactID As Integer, ByRef strError As String) As DataTable
        Dim strSQL As String, drURLCount As DataTable
        strSQL = "SELECT URLID, ContactID, URL, HitCount " & _
                 "FROM tblCtcURLCount " & _
                 "WHERE ContactID = " & ContactID

        drURLCount = New DataTable
        If ExecSQLDRCustom(strSQL, drURLCount, _ConnStr) = 0 Then
            strError &= "Error retriving records from tblCtcURLCount.<br>"
        End If
        Return drURLCount
    End Function

    ''' <summary>
    ''' Returns the URLID for a URL and contact pair. An existing row's ID is returned when there is
    ''' one; otherwise a new row is inserted and its identity is returned, so repeated calls do not
    ''' create duplicates.
    ''' </summary>
    Private Function _CreateURLCount(ByVal URL As String, _
                                     ByVal ContactID As Integer, _
                                     ByRef strError As String) As Integer

        Dim strSQL As String, iURLCountCode As Integer

        strSQL = "IF EXISTS (SELECT URLID FROM tblCtcURLCount WHERE URL = " & SQLQuotes2(URL, DBType.DBStringN) & " AND ContactID = " & ContactID & ")" & _
                    " SELECT TOP 1 URLID FROM tblCtcURLCount WHERE URL = " & SQLQuotes2(URL, DBType.DBStringN) & " AND ContactID = " & ContactID & _
                    " ELSE BEGIN" & _
                        " INSERT INTO tblCtcURLCount (URL, ContactID)" & _
                        " VALUES (" & SQLQuotes2(URL, DBType.DBStringN) & ", " & ContactID & ");" & _
                        "SELECT SCOPE_IDENTITY() END"

        ' A NULL or missing result becomes 0 through NZInt and is reported as a failed insert.
        iURLCountCode = NZInt(ExecSQLScalar(strSQL), 0)
        Select Case iURLCountCode
            Case -1 : strError &= "URL Count record already exist in the system.<br>" '-1 if exist
            Case 0 : strError &= "Error creating records in tblCtcURLCount.<br>"
        End Select
        Return iURLCountCode
    End Function

    ''' <summary>
    ''' Create a HitCount for the PersonID of the URL
    ''' </summary>
    Private Function _CreateURLCountRoles(ByVal _ConnStr As String, ByVal URLID As Integer, ByVal RoleID As Integer) As Integer

        Dim strSQL As String, rowAffected As Integer
        ' The stored procedure receives the URL, the role and the current login ID, and runs on
        ' the given connection. Its affected-row count is returned unchanged.
        strSQL = "EXEC [dbo].[spCtc_ProcessURLCount] " & URLID & "," & RoleID & "," & IGWebAppSecure.Main.GetCurrentLoginID() & ";"
        rowAffected = ExecSQLNonQueryCustom(strSQL, _ConnStr)
        Return rowAffected
    End Function

    ''' <summary>
    ''' Looks up a URL's target, cached in the application cache. The cache key combines the URLID
    ''' with the connection string, so the same ID in two databases gets separate entries, for
    ''' example "URLID5" followed by the connection text.
    ''' </summary>
    Private Function _GetRedirectURL(ByVal _ConnStr As String, ByVal URLID As Integer) As String
        If HttpContext.Current.Cache("URLID" & URLID & _ConnStr) Is Nothing Then
            Dim strSQL As String
            strSQL = "SELECT URL FROM tblCtcURLCount WHERE URLID = " & URLID
            _GetRedirectURL = Trim(NZStr(ExecSQLScalarCustom(strSQL, _ConnStr)))
            ' Only non-empty results are cached, so a missing or blank URL is looked up in the
            ' database again on every call.
            If Len(_GetRedirectURL) > 0 Then HttpContext.Current.Cache("URLID" & URLID & _ConnStr) = _GetRedirectURL
        Else
            _GetRedirectURL = HttpContext.Current.Cache("URLID" & URLID & _ConnStr)
        End If
    End Function

#End Region

#Region "Contact Security"

    ''' <summary>
    ''' Builds a comma-separated list of every RoleID belonging to the person linked to a login. For
    ''' example, roles 3 and 7 build ",3,7", and Mid then removes the leading comma to give "3,7".
    ''' When no role is found, the result is "".
    ''' </summary>
    Friend Function _GetAllRoleIDs(ByVal LoginID As Integer) As String
        Dim strSQL As String, drRoleID As DataTable, drRow As DataRow
        _GetAllRoleIDs = ""
        strSQL = "SELECT RoleID FROM tblCtcRoles WHERE PersonID = (SELECT PersonID FROM tblCtcPersons WHERE LoginID = " & LoginID & ")"
        drRoleID = New DataTable
        If ExecSQLDR(strSQL, drRoleID) > 0 Then
            For Each drRow In drRoleID.Rows
                _GetAllRoleIDs &= "," & NZInt(drRow("RoleID"), 0)
            Next
            _GetAllRoleIDs = Mid(_GetAllRoleIDs, 2)
        End If
    End Function

    ''' <summary>
    ''' Returns the PersonID owning a role. A missing or NULL PersonID becomes 0, which appends an
    ''' error note; the 0 is still returned.
    ''' </summary>
    Private Function _GetPersonID(ByVal RoleID As Integer, _
                                  ByRef strError As String) As Integer
        Dim strSQL As String, PersonID As Integer

        strSQL = "SELECT PersonID FROM tblCtcRoles WHERE RoleID = " & RoleID

        PersonID = NZInt(ExecSQLScalar(strSQL))

        If PersonID <= 0 Then strError &= "Error retriving records from tblCtcRoles.<br>"
        _GetPersonID = PersonID

    End Function

#End Region
End Module

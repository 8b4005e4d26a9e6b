' Records outgoing contacts in two SQL Server tables: a header row in tblCtcContact holds the
' message, medium and targeting fields, and a recipient row in tblCtcContactInfo ties that header
' to one role. The create helpers insert the header first and then the recipient row, using the
' identity the header insert returns. The update helpers start from a recipient row and pass its
' fields to _UpdateContact and _UpdateContactInfo. The contact-via helpers fill a recipient's
' ContactedVia from its role's email, mobile or fax, fall back to another role of the same person,
' and tag roles that have neither. Problems and status reports travel back as text in the ByRef
' strError parameter that each routine takes.
Imports Microsoft.VisualBasic
Imports System.Web
Imports System.Text.RegularExpressions
Imports ClosedXML

Partial Public Module draraVel

    'Tagging for search

    'INSERT
    ' 1 - All
    Private Function _CreateSingleContact(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String,
                                          ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String,
                                          ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String,
                                          ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, ByVal ContactedVia As String,
                                          ByVal scr As SingleContactReturn,
                                          ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String,
                                          ByRef strError As String) As Integer
        ' The function value is set to 0 before anything else, so a jump to ErrHandler, which
        ' leaves by Exit Function, returns 0 and the caller sees failure.
        _CreateSingleContact = 0
        On Error GoTo ErrHandler

        Dim draraVelID As Integer
        ' Inserts the header row with a RecCount of 1. A return of 0 means the insert or its
        ' identity lookup failed, and the recipient insert below is then skipped.
        draraVelID = _CreateContact(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate,
                                    FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, 1 _
                                  , Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError)

        Dim draraVelInfoID As Integer
        ' The recipient row is keyed to the new header ID, so it can only be written after
        ' _CreateContact succeeds; otherwise draraVelInfoID stays 0.
        If draraVelID > 0 Then draraVelInfoID = _CreateContactInfo(draraVelID, RoleID, ContactDate, Status, ContactedVia, Remarks, strError)
        If draraVelID > 0 And draraVelInfoID > 0 Then
            ' Both IDs must be positive. scr picks which one the caller gets: for example, header
            ' 57 and recipient 210 return 57 for SingleContactReturn.ContactID and 210 for any
            ' other value.
            Return IIf(scr = SingleContactReturn.ContactID, draraVelID, draraVelInfoID)
        Else
            Return 0
        End If

        Exit Function
ErrHandler:
        ' The message is appended, so text the inner helpers already put in strError is kept, and
        ' the function value is still 0 here.
        strError = strError & "draraVel._CreateSingleContact1 Err " & Err.Number & "/" & Err.Description
        Exit Function
    End Function

    '21 - All
    Private Function _CreateSingleContact(ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String,
                                          ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String,
                                          ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String,
                                          ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, _
                                          ByVal defaultContactVia As Boolean, _
                                          ByVal scr As SingleContactReturn,
                                          ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, _
                                          ByRef strError As String) As Integer
        _CreateSingleContact = 0
        On Error GoTo ErrHandler

        Dim draraVelID As Integer
        draraVelID = _CreateContact(ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate,
                                    FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, 1 _
                                  , Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError)

        Dim draraVelInfoID As Integer
        ' ContactedVia is inserted as NULL in this overload; when defaultContactVia is set, it is
        ' filled in below from Medium.
        If draraVelID > 0 Then draraVelInfoID = _CreateContactInfo(draraVelID, RoleID, ContactDate, Status, Nothing, Remarks, strError)

        If defaultContactVia Then
            ' This runs after the insert because it works on the stored recipient row, and its
            ' result plays no part in the returned ID.
            UpdateContactViaCIID2(draraVelInfoID, Medium, strError)
        End If

        If draraVelID > 0 And draraVelInfoID > 0 Then
            Return IIf(scr = SingleContactReturn.ContactID, draraVelID, draraVelInfoID)
        Else
            Return 0
        End If

        Exit Function
ErrHandler:
        ' Unlike the first overload, this message is prefixed with an HTML list-item tag, matching
        ' the format the other helpers append.
        strError = strError & "<li>draraVel._CreateSingleContact2 Err " & Err.Number & "/" & Err.Description
        Exit Function
    End Function

    '1.	INSERT CONTACT
    ' 26 - All
    Private Function _CreateContact(ByVal ContactPersonLoginID As String, _
                                    ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String, _
                                    ByVal FromAddress As String, ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String, _
                                    ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String, _
                                    ByVal RecCount As Integer, _
                                    ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal Status As String, ByVal TemplateID As String, _
                                    ByRef strError As String) As Integer
        ' 0 is the failure value, and it stays in place if the INSERT or its identity lookup
        ' fails.
        _CreateContact = 0
        On Error GoTo ErrHandler
        'Prepare sql   
        Dim strSQL As String
        ' The statement is built as literal SQL text. String fields go through SQLQuotes2 and
        ' Nothing becomes NULL; an empty string is not Nothing, so it is passed on to SQLQuotes2.
        ' Numeric IDs are written unquoted through NZInt only when IsNumeric accepts the text, so
        ' a ContactPersonLoginID of "12" gives 12 and "abc" gives NULL.
        strSQL = "INSERT INTO tblCtcContact (RecCount, ContactPerson, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, Amount, InfoID, FileID, OContactID, ProjectID, OStatus) " & _
                    "VALUES(" & RecCount & ", " & _
                            IIf(IsNumeric(ContactPersonLoginID), NZInt(ContactPersonLoginID, 0), "NULL") & ", " & _
                            IIf(RoleTag Is Nothing, "NULL", SQLQuotes2(RoleTag, DBType.DBStringN)) & ", " & _
                            IIf(FilterCond Is Nothing, "NULL", SQLQuotes2(FilterCond, DBType.DBStringN)) & ", " & _
                            IIf(FilterRoleTag Is Nothing, "NULL", SQLQuotes2(FilterRoleTag, DBType.DBStringN)) & ", "

        ' A TargetDate that IsDate rejects, including Nothing, falls back to the database server's
        ' GETDATE() rather than NULL, so rows inserted here always get a target date.
        If IsDate(TargetDate) Then
            strSQL = strSQL & SQLQuotes2(TargetDate, DBType.DBDateTime) & ", "
        Else
            strSQL = strSQL & "GETDATE(), "
        End If

        ' When FromAddress is Nothing and Medium is EMAIL in any letter case, the default SMTP
        ' sender from DefaultEmailSettings is stored; any other medium stores NULL. Amount goes
        ' through NZDec so that decimals survive. Only the first character of Status is written to
        ' OStatus, so "Pending" is stored as "P". The trailing SELECT SCOPE_IDENTITY() returns the
        ' identity created by this INSERT in the same batch.
        strSQL = strSQL & _
                            IIf(FromAddress Is Nothing, IIf(UCase(Medium) = "EMAIL", SQLQuotes2(DefaultEmailSettings.SMTPEmailAddr, DBType.DBStringN), "NULL"), SQLQuotes2(FromAddress, DBType.DBStringN)) & ", " & _
                            IIf(Subject Is Nothing, "NULL", SQLQuotes2(Subject, DBType.DBStringN)) & ", " & _
                            IIf(Message Is Nothing, "NULL", SQLQuotes2(Message, DBType.DBStringN)) & ", " & _
                            IIf(Medium Is Nothing, "NULL", SQLQuotes2(Medium, DBType.DBStringN)) & ", " & _
                            IIf(URL Is Nothing, "NULL", SQLQuotes2(URL, DBType.DBStringN)) & ", " & _
                            IIf(Misc Is Nothing, "NULL", SQLQuotes2(Misc, DBType.DBStringN)) & ", " & _
                            IIf(Direction Is Nothing, "NULL", SQLQuotes2(Direction, DBType.DBStringN)) & ", " & _
                            IIf(BCCAddress Is Nothing, "NULL", SQLQuotes2(BCCAddress, DBType.DBStringN)) & ", " & _
                            IIf(IsNumeric(Amount), NZDec(Amount, 0), "NULL") & ", " & _
                            IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL") & ", " & _
                            IIf(IsNumeric(FileID), NZInt(FileID, 0), "NULL") & ", " & _
                            IIf(IsNumeric(OContactID), NZInt(OContactID, 0), "NULL") & ", " & _
                            IIf(strProjectID Is Nothing, "NULL", SQLQuotes2(strProjectID, DBType.DBStringN)) & ", " & _
                            IIf(Status Is Nothing, "NULL", SQLQuotes2(Left(Status, 1), DBType.DBStringN)) & "); SELECT SCOPE_IDENTITY() as ContactID;"

        ' The new ContactID is taken from the scalar the batch returns, with 0 given to NZInt as
        ' the fallback.
        _CreateContact = NZInt(ExecSQLScalar(strSQL), 0)
        If _CreateContact > 0 Then
            ' Secondary security is set up only for a header that was actually created, and
            ' TemplateID is passed through to it.
            CreateContactSecurity(_CreateContact, TemplateID, strError)    'update secondary security
        End If

        Exit Function
ErrHandler:
        ' If CreateContactSecurity raises an error, control lands here after the function already
        ' holds the new ID, so the caller still receives that positive ID along with the message.
        ' Only this helper also writes the message to ModuleLog.
        strError = strError & "<li>draraVel._CreateContact Err " & Err.Number & "/" & Err.Description
        ModuleLog(strError)
        Exit Function
    End Function

    '2.	INSERT CONTACT INFO
    Private Function _CreateContactInfo(ByVal draraVelID As Integer, _
                                        ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal ContactedVia As String, ByVal Remarks As String, _
                                        ByRef strError As String) As Integer
        ' 0 signals failure to _CreateSingleContact, which then returns 0 as well.
        _CreateContactInfo = 0
        On Error GoTo ErrHandler
        'Prepare sql
        Dim strSQL As String
        ' This follows the same text-built pattern as _CreateContact: RoleID is inserted unquoted
        ' only when it is numeric, and as NULL otherwise.
        strSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, ContactDate, Status, ContactedVia, Remarks) " & _
                    "VALUES(" & draraVelID & ", " & _
                            IIf(IsNumeric(RoleID), NZInt(RoleID, 0), "NULL")

        ' Unlike TargetDate in the header, a ContactDate that is not a date becomes NULL, not the
        ' server time.
        If IsDate(ContactDate) Then
            strSQL = strSQL & ", " & SQLQuotes2(ContactDate, DBType.DBDateTime)
        Else
            strSQL = strSQL & ", NULL"
        End If

        ' Status is stored whole here, while the header keeps only its first character.
        strSQL = strSQL & ", " & _
                            IIf(Status Is Nothing, "NULL", SQLQuotes2(Status, DBType.DBStringN)) & ", " & _
                            IIf(ContactedVia Is Nothing, "NULL", SQLQuotes2(ContactedVia, DBType.DBStringN)) & ", " & _
                            IIf(Remarks Is Nothing, "NULL", SQLQuotes2(Remarks, DBType.DBStringN)) & "); SELECT SCOPE_IDENTITY() as ContactInfoID;"
        ' SCOPE_IDENTITY from the same batch gives the new ContactInfoID, which callers use as the
        ' recipient key.
        _CreateContactInfo = NZInt(ExecSQLScalar(strSQL), 0)
        Exit Function
ErrHandler:
        strError = strError & "<li>draraVel._CreateContactInfo Err " & Err.Number & "/" & Err.Description
        Exit Function
    End Function


    'UPDATE REPLIED
    ' 4 - LoginID
    Private Function _UpdateReminderFromLoginID(ByVal ContactInfoID As Integer, ByVal FromLoginID As String, ByVal TargetRoleID As String, ByVal strSubject As String, ByVal strReminderMsg As String, _
                                    ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, ByVal strStatus As String, _
                                    ByVal FromAddress As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Forwards the reminder fields to UpdateSingleContact2 with the caller-given FromLoginID
        ' as sender, together with the fixed values "O", an empty string and True, and returns the
        ' count it reports unchanged.
        Dim lResult As Integer = UpdateSingleContact2(ContactInfoID, FromLoginID, Nothing, Nothing, Nothing, strTargetDate, FromAddress, strSubject, strReminderMsg, strMedium, Nothing, strURL, "O", Nothing, TargetRoleID, "", strStatus, Nothing, True _
                                                      , Nothing, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
        Return lResult
    End Function

    'UPDATE REPLIED
    ' 4 - LoginID
    Private Function _UpdateReminderToLoginID(ByVal ContactInfoID As Integer, ByVal ToLoginID As String, ByVal PickRoleType As draraVelPickerTextBox.PickerType, ByVal strSubject As String, ByVal strReminderMsg As String, _
                                    ByVal strMedium As String, ByVal strURL As String, ByVal strTargetDate As String, ByVal strStatus As String, _
                                    ByVal FromAddress As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim lResult As Integer 'Count rows affected
        ' The target login is resolved to a role ID of the requested picker type; 0 or less means
        ' no match, and then nothing is updated.
        Dim iRoleID As Integer = GetRoleID(ToLoginID, PickRoleType)
        If iRoleID > 0 Then
            ' Here the sender is the currently signed-in login from IGWebAppSecure.Main, and the
            ' resolved role ID is passed as text.
            lResult = UpdateSingleContact2(ContactInfoID, NZStr(IGWebAppSecure.Main.GetCurrentLoginID, ""), Nothing, Nothing, Nothing, strTargetDate, FromAddress, strSubject, strReminderMsg, strMedium, Nothing, strURL, "O", Nothing, NZStr(iRoleID, ""), "", strStatus, Nothing, True _
                                                          , Nothing, InfoID, FileID, OContactID, strProjectID, TemplateID, strError)
        Else
            ' lResult keeps its default of 0 on this path, so the caller sees 0 rows affected.
            strError = strError & "<li>Unable to locate record with LoginID " & ToLoginID
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Fills ContactedVia for the failed recipient rows (Status F, no via) of one contact header,
    ''' and when it writes a status report it replaces strError instead of appending. Resolution
    ''' runs in up to three passes: the recipient role's own detail, then another role of the same
    ''' person, then remarking the rest and tagging their roles.
    ''' </summary>
    Private Sub _UpdateContactViaCID(ByVal draraVelID As Integer, ByVal strMedium As String, ByRef strError As String)
        'Check is there are Status = 'F');"
        Dim lCountStatusF As Integer = ExecSQLScalar("SELECT COUNT(ContactInfoID) FROM tblCtcContactInfo WHERE ContactID = " & draraVelID & " AND tblCtcContactInfo.ContactedVia IS NULL AND Status = 'F'", 240, False)
        If lCountStatusF = 0 Then
            ' No failed rows means there is nothing to resolve.
            strError = "Status Report:<br> All recepients check done - OK"

        Else
            Dim strMedVia As String = ""
            Dim strNoTag As String = ""
            ' Medium picks the SQL expression for the contact detail and the role tag used when
            ' that detail is missing. EMAIL and CRYSTAL both use Email1, falling back to Email2
            ' when Email1 is NULL. Any other medium leaves strMedVia empty.
            Select Case UCase(strMedium)
                Case "EMAIL", "CRYSTAL"
                    strMedVia = "ISNULL(tblCtcRoles.Email1, tblCtcRoles.Email2)"
                    strNoTag = NoEmailTag
                Case "SMS"
                    strMedVia = "tblCtcRoles.Mobile"
                    strNoTag = NoMobileTag
                Case "FAX"
                    strMedVia = "tblCtcRoles.Fax"
                    strNoTag = NoFaxTag
            End Select

            If Len(strMedVia) > 0 Then
                'Try to update those with 1st degree via
                Dim strSQL As String = "UPDATE tblCtcContactInfo " & _
                                       "SET ContactedVia = " & strMedVia & ", Status = 'P' " & _
                                       "FROM tblCtcContactInfo " & _
                                       "INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID " & _
                                       "WHERE (LEN(ISNULL(" & strMedVia & ",'')) > 0)" & _
                                       " AND ContactID = " & draraVelID & " AND tblCtcContactInfo.ContactedVia IS NULL AND Status = 'F'"
                ' First pass: copies the recipient role's own detail into ContactedVia and sets
                ' Status to P for rows whose detail is non-empty; the affected-row count is then
                ' compared with the baseline.
                Dim lCountUpdated1 As Integer = ExecSQLNonQuery(strSQL, 240, False)
                ' If the first pass covered every failed row, no report is written; otherwise the
                ' report is rebuilt from an empty string.
                If lCountUpdated1 <> lCountStatusF Then
                    strError = ""
                    'Try to update those with 2nd degree via
                    Dim lCountUpdated2A As Integer
                    ' Second pass: for each still-failed row, the derived table picks the lowest
                    ' RoleID among the other roles that share the recipient role's PersonID and
                    ' have a non-empty detail. The outer UPDATE copies that role's detail, sets
                    ' Status to P and appends a remark cut to 255 characters. For example, if role
                    ' 5 of person 9 lacks an email and roles 7 and 12 of person 9 have one, role
                    ' 7's email is used. The derived table is not limited to this contact; the
                    ' final WHERE restricts the update to it.
                    strSQL = "UPDATE tblCtcContactInfo " & _
                             "SET ContactedVia = " & strMedVia & ", Status = 'P', Remarks = SUBSTRING(ISNULL(Remarks,'') + 'Do not have 1st degree " & strMedium & " Contact Details.',1,255) " & _
                             "FROM tblCtcRoles " & _
                             "INNER JOIN " & _
                             "(SELECT TOP 100 PERCENT tblCtcContactInfo.ContactID, tblCtcContactInfo.ContactInfoID, MIN(tblCtcRoles.RoleID) AS NewRoleID " & _
                             "FROM tblCtcContactInfo " & _
                             "INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID <> tblCtcRoles.RoleID " & _
                             "INNER JOIN tblCtcRoles tblCtcRoles_1 ON tblCtcContactInfo.RoleID = tblCtcRoles_1.RoleID AND tblCtcRoles.PersonID = tblCtcRoles_1.PersonID " & _
                             "WHERE (LEN(ISNULL(" & strMedVia & ",'')) > 0) AND (tblCtcContactInfo.ContactedVia IS NULL AND tblCtcContactInfo.Status = 'F') " & _
                             "GROUP BY tblCtcContactInfo.ContactInfoID, tblCtcContactInfo.ContactID " & _
                             "ORDER BY tblCtcContactInfo.ContactInfoID) Argh ON tblCtcRoles.RoleID = Argh.NewRoleID " & _
                             "INNER JOIN tblCtcContactInfo ON Argh.ContactInfoID = tblCtcContactInfo.ContactInfoID " & _
                             "WHERE tblCtcContactInfo.ContactID = " & draraVelID
                    lCountUpdated2A = ExecSQLNonQuery(strSQL, 240, False)
                    ' A report line is added only when the second pass actually changed rows.
                    If lCountUpdated2A > 0 Then
                        strError = "- " & lCountUpdated2A & " record(s) do not have 1st degree " & strMedium & " Contact Details.<br>"
                    End If
                    ' Rows still unresolved equal the baseline minus both passes: for example, 10
                    ' failed rows with 6 fixed in the first pass and 3 in the second leave 1.
                    If lCountStatusF <> (lCountUpdated1 + lCountUpdated2A) Then
                        'No more 2nd degree via (current implementation)
                        strSQL = "UPDATE tblCtcContactInfo " & _
                                 "SET Remarks = SUBSTRING(ISNULL(Remarks,'') + 'Do not have a valid " & strMedium & " Contact Details.',1,255) " & _
                                 "WHERE tblCtcContactInfo.ContactedVia IS NULL AND ContactID = " & draraVelID
                        ' Appends the no-valid-detail remark to every row of this contact that
                        ' still has no ContactedVia, whatever its Status.
                        ExecSQLNonQuery(strSQL, 240, False)
                        'Add to Role Tag of person missing
                        If Len(strNoTag) > 0 Then
                            'INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy)
                            strSQL = "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) " & _
                                     "SELECT CI.RoleID, " & SQLQuotes2(strNoTag, DBType.DBStringN) & ", ISNULL(C.ContactPerson,1) FROM tblCtcContact C " & _
                                                 "INNER JOIN tblCtcContactInfo CI ON C.ContactID = CI.ContactID AND CI.RoleID IS NOT NULL AND CI.ContactedVia IS NULL " & _
                                                 "AND CI.RoleID NOT IN (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(strNoTag, DBType.DBStringN) & ")" & _
                                     " AND C.ContactID = " & draraVelID
                            ' Tags each such role with the medium's no-detail tag, skipping roles
                            ' already tagged; CreatedBy is the header's ContactPerson, or 1 when
                            ' that is NULL.
                            ExecSQLNonQuery(strSQL, 240, False)
                        End If
                        ' With the 10/6/3 example, the report says that 3 rows lack 1st degree
                        ' details and 1 lacks valid details.
                        strError = strError & "- " & (lCountStatusF - lCountUpdated1 - lCountUpdated2A) & " record(s) do not have a valid " & strMedium & " Contact Details.<br>"
                    End If
                    ' The heading is prepended last so that it sits above whichever lines were
                    ' added.
                    strError = "Status Report:<br>" & strError
                End If

            Else
                ' Reached when the medium is not EMAIL, CRYSTAL, SMS or FAX, so no pass was
                ' attempted.
                strError = "Status Report:<br> Unknown error to update"
            End If
        End If

    End Sub

    ''' <summary>
    ''' Resolves ContactedVia for a single recipient row with the same three passes as
    ''' _UpdateContactViaCID. It does not require Status F first and does not change Status on
    ''' success. It returns the affected-row count of the last pass that ran.
    ''' </summary>
    Private Function _UpdateContactViaCIID(ByVal draraVelInfoID As Integer, ByVal strMedium As String, ByRef strError As String) As Integer
        'Return: Return how many records were updated

        _UpdateContactViaCIID = 0

        Dim strMedVia As String = ""
        Dim strNoTag As String = ""
        Select Case UCase(strMedium)
            Case "EMAIL", "CRYSTAL"
                strMedVia = "ISNULL(tblCtcRoles.Email1, tblCtcRoles.Email2)"
                strNoTag = NoEmailTag
            Case "SMS"
                strMedVia = "tblCtcRoles.Mobile"
                strNoTag = NoMobileTag
            Case "FAX"
                strMedVia = "tblCtcRoles.Fax"
                strNoTag = NoFaxTag
        End Select

        If Len(strMedVia) > 0 Then
            'Try to update those with 1st degree via
            Dim strSQL As String = "UPDATE tblCtcContactInfo " & _
                                   "SET ContactedVia = " & strMedVia & " " & _
                                   "FROM tblCtcContactInfo " & _
                                   "INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID = tblCtcRoles.RoleID " & _
                                   "WHERE (LEN(ISNULL(" & strMedVia & ",'')) > 0) AND ContactInfoID = " & draraVelInfoID
            ' First pass: the recipient role's own detail; a count of 1 means the row is resolved,
            ' and 0 moves on to the next pass.
            _UpdateContactViaCIID = ExecSQLNonQuery(strSQL, 240, False)

            If _UpdateContactViaCIID = 0 Then
                'Try to update those with 2nd degree via
                strSQL = "UPDATE tblCtcContactInfo " & _
                             "SET ContactedVia = " & strMedVia & ", Remarks = SUBSTRING(ISNULL(Remarks,'') + 'Do not have 1st degree " & strMedium & " Contact Details.',1,255) " & _
                             "FROM tblCtcRoles " & _
                             "INNER JOIN " & _
                             "(SELECT TOP 100 PERCENT tblCtcContactInfo.ContactID, tblCtcContactInfo.ContactInfoID, MIN(tblCtcRoles.RoleID) AS NewRoleID " & _
                             "FROM tblCtcContactInfo " & _
                             "INNER JOIN tblCtcRoles ON tblCtcContactInfo.RoleID <> tblCtcRoles.RoleID " & _
                             "INNER JOIN tblCtcRoles tblCtcRoles_1 ON tblCtcContactInfo.RoleID = tblCtcRoles_1.RoleID AND tblCtcRoles.PersonID = tblCtcRoles_1.PersonID " & _
                             "WHERE (LEN(ISNULL(" & strMedVia & ",'')) > 0) AND (tblCtcContactInfo.ContactedVia IS NULL) " & _
                             "GROUP BY tblCtcContactInfo.ContactInfoID, tblCtcContactInfo.ContactID " & _
                             "ORDER BY tblCtcContactInfo.ContactInfoID) Argh ON tblCtcRoles.RoleID = Argh.NewRoleID " & _
                             "INNER JOIN tblCtcContactInfo ON Argh.ContactInfoID = tblCtcContactInfo.ContactInfoID " & _
                             "WHERE tblCtcContactInfo.ContactInfoID = " & draraVelInfoID
                ' Second pass: the lowest RoleID among the other roles of the same person with a
                ' non-empty detail. Its subquery considers every recipient row with no via, and
                ' the outer WHERE narrows it to this one.
                _UpdateContactViaCIID = ExecSQLNonQuery(strSQL, 240, False)

                If _UpdateContactViaCIID = 0 Then

                    'Mark as has no via
                    strSQL = "UPDATE tblCtcContactInfo " & _
                             "SET Status = 'F', Remarks = SUBSTRING(ISNULL(Remarks,'') + 'Do not have a valid " & strMedium & " Contact Details.',1,255) " & _
                             "WHERE ContactedVia IS NULL AND ContactInfoID = " & draraVelInfoID
                    ' Last pass: marks the row F and adds a remark. The function then returns this
                    ' count, so a result of 1 does not by itself mean a via was found.
                    _UpdateContactViaCIID = ExecSQLNonQuery(strSQL, 240, False)

                    'Add to Role Tag of person missing
                    If Len(strNoTag) > 0 Then
                        'INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy)
                        strSQL = "INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) " & _
                                 "SELECT CI.RoleID, " & SQLQuotes2(strNoTag, DBType.DBStringN) & ", ISNULL(C.ContactPerson,1) FROM tblCtcContact C " & _
                                             "INNER JOIN tblCtcContactInfo CI ON C.ContactID = CI.ContactID AND CI.RoleID IS NOT NULL AND CI.ContactedVia IS NULL " & _
                                             "AND CI.RoleID NOT IN (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(strNoTag, DBType.DBStringN) & ")" & _
                                 " AND CI.ContactInfoID = " & draraVelInfoID
                        ' Tags the recipient's role with the medium's no-detail tag unless it
                        ' already has that tag; CreatedBy is the header's ContactPerson, or 1 when
                        ' that is NULL.
                        ExecSQLNonQuery(strSQL, 240, False)
                    End If
                End If
            End If

        Else
            ' Unsupported mediums update nothing and leave the result at 0, and the note is
            ' appended to strError instead of replacing it.
            strError = strError & strMedium & " Medium not supported for auto update.<br>"
        End If

    End Function


    ' 45 - All
    Private Function _UpdateSingleContact(ByVal ContactInfoID As Integer, _
                                          ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String, ByVal FromAddress As String, _
                                          ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String, _
                                          ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, ByVal ContactedVia As String, _
                                          ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, _
                                          ByRef strError As String) As Integer
        Dim lResult As Integer
        Dim draraVelID As Integer
        ' The header ID is derived from the recipient row: GetNextNo2 is asked about ContactID on
        ' the row with this ContactInfoID, and one is subtracted from its answer.
        draraVelID = GetNextNo2("ContactID", "tblCtcContactInfo", "WHERE ContactInfoID = " & ContactInfoID) - 1
        ' Both tables are updated, the header first since arguments are evaluated left to right,
        ' and both calls share strError. Math.Max returns the larger row count, so header 1 and
        ' recipient 0 give 1, and 0 means neither update touched a row. RecCount is passed as the
        ' text "1".
        lResult = Math.Max(_UpdateContact(draraVelID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, "1" _
                                 , Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError), _
                  _UpdateContactInfo(ContactInfoID, RoleID, ContactDate, Status, ContactedVia, Remarks, strError))
        Return lResult
    End Function

    ''' <summary>
    ''' Same as the overload above, except that the recipient's ContactedVia is passed as Nothing
    ''' and may then be derived from Medium.
    ''' </summary>
    Private Function _UpdateSingleContact(ByVal ContactInfoID As Integer, _
                                          ByVal ContactPersonLoginID As String, ByVal RoleTag As String, ByVal FilterCond As String, ByVal FilterRoleTag As String, ByVal TargetDate As String, ByVal FromAddress As String, _
                                          ByVal Subject As String, ByVal Message As String, ByVal Medium As String, ByVal URL As String, ByVal Misc As String, ByVal Direction As String, ByVal BCCAddress As String, _
                                          ByVal RoleID As String, ByVal ContactDate As String, ByVal Status As String, ByVal Remarks As String, ByVal defaultContactVia As Boolean, _
                                           ByVal Amount As String, ByVal InfoID As String, ByVal FileID As String, ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, _
                                          ByRef strError As String) As Integer
        Dim lResult As Integer
        Dim draraVelID As Integer
        draraVelID = GetNextNo2("ContactID", "tblCtcContactInfo", "WHERE ContactInfoID = " & ContactInfoID) - 1
        lResult = Math.Max(_UpdateContact(draraVelID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, Medium, URL, Misc, Direction, BCCAddress, "1" _
                                 , Amount, InfoID, FileID, OContactID, strProjectID, Status, TemplateID, strError), _
                  _UpdateContactInfo(ContactInfoID, RoleID, ContactDate, Status, Nothing, Remarks, strError))

        If defaultContactVia Then
            ' The count from UpdateContactViaCIID2 joins the Math.Max, so a non-zero count from
            ' that call alone is enough for a non-zero result; this call is given no strError.
            lResult = Math.Max(lResult, UpdateContactViaCIID2(ContactInfoID, Medium))
        End If

        Return lResult
    End Function

End Module

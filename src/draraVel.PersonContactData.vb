' Creates and updates contact rows in tblCtcPersons and tblCtcTempPersons by building SQL text,
' then keeps related state in step after a successful insert: cached role entries keyed by login
' and by person are dropped, and security is created for the new PersonID from a template. Each
' create function returns the new identity, or 0 on failure, and appends any message to the
' caller's strError, so callers chain them and test for a positive ID. The role contact functions
' run a person insert and then a role contact insert through iCtcEntity, and return one of the two
' IDs. The update function writes only the columns whose arguments are not Nothing, and copies a
' changed display name to the login user. The create functions and _EnsureCurrentPersonRoleContact
' need a live HttpContext for its Cache and Session.
Imports System.Web
Imports iCore

Partial Public Module draraVel

#Region "Contact Management"

#Region "Person Contact Functions"
    ' Create New Person as a Contact and grant Security to the Person
    Private Function _CreatePersonContact(ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, _
                           ByVal TemplateID As String, ByRef strError As String, _
                           Optional ByVal OtherName As String = Nothing, Optional ByVal EntityKey As String = Nothing, Optional ByVal EntityKeyType As String = Nothing) As Integer
        ' The INSERT and SELECT SCOPE_IDENTITY() run as one batch, so the identity generated by
        ' this insert comes back as the scalar result. NZInt maps a NULL or missing result to 0,
        ' which the check below treats as failure.
        Dim PersonID As Integer
        ' OtherName, EntityKey and EntityKeyType add both their column name and their value only
        ' when not Nothing, each with its own trailing comma, so the column list and the VALUES
        ' list stay aligned; when omitted, the column gets the table's default. Suffix is tested
        ' with = Nothing, which in VB is also true for an empty string, so an empty Suffix writes
        ' NULL while other empty fields go to SQLQuotes2. Birthday parts go in unquoted only when
        ' IsNumeric accepts them: "07" gives 07 and "July" gives NULL. A LoginID that is not
        ' positive becomes NULL, and EntityType 'I' marks a person.
        PersonID = NZInt(ExecSQLScalar("INSERT INTO tblCtcPersons (Title, FirstName, MiddleName, LastName, Suffix, DisplayName," _
                & IIf(OtherName Is Nothing, "", "OtherName,") _
                & IIf(EntityKey Is Nothing, "", "EntityKey,") _
                & IIf(EntityKeyType Is Nothing, "", "EntityKeyType,") _
                & " Remarks, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy, EntityType)" _
                & " VALUES(" _
                & IIf(Title Is Nothing, "NULL", SQLQuotes2(Trim(Title), DBType.DBStringN)) & ", " _
                & IIf(FirstName Is Nothing, "NULL", SQLQuotes2(Trim(FirstName), DBType.DBStringN)) & ", " _
                & IIf(MiddleName Is Nothing, "NULL", SQLQuotes2(Trim(MiddleName), DBType.DBStringN)) & ", " _
                & IIf(LastName Is Nothing, "NULL", SQLQuotes2(Trim(LastName), DBType.DBStringN)) & ", " _
                & IIf(Suffix = Nothing, "NULL", SQLQuotes2(Trim(Suffix), DBType.DBStringN)) & ", " _
                & IIf(DisplayName Is Nothing, "NULL", SQLQuotes2(Trim(DisplayName), DBType.DBStringN)) & ", " _
                & IIf(OtherName Is Nothing, "", SQLQuotes2(Trim(OtherName), DBType.DBStringN) & ", ") _
                & IIf(EntityKey Is Nothing, "", SQLQuotes2(Trim(EntityKey), DBType.DBStringN) & ", ") _
                & IIf(EntityKeyType Is Nothing, "", SQLQuotes2(Trim(EntityKeyType), DBType.DBStringN) & ", ") _
                & IIf(Remarks Is Nothing, "NULL", SQLQuotes2(Trim(Remarks), DBType.DBStringN)) & ", " _
                & IIf(Sex Is Nothing, "NULL", SQLQuotes2(Sex, DBType.DBStringN)) & ", " _
                & IIf(IsNumeric(BirthdayDD), BirthdayDD, "NULL") & ", " _
                & IIf(IsNumeric(BirthdayMM), BirthdayMM, "NULL") & ", " _
                & IIf(IsNumeric(BirthdayYY), BirthdayYY, "NULL") & ", " _
                & IIf(NZInt(LoginID, 0) > 0, NZInt(LoginID, 0), "NULL") & ", " _
                & IGWebAppSecure.Main.GetCurrentLoginID() & ", 'I'" _
                & "); SELECT SCOPE_IDENTITY() as PersonID;", 240, False, ""), 0)

        ' Cache clearing and security creation happen only for a non-zero PersonID. On failure the
        ' message is appended, so earlier text in strError is kept.
        If PersonID = 0 Then
            strError &= "Error inserting new records into tblCtcPersons."
        Else
            ' Clear User Role Cache for LoginID of Person
            If NZInt(LoginID, 0) > 0 AndAlso HttpContext.Current.Cache("RolecipientString" & LoginID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientString" & LoginID)
            End If
            ' The login key above is built from the LoginID string as passed, while this key uses
            ' the new PersonID. Each entry is checked before Remove, so a missing entry is
            ' skipped.
            If HttpContext.Current.Cache("RolecipientStringP" & PersonID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientStringP" & PersonID)
            End If
            ' Runs only after the row exists, because it needs the new PersonID. Its errors are
            ' appended to the same strError, but PersonID is returned either way, so the return
            ' value does not show how this call went.
            CreatePersonSecurity(PersonID, TemplateID, strError)
        End If
        Return PersonID
    End Function

    ' Create New Organisation as a Contact
    Private Function _CreateOrganisationContact(ByVal Organisation As String, ByVal LoginID As String,
                           ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim PersonID As Integer
        ' Organisations get only DisplayName, LoginID, CreatedBy and EntityType 'O', and the other
        ' person columns are left to their defaults. The rest follows the same steps as
        ' _CreatePersonContact, including cache clearing and security creation.
        PersonID = NZInt(ExecSQLScalar _
            ("INSERT INTO tblCtcPersons (DisplayName, LoginID, CreatedBy, EntityType)" _
                & " VALUES(" _
                & IIf(Organisation Is Nothing, "NULL", SQLQuotes2(Trim(Organisation), DBType.DBStringN)) & ", " _
                & IIf(NZInt(LoginID, 0) > 0, NZInt(LoginID, 0), "NULL") & ", " _
                & IGWebAppSecure.Main.GetCurrentLoginID() & ", 'O'" _
                & "); SELECT SCOPE_IDENTITY() as PersonID;", 240, False, ""), 0)

        If PersonID = 0 Then
            strError &= "Error inserting new records into tblCtcPersons (2)."
        Else
            ' Clear User Role Cache for LoginID of Person
            If NZInt(LoginID, 0) > 0 AndAlso HttpContext.Current.Cache("RolecipientString" & LoginID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientString" & LoginID)
            End If
            If HttpContext.Current.Cache("RolecipientStringP" & PersonID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientStringP" & PersonID)
            End If
            CreatePersonSecurity(PersonID, TemplateID, strError)
        End If
        Return PersonID
    End Function

    ' Create New Person as a Temporary Contact
    Private Function _CreatePersonTempContact(ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim PersonID As Integer
        ' Uses the same field rules as _CreatePersonContact, but the row goes to
        ' tblCtcTempPersons, with no EntityType and no optional name or key columns. Security
        ' comes from CreatePersonTempSecurity instead.
        PersonID = NZInt(ExecSQLScalar("INSERT INTO tblCtcTempPersons (Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Remarks, Sex, BirthdayDD, BirthdayMM, BirthdayYY, LoginID, CreatedBy)" _
                & " VALUES(" _
                & IIf(Title Is Nothing, "NULL", SQLQuotes2(Trim(Title), DBType.DBStringN)) & ", " _
                & IIf(FirstName Is Nothing, "NULL", SQLQuotes2(Trim(FirstName), DBType.DBStringN)) & ", " _
                & IIf(MiddleName Is Nothing, "NULL", SQLQuotes2(Trim(MiddleName), DBType.DBStringN)) & ", " _
                & IIf(LastName Is Nothing, "NULL", SQLQuotes2(Trim(LastName), DBType.DBStringN)) & ", " _
                & IIf(Suffix = Nothing, "NULL", SQLQuotes2(Trim(Suffix), DBType.DBStringN)) & ", " _
                & IIf(DisplayName Is Nothing, "NULL", SQLQuotes2(Trim(DisplayName), DBType.DBStringN)) & ", " _
                & IIf(Remarks Is Nothing, "NULL", SQLQuotes2(Trim(Remarks), DBType.DBStringN)) & ", " _
                & IIf(Sex Is Nothing, "NULL", SQLQuotes2(Sex, DBType.DBStringN)) & ", " _
                & IIf(IsNumeric(BirthdayDD), BirthdayDD, "NULL") & ", " _
                & IIf(IsNumeric(BirthdayMM), BirthdayMM, "NULL") & ", " _
                & IIf(IsNumeric(BirthdayYY), BirthdayYY, "NULL") & ", " _
                & IIf(NZInt(LoginID, 0) > 0, NZInt(LoginID, 0), "NULL") & ", " _
                & IGWebAppSecure.Main.GetCurrentLoginID() & "); SELECT SCOPE_IDENTITY() as PersonID;", 240, False, ""), 0)

        If PersonID = 0 Then
            strError &= "Error inserting new records into tblCtcPersons."
        Else
            ' Clear User Role Cache for LoginID of Person
            If NZInt(LoginID, 0) > 0 AndAlso HttpContext.Current.Cache("RolecipientString" & LoginID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientString" & LoginID)
            End If
            If HttpContext.Current.Cache("RolecipientStringP" & PersonID) IsNot Nothing Then
                HttpContext.Current.Cache.Remove("RolecipientStringP" & PersonID)
            End If
            CreatePersonTempSecurity(PersonID, TemplateID, strError)
        End If
        Return PersonID
    End Function

    Private Function _UpdatePersonContact(ByVal PersonID As Integer, ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, _
                          ByVal TemplateID As String, ByRef strError As String, _
                          Optional ByVal OtherName As String = Nothing, Optional ByVal EntityKey As String = Nothing, Optional ByVal EntityKeyType As String = Nothing) As Integer
        _UpdatePersonContact = 0
        ' Any runtime error raised below jumps to Err_Handle, which returns 0.
        On Error GoTo Err_Handle
        Dim strSQL As String
        Dim LID As Int32

        ' Each text argument has three meanings: Nothing leaves the column untouched, an empty
        ' string sets it to NULL, and any other text is quoted with SQLQuotes2. Birthday parts and
        ' LoginID are written unquoted when numeric and as NULL otherwise. Every fragment starts
        ' with ", " so fragments join without tracking which column comes first. Unlike the
        ' inserts, these values are not trimmed.
        strSQL = IIf(Title Is Nothing, "", ", Title = " & IIf(Title = "", "NULL", SQLQuotes2(Title, DBType.DBStringN))) _
            & IIf(FirstName Is Nothing, "", ", FirstName = " & IIf(FirstName = "", "NULL", SQLQuotes2(FirstName, DBType.DBStringN))) _
            & IIf(MiddleName Is Nothing, "", ", MiddleName = " & IIf(MiddleName = "", "NULL", SQLQuotes2(MiddleName, DBType.DBStringN))) _
            & IIf(LastName Is Nothing, "", ", LastName = " & IIf(LastName = "", "NULL", SQLQuotes2(LastName, DBType.DBStringN))) _
            & IIf(Suffix Is Nothing, "", ", Suffix = " & IIf(Suffix = "", "NULL", SQLQuotes2(Suffix, DBType.DBStringN))) _
            & IIf(DisplayName Is Nothing, "", ", DisplayName = " & IIf(DisplayName = "", "NULL", SQLQuotes2(DisplayName, DBType.DBStringN))) _
            & IIf(OtherName Is Nothing, "", ", OtherName = " & IIf(OtherName = "", "NULL", SQLQuotes2(OtherName, DBType.DBStringN))) _
            & IIf(EntityKey Is Nothing, "", ", EntityKey = " & IIf(EntityKey = "", "NULL", SQLQuotes2(EntityKey, DBType.DBStringN))) _
            & IIf(EntityKeyType Is Nothing, "", ", EntityKeyType = " & IIf(EntityKeyType = "", "NULL", SQLQuotes2(EntityKeyType, DBType.DBStringN))) _
            & IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", SQLQuotes2(Remarks, DBType.DBStringN))) _
            & IIf(Sex Is Nothing, "", ", Sex = " & IIf(Sex = "", "NULL", SQLQuotes2(Sex, DBType.DBStringN))) _
            & IIf(BirthdayDD Is Nothing, "", ", BirthdayDD = " & IIf(IsNumeric(BirthdayDD), BirthdayDD, "NULL")) _
            & IIf(BirthdayMM Is Nothing, "", ", BirthdayMM = " & IIf(IsNumeric(BirthdayMM), BirthdayMM, "NULL")) _
            & IIf(BirthdayYY Is Nothing, "", ", BirthdayYY = " & IIf(IsNumeric(BirthdayYY), BirthdayYY, "NULL")) _
            & IIf(LoginID Is Nothing, "", ", LoginID = " & IIf(IsNumeric(LoginID), LoginID, "NULL"))

        ' A length of zero means every argument was Nothing, so no UPDATE is sent and 0 is
        ' returned. Mid from position 3 drops the leading comma and space: ", FirstName = X,
        ' LastName = NULL" becomes "FirstName = X, LastName = NULL". ModifiedBy and ModifiedDate
        ' are appended on every update that runs.
        If Len(strSQL) > 2 Then
            'Execute the Update Command
            _UpdatePersonContact = ExecSQLNonQuery("UPDATE tblCtcPersons SET " _
                & Mid(strSQL, 3) _
                & ", ModifiedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & ", ModifiedDate = GETDATE()" _
                & " WHERE PersonID = " & PersonID, 240, False, "")

            ' Update DisplayName in User if updated
            If _UpdatePersonContact > 0 And DisplayName IsNot Nothing Then
                ' The display name is copied to the login user only after a positive update
                ' result. A numeric LoginID argument is used directly; otherwise, including when
                ' it is Nothing, the login is looked up from the person with GetLoginID.
                If IsNumeric(LoginID) Then
                    LID = NZInt(LoginID, 0)
                Else
                    LID = GetLoginID(PersonID)
                End If
                ' A LoginID of "0", or a person with no login found, leaves LID at zero or below,
                ' so no user is updated.
                If LID > 0 Then
                    IGWebAppSecure.Main.UpdateUser(LID, DisplayName, Nothing, Nothing)
                End If
            End If
        End If

        Exit Function
' Reached only through On Error. It discards any partial result and appends to strError; if the
' error came from UpdateUser, the UPDATE has already run.
Err_Handle:
        _UpdatePersonContact = 0
        strError &= "Error updating records into tblCtcPersons."
        Exit Function
    End Function

    ''' <summary>
    ''' Returns the EntityType code written at creation ('I' for persons or 'O' for organisations,
    ''' as set in this module), or an empty string when no row matches or the value is NULL.
    ''' </summary>
    Public Function GetEntityType(ByVal PID As Integer) As String
        Return NZStr(ExecSQLScalar("SELECT EntityType FROM tblCtcPersons WHERE PersonID=" & PID, 240, False, ""), "")
    End Function

    ''' <summary>
    ''' Passes the key, quoted by SQLQuotes2, to the database function fnCtc_CheckSGID and returns
    ''' its result, with NULL turned into an empty string.
    ''' </summary>
    Public Function GetEntityKeyType(ByVal EntityKey As String) As String
        Return NZStr(ExecSQLScalar("SELECT [dbo].[fnCtc_CheckSGID](" & SQLQuotes2(EntityKey, DBType.DBStringN) & ")", 240, False, ""), "")
    End Function

    Private Function _EnsureCurrentPersonRoleContact(ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim PersonID As Integer = GetCurrentPersonID()
        ' A PersonID of 0 or less means the current login has no contact yet. One is created from
        ' the current user's display name and login ID, asking for the PersonID rather than the
        ' role contact ID.
        If PersonID <= 0 Then
            PersonID = _CreatePersonRoleContact(Nothing, Nothing, Nothing, Nothing, Nothing, IGWebAppSecure.Main.GetCurrentDispName(), Nothing, Nothing, Nothing, Nothing, Nothing, IGWebAppSecure.Main.GetCurrentLoginID(), TemplateID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strError, PersonRoleContactReturn.PersonID)
            ' The result is stored in Session even when creation failed and returned 0, so callers
            ' still need to check for a positive value.
            HttpContext.Current.Session("CurPersonID") = PersonID
        End If
        Return PersonID
    End Function

    Private Function _CreatePersonRoleContact(ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, _
                                       ByVal TemplateID As String, ByVal Address As String,
                                       ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, _
                                       ByRef strError As String, ByVal prcr As PersonRoleContactReturn) As Integer
        ' Both inserts are attempted in order, the role contact after the person so that it can
        ' take the new PRCID, and failures from either are appended to strError.
        Dim PRCID, RCID As Integer

        ' Create New Person Contact and Role Contact, return PRCID or RCID to indicate Success
        PRCID = _CreatePersonContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError)
        ' Address fills the single address slot, and the five address part slots are Nothing;
        ' _CreatePersonRoleContact2 does the reverse.
        RCID = iCtcEntity._CreateRoleContact(PRCID, "", Nothing, Nothing, Nothing, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        ' The result is non-zero only when both IDs are positive, and prcr picks which one is
        ' returned. Otherwise execution reaches End Function without a Return, so the function
        ' yields its default of 0.
        If PRCID > 0 And RCID > 0 Then Return IIf(prcr = PersonRoleContactReturn.PersonID, PRCID, RCID)
    End Function

    Private Function _CreatePersonRoleContact2(ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, _
                                       ByVal TemplateID As String, ByVal AddrP1 As String, ByVal AddrP2 As String,
                                       ByVal AddrP3 As String, ByVal AddrP4 As String, ByVal AddrP5 As String, ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, _
                                       ByRef strError As String, ByVal prcr As PersonRoleContactReturn) As Integer
        Dim PRCID, RCID As Integer

        ' Create New Person Contact and Role Contact, return PRCID or RCID to indicate Success
        PRCID = _CreatePersonContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError)
        ' Differs from _CreatePersonRoleContact only in the address: the single address slot is
        ' Nothing, and AddrP1 to AddrP5 fill the five part slots.
        RCID = iCtcEntity._CreateRoleContact(PRCID, "", Nothing, Nothing, Nothing, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        ' Same outcome rule: with PRCID 12 and RCID 30, a prcr of PersonID returns 12 and any
        ' other prcr value returns 30, while a zero on either side returns 0.
        If PRCID > 0 And RCID > 0 Then Return IIf(prcr = PersonRoleContactReturn.PersonID, PRCID, RCID)
    End Function
#End Region

#End Region

End Module

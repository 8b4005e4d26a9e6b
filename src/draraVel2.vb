' Creates and updates contact records (people, organisations and the roles attached to them) by
' building SQL text and running it through the shared ExecSQL helpers. Each public method
' optionally runs a permission check and then hands its arguments, by position, to a private
' method that does the database work. Create methods run a stored procedure and read the new ID
' back as a scalar, while update methods build an UPDATE that touches only the columns whose
' argument was supplied. Every path reports failure by appending text to the caller's ByRef
' strError and returning 0, so callers should treat 0 as failure and read strError for the reason.
Imports System.Reflection
Imports System.Web.HttpContext
Module draraVel2
    ''' <summary>
    ''' Asks the database function dbo.fnCtc_CanAccessPersonID, passing login, entity, then
    ''' permission; concatenating the Permission enum yields its numeric value. NZBool with False as
    ''' the fallback means a null scalar counts as no permission.
    ''' </summary>
    Public Function HaveEntityPermission(EntityID As Integer, PermissionType As Permission, LoginID As Integer) As Boolean
        'Get the info from the database
        Return NZBool(ExecSQLScalar("SELECT dbo.fnCtc_CanAccessPersonID(" & LoginID & "," & EntityID & ", " & PermissionType & " )"), False)
    End Function
#Region "Create Methods"
    Private Function _CreatePersonEntity(ByVal EntityKey As String, _
            ByVal Title As String, _
            ByVal FirstName As String, _
            ByVal MiddleName As String, _
            ByVal LastName As String, _
            ByVal OtherName As String, _
            ByVal Suffix As String, _
            ByVal DisplayName As String, _
            ByVal Sex As String, _
            ByVal BirthdayDD As Integer, _
            ByVal BirthdayMM As Integer, _
            ByVal BirthdayYY As Integer, _
            ByVal Remarks As String, _
            ByVal Createdby As Integer, _
            ByVal LoginID As String, _
            ByRef strError As String) As Integer

        Dim strSQL As String
        ' The arguments follow the procedure's parameter order by position, so they must be kept
        ' in step with it. LoginID arrives as a string: for "15" the IIf yields 15, and any value
        ' that NZInt does not turn into a positive number sends the literal NULL. IIf evaluates
        ' both branches, so NZInt runs on LoginID either way.
        strSQL = "DECLARE @PersonID INT; EXECUTE dbo.spCtc_CreatePersonEntity " & SQLQuotes2(EntityKey, DBType.DBStringN) & "," & _
                SQLQuotes2(Title, DBType.DBStringN) & "," & _
                SQLQuotes2(FirstName, DBType.DBStringN) & "," & _
                SQLQuotes2(MiddleName, DBType.DBStringN) & "," & _
                SQLQuotes2(LastName, DBType.DBStringN) & "," & _
                SQLQuotes2(OtherName, DBType.DBStringN) & "," & _
                SQLQuotes2(Suffix, DBType.DBStringN) & "," & _
                SQLQuotes2(DisplayName, DBType.DBStringN) & "," & _
                SQLQuotes2(Sex, DBType.DBStringN) & "," & _
                NZInt(BirthdayDD, 0) & ", " & _
                NZInt(BirthdayMM, 0) & "," & _
                NZInt(BirthdayYY, 0) & "," & _
                SQLQuotes2(Remarks, DBType.DBStringN) & "," & _
                NZInt(Createdby, 0) & "," & _
                 IIf(NZInt(LoginID, 0) > 0, NZInt(LoginID, 0), "NULL") & ", @EntityID=@PersonID OUTPUT; SELECT @PersonID as PersonID;"


        ' A null or non-numeric scalar becomes 0 here and is handled as a failed insert below.
        Dim FunctionReturn As Integer = NZInt(ExecSQLScalar(strSQL), 0)

        If FunctionReturn > 0 Then
            Return FunctionReturn
        Else
            ' The function has no Return on this path, so VB returns the Integer default of 0
            ' after the message is appended.
            strError &= "Error inserting new records into tblCtcPersons."
        End If

    End Function


    Private Function _CreateOrganisationEntity(ByVal EntityKey As String, _
                                        ByVal DisplayName As String, _
                                        ByVal Remarks As String, _
                                        ByVal CreatedBy As Integer, _
                                        ByRef strError As String) As Integer

        Dim strSQL As String
        strSQL = "DECLARE @PersonID INT; EXECUTE dbo.spCtc_CreateOrganisationEntity " &
                SQLQuotes2(EntityKey, DBType.DBStringN) & "," &
                SQLQuotes2(DisplayName, DBType.DBStringN) & "," &
                SQLQuotes2(Remarks, DBType.DBStringN) & "," &
                NZInt(CreatedBy, 0) & ", @EntityID=@PersonID OUTPUT; SELECT @PersonID as PersonID;"
        ' A positive value is the new entity's ID. Anything else falls to the Else branch and the
        ' function ends returning 0.
        Dim FunctionReturn As Integer = NZInt(ExecSQLScalar(strSQL), 0)

        If FunctionReturn > 0 Then
            Return FunctionReturn
        Else
            strError &= "Error inserting new records into tblCtcPersons."
        End If

    End Function

    Private Function _CreateRoleEntity(ByVal EntityID As Integer,
            ByVal Organisation As String,
            ByVal Designation As String,
            ByVal Department As String,
            ByVal Address As String,
            ByVal City As String,
            ByVal State As String,
            ByVal Country As String,
            ByVal PostalCode As String,
            ByVal Tel1 As String,
            ByVal Tel2 As String,
            ByVal Fax As String,
            ByVal Mobile As String,
            ByVal Email1 As String,
            ByVal Email2 As String,
            ByVal Website1 As String,
            ByVal Website2 As String,
            ByVal InfoID As Integer,
            ByVal AddrP1 As String,
            ByVal AddrP2 As String,
            ByVal AddrP3 As String,
            ByVal AddrP4 As String,
            ByVal AddrP5 As String,
            ByVal OrgType As String,
            ByVal Createdby As Integer,
            ByRef StrError As String) As Integer

        Dim strSQL As String
        ' The SQL argument order must stay aligned with dbo.spCtc_CreateRoleEntity, and the
        ' numeric values go in unquoted through NZInt.
        strSQL = "DECLARE @CRoleID Int; EXEC dbo.spCtc_CreateRoleEntity " &
                NZInt(EntityID, 0) & "," &
                SQLQuotes2(Organisation, DBType.DBStringN) & "," &
                SQLQuotes2(Designation, DBType.DBStringN) & "," &
                SQLQuotes2(Department, DBType.DBStringN) & "," &
                SQLQuotes2(Address, DBType.DBStringN) & "," &
                SQLQuotes2(City, DBType.DBStringN) & "," &
                SQLQuotes2(State, DBType.DBStringN) & "," &
                SQLQuotes2(Country, DBType.DBStringN) & "," &
                SQLQuotes2(PostalCode, DBType.DBStringN) & "," &
                SQLQuotes2(Tel1, DBType.DBStringN) & "," &
                SQLQuotes2(Tel2, DBType.DBStringN) & "," &
                SQLQuotes2(Fax, DBType.DBStringN) & "," &
                SQLQuotes2(Mobile, DBType.DBStringN) & "," &
                SQLQuotes2(Email1, DBType.DBStringN) & "," &
                SQLQuotes2(Email2, DBType.DBStringN) & "," &
                SQLQuotes2(Website1, DBType.DBStringN) & "," &
                SQLQuotes2(Website2, DBType.DBStringN) & "," &
                NZInt(InfoID, 0) & "," &
                SQLQuotes2(AddrP1, DBType.DBStringN) & "," &
                SQLQuotes2(AddrP2, DBType.DBStringN) & "," &
                SQLQuotes2(AddrP3, DBType.DBStringN) & "," &
                SQLQuotes2(AddrP4, DBType.DBStringN) & "," &
                SQLQuotes2(AddrP5, DBType.DBStringN) & "," &
                SQLQuotes2(OrgType, DBType.DBStringN) & "," &
                NZInt(Createdby, 0) & ", @RoleID=@CRoleID OUTPUT; SELECT @CRoleID as RoleID;"
        ' As with the other creates, a positive scalar is the new ID, and 0 or a null result leads
        ' to the error branch and a return of 0.
        Dim FunctionReturn As Integer = NZInt(ExecSQLScalar(strSQL), 0)

        If FunctionReturn > 0 Then
            Return FunctionReturn
        Else
            StrError &= "Error inserting new records into tblCtcRoles."
        End If

    End Function
#End Region
#Region "Update Methods"
    ''' <summary>
    ''' Does a partial update with three states for each text argument. Nothing leaves the column
    ''' unchanged, "" writes NULL, and any other value is written in its SQLQuotes2 form. The
    ''' argument order differs from _CreatePersonEntity (Suffix and DisplayName come before
    ''' OtherName), so callers must pass by position against this signature.
    ''' </summary>
    Private Function _UpdatePersonEntity(ByVal EntityID As Integer, _
            ByVal EntityKey As String, _
            ByVal EntityKeyType As String, _
            ByVal Title As String, _
            ByVal FirstName As String, _
            ByVal MiddleName As String, _
            ByVal LastName As String, _
            ByVal Suffix As String, _
            ByVal DisplayName As String, _
            ByVal OtherName As String, _
            ByVal Sex As String, _
            ByVal BirthdayDD As String, _
            ByVal BirthdayMM As String, _
            ByVal BirthdayYY As String, _
            ByVal Remarks As String, _
            ByVal LoginID As String, _
            ByRef strError As String) As Integer

        Dim FunctionReturn As Integer = 0
        ' Any runtime error from this point jumps to UpdateError, which logs it and returns 0 in
        ' place of raising it.
        On Error GoTo UpdateError

        Dim strUpdate As String
        ' Every fragment starts with ", ", so the pieces can be joined in any combination.
        ' EntityKey uses If() rather than IIf because IIf evaluates all its arguments, and
        ' EntityKey.Contains would then fail on Nothing. A key containing "**" is left unchanged.
        ' EntityKeyType has no ""→NULL mapping. The birthday and LoginID strings are inserted as
        ' written when IsNumeric accepts them, and as NULL otherwise.
        strUpdate = IIf(Title Is Nothing, "", ", Title = " & IIf(Title = "", "NULL", SQLQuotes2(Title, DBType.DBStringN))) & _
            IIf(FirstName Is Nothing, "", ", FirstName = " & IIf(FirstName = "", "NULL", SQLQuotes2(FirstName, DBType.DBStringN))) & _
            IIf(MiddleName Is Nothing, "", ", MiddleName = " & IIf(MiddleName = "", "NULL", SQLQuotes2(MiddleName, DBType.DBStringN))) & _
            IIf(LastName Is Nothing, "", ", LastName = " & IIf(LastName = "", "NULL", SQLQuotes2(LastName, DBType.DBStringN))) & _
            IIf(Suffix Is Nothing, "", ", Suffix = " & IIf(Suffix = "", "NULL", SQLQuotes2(Suffix, DBType.DBStringN))) & _
            IIf(DisplayName Is Nothing, "", ", DisplayName = " & IIf(DisplayName = "", "NULL", SQLQuotes2(DisplayName, DBType.DBStringN))) & _
            IIf(OtherName Is Nothing, "", ", OtherName = " & IIf(OtherName = "", "NULL", SQLQuotes2(OtherName, DBType.DBStringN))) & _
            If(EntityKey Is Nothing, "", IIf(EntityKey.Contains("**"), "", ", EntityKey = " & SQLQuotes2(EntityKey, DBType.DBStringN))) & _
            IIf(EntityKeyType Is Nothing, "", ", EntityKeyType = " & SQLQuotes2(EntityKeyType, DBType.DBStringN)) & _
            IIf(Remarks Is Nothing, "", ", Remarks = " & IIf(Remarks = "", "NULL", SQLQuotes2(Remarks, DBType.DBStringN))) & _
            IIf(Sex Is Nothing, "", ", Sex = " & IIf(Sex = "", "NULL", SQLQuotes2(Sex, DBType.DBStringN))) & _
            IIf(BirthdayDD Is Nothing, "", ", BirthdayDD = " & IIf(IsNumeric(BirthdayDD), BirthdayDD, "NULL")) & _
            IIf(BirthdayMM Is Nothing, "", ", BirthdayMM = " & IIf(IsNumeric(BirthdayMM), BirthdayMM, "NULL")) & _
            IIf(BirthdayYY Is Nothing, "", ", BirthdayYY = " & IIf(IsNumeric(BirthdayYY), BirthdayYY, "NULL")) & _
            IIf(LoginID Is Nothing, "", ", LoginID = " & IIf(IsNumeric(LoginID), LoginID, "NULL"))

        ' Only runs if at least one fragment was built. Example: Title = "" and FirstName = "Ann"
        ' give ", Title = NULL, FirstName = …", and Mid(…, 3) drops the leading ", " so the
        ' statement begins with "SET Title = NULL".
        If Len(strUpdate) > 2 Then
            Dim strSQL As String
            ' ModifiedBy and ModifiedDate are set on every update, so they never need to come from
            ' the arguments.
            strSQL = "UPDATE tblCtcPersons SET " & Mid(strUpdate, 3) &
                    ", ModifiedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & ", ModifiedDate = GETDATE() WHERE PersonID = " & EntityID

            FunctionReturn = ExecSQLNonQuery(strSQL)
            ' When the display name changes, the linked user account is renamed as well. Both
            ' conditions are evaluated because And does not short-circuit.
            If FunctionReturn > 0 And DisplayName IsNot Nothing Then
                Dim tmpLoginID As Integer
                ' A numeric LoginID argument wins; otherwise the login is looked up from the
                ' person. A result of 0 or less means no linked user, so UpdateUser is skipped.
                If IsNumeric(LoginID) Then tmpLoginID = NZInt(LoginID, 0) Else tmpLoginID = GetLoginID(EntityID)
                If tmpLoginID > 0 Then IGWebAppSecure.Main.UpdateUser(tmpLoginID, DisplayName)
            End If
        End If
        ' Returning here keeps successful runs from falling into the error block below. The value
        ' is ExecSQLNonQuery's result, or 0 when nothing was supplied to update.
        Return FunctionReturn

' Reached only through On Error. It appends the message, logs it at ErrorNotify severity, and ends
' without a Return, so the function gives back 0.
UpdateError:
        FunctionReturn = 0
        strError &= "Error updating records into tblCtcPersons."
        ModuleLog("Update Person Entity :" & strError, SeverityLvl.ErrorNotify)
    End Function

    ''' <summary>
    ''' Uses the same Nothing / "" / value rules as _UpdatePersonEntity, applied to tblCtcRoles.
    ''' InfoID is a string here, so a non-numeric value writes NULL.
    ''' </summary>
    Private Function _UpdateRoleEntity(ByVal RoleID As Integer,
            ByVal OrgType As String,
            ByVal Organisation As String,
            ByVal Designation As String,
            ByVal Department As String,
            ByVal Address As String,
            ByVal AddrP1 As String,
            ByVal AddrP2 As String,
            ByVal AddrP3 As String,
            ByVal AddrP4 As String,
            ByVal AddrP5 As String,
            ByVal City As String,
            ByVal State As String,
            ByVal Country As String,
            ByVal PostalCode As String,
            ByVal Tel1 As String,
            ByVal Tel2 As String,
            ByVal Fax As String,
            ByVal Mobile As String,
            ByVal Email1 As String,
            ByVal Email2 As String,
            ByVal Website1 As String,
            ByVal Website2 As String,
            ByVal InfoID As String,
            ByRef strError As String) As Integer

        ' Errors jump to UpdateError. Unlike the person update, this path appends a message but
        ' does not log it.
        On Error GoTo UpdateError
        Dim strUpdate As String
        ' Each supplied column adds a ", Column = value" fragment, and Nothing adds nothing. For
        ' InfoID, "42" passes IsNumeric and is written as 42 through NZInt, while "abc" writes
        ' NULL.
        strUpdate = IIf(Organisation Is Nothing, "", ", Organisation = " & IIf(Organisation = "", "NULL", SQLQuotes2(Organisation, DBType.DBStringN))) &
            IIf(OrgType Is Nothing, "", ", OrgType = " & IIf(OrgType = "", "NULL", SQLQuotes2(OrgType, DBType.DBStringN))) &
            IIf(Designation Is Nothing, "", ", Designation = " & IIf(Designation = "", "NULL", SQLQuotes2(Designation, DBType.DBStringN))) &
            IIf(Department Is Nothing, "", ", Department = " & IIf(Department = "", "NULL", SQLQuotes2(Department, DBType.DBStringN))) &
            IIf(Address Is Nothing, "", ", Address = " & IIf(Address = "", "NULL", SQLQuotes2(Address, DBType.DBStringN))) &
            IIf(AddrP1 Is Nothing, "", ", AddrP1 = " & IIf(AddrP1 = "", "NULL", SQLQuotes2(AddrP1, DBType.DBStringN))) &
            IIf(AddrP2 Is Nothing, "", ", AddrP2 = " & IIf(AddrP2 = "", "NULL", SQLQuotes2(AddrP2, DBType.DBStringN))) &
            IIf(AddrP3 Is Nothing, "", ", AddrP3 = " & IIf(AddrP3 = "", "NULL", SQLQuotes2(AddrP3, DBType.DBStringN))) &
            IIf(AddrP4 Is Nothing, "", ", AddrP4 = " & IIf(AddrP4 = "", "NULL", SQLQuotes2(AddrP4, DBType.DBStringN))) &
            IIf(AddrP5 Is Nothing, "", ", AddrP5 = " & IIf(AddrP5 = "", "NULL", SQLQuotes2(AddrP5, DBType.DBStringN))) &
            IIf(City Is Nothing, "", ", City = " & IIf(City = "", "NULL", SQLQuotes2(City, DBType.DBStringN))) &
            IIf(State Is Nothing, "", ", State = " & IIf(State = "", "NULL", SQLQuotes2(State, DBType.DBStringN))) &
            IIf(Country Is Nothing, "", ", Country = " & IIf(Country = "", "NULL", SQLQuotes2(Country, DBType.DBStringN))) &
            IIf(PostalCode Is Nothing, "", ", PostalCode = " & IIf(PostalCode = "", "NULL", SQLQuotes2(PostalCode, DBType.DBStringN))) &
            IIf(Tel1 Is Nothing, "", ", Tel1 = " & IIf(Tel1 = "", "NULL", SQLQuotes2(Tel1, DBType.DBStringN))) &
            IIf(Tel2 Is Nothing, "", ", Tel2 = " & IIf(Tel2 = "", "NULL", SQLQuotes2(Tel2, DBType.DBStringN))) &
            IIf(Fax Is Nothing, "", ", Fax = " & IIf(Fax = "", "NULL", SQLQuotes2(Fax, DBType.DBStringN))) &
            IIf(Mobile Is Nothing, "", ", Mobile = " & IIf(Mobile = "", "NULL", SQLQuotes2(Mobile, DBType.DBStringN))) &
            IIf(Email1 Is Nothing, "", ", Email1 = " & IIf(Email1 = "", "NULL", SQLQuotes2(Email1, DBType.DBStringN))) &
            IIf(Email2 Is Nothing, "", ", Email2 = " & IIf(Email2 = "", "NULL", SQLQuotes2(Email2, DBType.DBStringN))) &
            IIf(Website1 Is Nothing, "", ", Website1 = " & IIf(Website1 = "", "NULL", SQLQuotes2(Website1, DBType.DBStringN))) &
            IIf(Website2 Is Nothing, "", ", Website2 = " & IIf(Website2 = "", "NULL", SQLQuotes2(Website2, DBType.DBStringN))) &
            IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL"))
        ' With no fragments built, no SQL is sent and 0 is returned, the same value a failure
        ' returns.
        If Len(strUpdate) > 2 Then
            Dim strSQL As String
            strSQL = "UPDATE tblCtcRoles SET " & Mid(strUpdate, 3) &
                        ", ModifiedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & ", ModifiedDate = GETDATE() WHERE RoleID = " & RoleID
            Return ExecSQLNonQuery(strSQL)
        Else
            Return 0
        End If
' Both Return statements above leave the function before this point, so it runs only after a
' runtime error.
UpdateError:
        strError &= "Error updating records into tblCtcRoles."
        Return 0
    End Function

#End Region

    ''' <summary>
    ''' Public entry for creating a person. Optional Integer arguments defaulting to Nothing arrive
    ''' as 0, so omitted birthday parts and Createdby are sent as 0. Because strError is an optional
    ''' ByRef, leaving it out sends messages to a temporary value, and they are lost.
    ''' </summary>
    Public Function CreatePersonEntity(ByVal EntityKey As String,
            Optional ByVal Title As String = Nothing,
            Optional ByVal FirstName As String = Nothing,
            Optional ByVal MiddleName As String = Nothing,
            Optional ByVal LastName As String = Nothing,
            Optional ByVal OtherName As String = Nothing,
            Optional ByVal Suffix As String = Nothing,
            Optional ByVal DisplayName As String = Nothing,
            Optional ByVal Sex As String = Nothing,
            Optional ByVal BirthdayDD As Integer = Nothing,
            Optional ByVal BirthdayMM As Integer = Nothing,
            Optional ByVal BirthdayYY As Integer = Nothing,
            Optional ByVal Remarks As String = Nothing,
            Optional ByVal Createdby As Integer = Nothing,
            Optional ByVal SecurityCheck As Boolean = True,
            Optional ByVal TemplateID As String = "Default",
            Optional ByRef strError As String = Nothing,
            Optional LoginID As String = Nothing) As Integer

        ' With SecurityCheck left True, creation needs Edit permission on the TemplateID template
        ' for the Person permission type. Passing False skips the check entirely.
        If SecurityCheck Then
            'Check Security
            If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
                'Supply Values
                Return _CreatePersonEntity(EntityKey, Title, FirstName, MiddleName, LastName, OtherName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, Createdby, LoginID, strError)
            Else
                ' The "<br>" suffix lets several appended messages show on separate lines when the
                ' text is written into a page. The function then ends and returns 0.
                strError &= "You do not have sufficient permission to create new record.<br>"
            End If
        Else
            'Supply Values
            Return _CreatePersonEntity(EntityKey, Title, FirstName, MiddleName, LastName, OtherName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, Createdby, LoginID, strError)
        End If
    End Function
    ''' <summary>
    ''' Uses the same template permission check as the person create, with PermissionType.Person,
    ''' before calling the private organisation create.
    ''' </summary>
    Public Function CreateOrganisationEntity(ByVal EntityKey As String,
                                             Optional ByVal DisplayName As String = Nothing,
                                             Optional ByVal Remarks As String = Nothing,
                                             Optional ByVal CreatedBy As Integer = Nothing,
                                             Optional ByVal SecurityCheck As Boolean = True,
                                             Optional ByVal TemplateID As String = "Default",
                                             Optional ByRef strError As String = Nothing) As Integer

        If SecurityCheck Then
            'Check Security
            If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
                'Supply Values
                Return _CreateOrganisationEntity(EntityKey, DisplayName, Remarks, CreatedBy, strError)
            Else
                ' The denied path returns 0 with no ID, the same value a failed insert returns.
                strError &= "You do not have sufficient permission to create new record.<br>"
            End If
        Else
            'Supply Values
            Return _CreateOrganisationEntity(EntityKey, DisplayName, Remarks, CreatedBy, strError)
        End If

    End Function

    ''' <summary>
    ''' EntityKey and EntityKeyType have no defaults, but passing Nothing for either still leaves
    ''' that column unchanged.
    ''' </summary>
    Public Function UpdatePersonEntity(ByVal EntityID As Integer,
            ByVal EntityKey As String,
            ByVal EntityKeyType As String,
            Optional ByVal Title As String = Nothing,
            Optional ByVal FirstName As String = Nothing,
            Optional ByVal MiddleName As String = Nothing,
            Optional ByVal LastName As String = Nothing,
            Optional ByVal Suffix As String = Nothing,
            Optional ByVal DisplayName As String = Nothing,
            Optional ByVal OtherName As String = Nothing,
            Optional ByVal Sex As String = Nothing,
            Optional ByVal BirthdayDD As String = Nothing,
            Optional ByVal BirthdayMM As String = Nothing,
            Optional ByVal BirthdayYY As String = Nothing,
            Optional ByVal Remarks As String = Nothing,
            Optional ByVal LoginID As String = Nothing,
            Optional ByVal SecurityCheck As Boolean = True,
            Optional ByRef strError As String = Nothing) As Integer

        ' The check is made per record: the current login ID (0 if NZInt cannot read it) must have
        ' Edit access to this EntityID through HaveEntityPermission.
        If SecurityCheck Then
            'Check Security
            If HaveEntityPermission(EntityID, Permission.Edit, NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0)) Then
                'Supply Values
                Return _UpdatePersonEntity(EntityID, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, strError)
            Else
                strError &= "You do not have sufficient permission to edit this record.<br>"
            End If
        Else
            'Supply Values
            Return _UpdatePersonEntity(EntityID, EntityKey, EntityKeyType, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, OtherName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, strError)
        End If

    End Function

    ''' <summary>
    ''' Creating a role requires Edit permission on the parent entity given by EntityID. An omitted
    ''' InfoID arrives as 0 and is sent through NZInt as 0.
    ''' </summary>
    Public Function CreateRoleEntity(ByVal EntityID As Integer,
            Optional ByVal Organisation As String = Nothing,
            Optional ByVal Designation As String = Nothing,
            Optional ByVal Department As String = Nothing,
            Optional ByVal Address As String = Nothing,
            Optional ByVal City As String = Nothing,
            Optional ByVal State As String = Nothing,
            Optional ByVal Country As String = Nothing,
            Optional ByVal PostalCode As String = Nothing,
            Optional ByVal Tel1 As String = Nothing,
            Optional ByVal Tel2 As String = Nothing,
            Optional ByVal Fax As String = Nothing,
            Optional ByVal Mobile As String = Nothing,
            Optional ByVal Email1 As String = Nothing,
            Optional ByVal Email2 As String = Nothing,
            Optional ByVal Website1 As String = Nothing,
            Optional ByVal Website2 As String = Nothing,
            Optional ByVal InfoID As Integer = Nothing,
            Optional ByVal AddrP1 As String = Nothing,
            Optional ByVal AddrP2 As String = Nothing,
            Optional ByVal AddrP3 As String = Nothing,
            Optional ByVal AddrP4 As String = Nothing,
            Optional ByVal AddrP5 As String = Nothing,
            Optional ByVal OrgType As String = Nothing,
            Optional ByVal Createdby As Integer = Nothing,
            Optional ByVal SecurityCheck As Boolean = True,
            Optional ByRef StrError As String = Nothing) As Integer

        ' Both branches pass the same positional argument list, which must follow
        ' _CreateRoleEntity's parameter order and not this method's.
        If SecurityCheck Then
            'Check Security
            If HaveEntityPermission(EntityID, Permission.Edit, NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0)) Then
                'Supply Values
                Return _CreateRoleEntity(EntityID, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, OrgType, Createdby, StrError)
            Else
                StrError &= "You do not have sufficient permission to create new record.<br>"
            End If

        Else
            'Supply Values
            Return _CreateRoleEntity(EntityID, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, OrgType, Createdby, StrError)
        End If

    End Function

    ''' <summary>
    ''' Role updates are checked against the person who owns the role, not against the role itself.
    ''' </summary>
    Public Function UpdateRoleEntity(ByVal RoleID As Integer, _
            Optional ByVal OrgType As String = Nothing, _
            Optional ByVal Organisation As String = Nothing, _
            Optional ByVal Designation As String = Nothing, _
            Optional ByVal Department As String = Nothing, _
            Optional ByVal Address As String = Nothing, _
            Optional ByVal AddrP1 As String = Nothing, _
            Optional ByVal AddrP2 As String = Nothing, _
            Optional ByVal AddrP3 As String = Nothing, _
            Optional ByVal AddrP4 As String = Nothing, _
            Optional ByVal AddrP5 As String = Nothing, _
            Optional ByVal City As String = Nothing, _
            Optional ByVal State As String = Nothing, _
            Optional ByVal Country As String = Nothing, _
            Optional ByVal PostalCode As String = Nothing, _
            Optional ByVal Tel1 As String = Nothing, _
            Optional ByVal Tel2 As String = Nothing, _
            Optional ByVal Fax As String = Nothing, _
            Optional ByVal Mobile As String = Nothing, _
            Optional ByVal Email1 As String = Nothing, _
            Optional ByVal Email2 As String = Nothing, _
            Optional ByVal Website1 As String = Nothing, _
            Optional ByVal Website2 As String = Nothing, _
            Optional ByVal InfoID As String = Nothing, _
            Optional ByVal SecurityCheck As Boolean = True, _
            Optional ByRef strError As String = Nothing) As Integer

        ' GetPersonID resolves the owning person from RoleID, and an unresolved owner becomes
        ' entity 0 for the permission check. The call to _UpdateRoleEntity keeps this method's
        ' argument order, which matches the private update signature.
        If SecurityCheck Then
            'Check Security
            If HaveEntityPermission(NZInt(GetPersonID(RoleID, Nothing), 0), Permission.Edit, NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0)) Then
                'Supply Values
                Return _UpdateRoleEntity(RoleID, OrgType, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
            Else
                strError &= "You do not have sufficient permission to edit this record.<br>"
            End If
        Else
            'Supply Values
            Return _UpdateRoleEntity(RoleID, OrgType, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        End If

    End Function
End Module

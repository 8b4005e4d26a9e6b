' Public wrappers for person, organisation and role contact records, where each entry point except
' the role lookups and EnsureCurrentPersonRoleContact checks a permission first and then passes
' its arguments unchanged to the matching underscore-prefixed routine. Reads and edits of existing
' people are gated by CanAccessPerson using the current login, while creation is gated by the
' security template chosen for the new record. On refusal nothing is delegated and an
' HTML-formatted message is appended to the ByRef strError, so several failed calls can pile
' messages into one string for display.
Imports System.Data
Imports IGWebAppSecure.Main

Partial Public Module draraVel
    ''' <summary>
    ''' Every output is a ByRef argument, so callers pass only the variables they want filled. If
    ''' access is refused none of them is written and only strError grows.
    ''' </summary>
    Public Sub GetRoleDetails2(ByVal RoleID As Integer, Optional ByRef Title As String = Nothing, Optional ByRef FirstName As String = Nothing, Optional ByRef MiddleName As String = Nothing, Optional ByRef LastName As String = Nothing, Optional ByRef Suffix As String = Nothing, Optional ByRef DisplayName As String = Nothing, Optional ByRef Sex As String = Nothing, Optional ByRef BirthdayDD As String = Nothing, Optional ByRef BirthdayMM As String = Nothing, Optional ByRef BirthdayYY As String = Nothing, Optional ByRef Remarks As String = Nothing, Optional ByRef LoginID As String = Nothing, Optional ByRef Organisation As String = Nothing, Optional ByRef Designation As String = Nothing, Optional ByRef Department As String = Nothing, Optional ByRef AddrP1 As String = Nothing, Optional ByRef AddrP2 As String = Nothing, Optional ByRef AddrP3 As String = Nothing, Optional ByRef AddrP4 As String = Nothing, Optional ByRef AddrP5 As String = Nothing, Optional ByRef City As String = Nothing, Optional ByRef State As String = Nothing, Optional ByRef Country As String = Nothing, Optional ByRef PostalCode As String = Nothing, Optional ByRef Tel1 As String = Nothing, Optional ByRef Tel2 As String = Nothing, Optional ByRef Fax As String = Nothing, Optional ByRef Mobile As String = Nothing, Optional ByRef Email1 As String = Nothing, Optional ByRef Email2 As String = Nothing, Optional ByRef Website1 As String = Nothing, Optional ByRef Website2 As String = Nothing, Optional ByRef CreatedBy As String = Nothing, Optional ByRef CreatedDate As String = Nothing, Optional ByRef ModifiedBy As String = Nothing, Optional ByRef ModifiedDate As String = Nothing, Optional ByRef InfoID As String = Nothing, Optional ByRef strError As String = Nothing)
        ' The role is first resolved to its person through GetPersonID, and the view check runs
        ' against that person. A login ID that NZInt cannot turn into an integer is checked as 0.
        If CanAccessPerson(NZInt(GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.View) Then
            ' The Nothing after Department fills a slot in _GetRoleDetails that this wrapper does
            ' not expose. Every other output is forwarded in the same order it was received.
            _GetRoleDetails(RoleID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, CreatedBy, CreatedDate, ModifiedBy, ModifiedDate, InfoID, strError)
        Else
            ' Appending rather than assigning keeps earlier messages. For example, "A<br>" becomes
            ' "A<br>You do not have...<br>". A strError of Nothing concatenates as an empty string
            ' in VB.
            strError = strError & "You do not have sufficient permission to view this person information.<br>"
        End If
    End Sub
    ''' <summary>
    ''' Direct pass-through with no permission check. By default it asks for an exact match on
    ''' FieldName without automatic wildcards.
    ''' </summary>
    Public Function GetRoleData(ByVal RoleID As Integer, ByVal FieldName As String, Optional ByVal MatchCond As draraVelPickerTextBox.Matching = draraVelPickerTextBox.Matching.ExactMatch, Optional ByVal AutoWildCard As Boolean = False) As String
        Return _GetRoleData(RoleID, FieldName, MatchCond, AutoWildCard)
    End Function

    ''' <summary>
    ''' Looks up the role of the given picker type for whoever is currently logged in.
    ''' </summary>
    Public Function GetCurrentRoleID(ByVal PickRoleType As draraVelPickerTextBox.PickerType) As Integer
        Return GetRoleID(GetCurrentLoginID, PickRoleType)
    End Function
    ''' <summary>
    ''' Thin delegate to _GetRoleID that adds no checks of its own.
    ''' </summary>
    Public Function GetRoleID(ByVal LoginID As Integer, ByVal PickRoleType As draraVelPickerTextBox.PickerType) As Integer
        Return _GetRoleID(LoginID, PickRoleType)
    End Function

    ''' <summary>
    ''' Same as CreatePersonContact except that OtherName, EntityKey and EntityKeyType are always
    ''' sent as Nothing. The permission checked is Edit on the security template the new person will
    ''' use, "Default" unless one is given.
    ''' </summary>
    Function CreatePersonContact2(Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            ' On success the result of _CreatePersonContact is returned. On refusal the Else
            ' branch returns nothing, so the function yields the Integer default of 0.
            Return _CreatePersonContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, Nothing, Nothing, Nothing)
        Else
            strError = strError & "You do not have sufficient permission to use that security template.<br>"
        End If
    End Function
    ''' <summary>
    ''' Full form of person creation, forwarding the three extra identity fields. The template check
    ''' and the error text match CreatePersonContact2.
    ''' </summary>
    Function CreatePersonContact(Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByVal OtherName As String = Nothing, Optional ByVal EntityKey As String = Nothing, Optional ByVal EntityKeyType As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            Return _CreatePersonContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, OtherName, EntityKey, EntityKeyType)
        Else
            strError = strError & "You do not have sufficient permission to use that security template.<br>"
        End If
    End Function


    ''' <summary>
    ''' Creation of an organisation contact also checks the template against PermissionType.Person,
    ''' so the same template rights govern both people and organisations.
    ''' </summary>
    Function CreateOrganisationContact(Optional ByVal Organisation As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            Return _CreateOrganisationContact(Organisation, LoginID, TemplateID, strError)
        Else
            strError = strError & "You do not have sufficient permission to use that security template.<br>"
        End If
    End Function

    ''' <summary>
    ''' Temporary contacts go through HaveTemplateTempPermission instead of HaveTemplatePermission,
    ''' and are created by _CreatePersonTempContact.
    ''' </summary>
    Function CreatePersonTempContact2(Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        ' With permission refused the function falls through and returns 0, and the refusal shows
        ' only in strError.
        If HaveTemplateTempPermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            Return _CreatePersonTempContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError)
        Else
            strError = strError & "You do not have sufficient permission to use that security template.<br>"
        End If
    End Function


    ''' <summary>
    ''' Unlike creation, updating checks Edit access on the existing PersonID for the current login
    ''' instead of a template. TemplateID defaults to Nothing here rather than "Default", and that
    ''' value is passed on unchanged.
    ''' </summary>
    Function UpdatePersonContact2(ByVal PersonID As Integer, Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(GetCurrentLoginID, 0), PersonID, Permission.Edit) Then
            ' Sends Nothing for OtherName, EntityKey and EntityKeyType, the same way
            ' CreatePersonContact2 does.
            Return _UpdatePersonContact(PersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, Nothing, Nothing, Nothing)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function
    ''' <summary>
    ''' Full update form that forwards the three extra fields to _UpdatePersonContact after the same
    ''' Edit check on PersonID.
    ''' </summary>
    Function UpdatePersonContact(ByVal PersonID As Integer, Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = Nothing, Optional ByVal OtherName As String = Nothing, Optional ByVal EntityKey As String = Nothing, Optional ByVal EntityKeyType As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(GetCurrentLoginID, 0), PersonID, Permission.Edit) Then
            Return _UpdatePersonContact(PersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, OtherName, EntityKey, EntityKeyType)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' Deletion needs Permission.Security on the person rather than Edit. There is no Return in
    ''' either branch, so the Integer result is 0 both when it deletes and when it refuses, and only
    ''' strError shows what happened.
    ''' </summary>
    Function DeletePersonContact(ByVal PersonID As Integer, ByRef strError As String) As Integer
        If CanAccessPerson(NZInt(GetCurrentLoginID, 0), PersonID, Permission.Security) Then
            ' Any failure reported by _DeletePersonContact arrives through the same strError
            ' reference passed in.
            _DeletePersonContact(PersonID, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' Calls _EnsureCurrentPersonRoleContact directly with no permission check here. strError
    ''' defaults to an empty string instead of Nothing, although appending behaves the same for
    ''' both.
    ''' </summary>
    Function EnsureCurrentPersonRoleContact(Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer
        Return _EnsureCurrentPersonRoleContact(TemplateID, strError)
    End Function
    ''' <summary>
    ''' Creates a person together with role and contact details, taking the address as a single
    ''' string. The prcr argument selects which identifier the new record reports back, PersonID by
    ''' default.
    ''' </summary>
    Function CreatePersonRoleContact2(Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByVal Address As String = Nothing, Optional ByVal City As String = Nothing, Optional ByVal State As String = Nothing, Optional ByVal Country As String = Nothing, Optional ByVal PostalCode As String = Nothing, Optional ByVal Tel1 As String = Nothing, Optional ByVal Tel2 As String = Nothing, Optional ByVal Fax As String = Nothing, Optional ByVal Mobile As String = Nothing, Optional ByVal Email1 As String = Nothing, Optional ByVal Email2 As String = Nothing, Optional ByVal Website1 As String = Nothing, Optional ByVal Website2 As String = Nothing, Optional ByVal InfoID As String = Nothing, Optional ByRef strError As String = Nothing, Optional ByVal prcr As draraVel.PersonRoleContactReturn = PersonRoleContactReturn.PersonID) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            ' Every argument, including prcr, goes positionally to _CreatePersonRoleContact, so
            ' the order here must stay in step with that routine's parameter list.
            Return _CreatePersonRoleContact(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError, prcr)
        Else
            ' This message has no trailing "<br>", so a later appended message runs on directly
            ' after it in the same line of text.
            strError = strError & "You do not have sufficient permission to use that security template."
        End If
    End Function

    ''' <summary>
    ''' Identical gate to CreatePersonRoleContact2, but the address arrives as five parts, AddrP1 to
    ''' AddrP5, and goes to _CreatePersonRoleContact2. When refused it also returns 0 and appends
    ''' the message without "&lt;br&gt;".
    ''' </summary>
    Function CreatePersonRoleContact3(Optional ByVal Title As String = Nothing, Optional ByVal FirstName As String = Nothing, Optional ByVal MiddleName As String = Nothing, Optional ByVal LastName As String = Nothing, Optional ByVal Suffix As String = Nothing, Optional ByVal DisplayName As String = Nothing, Optional ByVal Sex As String = Nothing, Optional ByVal BirthdayDD As String = Nothing, Optional ByVal BirthdayMM As String = Nothing, Optional ByVal BirthdayYY As String = Nothing, Optional ByVal Remarks As String = Nothing, Optional ByVal LoginID As String = Nothing, Optional ByVal TemplateID As String = "Default", Optional ByVal AddrP1 As String = Nothing, Optional ByVal AddrP2 As String = Nothing, Optional ByVal AddrP3 As String = Nothing, Optional ByVal AddrP4 As String = Nothing, Optional ByVal AddrP5 As String = Nothing, Optional ByVal City As String = Nothing, Optional ByVal State As String = Nothing, Optional ByVal Country As String = Nothing, Optional ByVal PostalCode As String = Nothing, Optional ByVal Tel1 As String = Nothing, Optional ByVal Tel2 As String = Nothing, Optional ByVal Fax As String = Nothing, Optional ByVal Mobile As String = Nothing, Optional ByVal Email1 As String = Nothing, Optional ByVal Email2 As String = Nothing, Optional ByVal Website1 As String = Nothing, Optional ByVal Website2 As String = Nothing, Optional ByVal InfoID As String = Nothing, Optional ByRef strError As String = Nothing, Optional ByVal prcr As draraVel.PersonRoleContactReturn = PersonRoleContactReturn.PersonID) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Person) Then
            Return _CreatePersonRoleContact2(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError, prcr)
        Else
            strError = strError & "You do not have sufficient permission to use that security template."
        End If
    End Function
End Module

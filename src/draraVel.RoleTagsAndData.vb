' Exposes role tag, custom field, person and role operations as public module functions. Many of
' them first check a permission for the current login (on a tag, field, template, role or person)
' and then hand off to a matching underscore-prefixed routine. When access is denied they append
' an HTML-terminated message to the ByRef strError and return the type's default (0, False, or
' outputs left untouched). Adding and deleting tags bypasses those routines: each builds a SQL
' batch that runs a stored procedure and selects its Success and ReturnMsg outputs back as a
' single row to read.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Text.RegularExpressions
Imports IGWebAppSecure

Partial Public Module draraVel

#Region "internal function"

    ''' <summary>
    ''' Returns 1 only when the procedure reports Success; every other path returns 0. CheckSecurity
    ''' and RecalcPersonData are passed to the procedure as bit literals, so any security check on
    ''' this path happens in the database rather than through HaveTagPermission.
    ''' </summary>
    Friend Function AddRoleTags2(ByVal RoleID As Integer, ByVal TagName As String, ByVal RecalcPersonData As Boolean, ByVal CheckSecurity As Boolean, ByRef strError As String) As Integer
        ' Len of Nothing is 0 in VB, so a null or empty tag name returns 0 at once, with no
        ' database call and nothing added to strError.
        If Len(TagName) <= 0 Then Return 0
        Dim dt As DataTable
        Dim strSQL As String

        ' Arguments go to the procedure in this order: role, quoted tag, current login, security
        ' flag, recalc flag, then the two outputs. For RoleID 42 with CheckSecurity True and
        ' RecalcPersonData False the call reads "Upsert 42, <tag>, <login>, 1, 0, @Success OUTPUT,
        ' @ReturnMsg OUTPUT", and the trailing SELECT turns the outputs into a result row.
        strSQL = "DECLARE @Success bit, @ReturnMsg nvarchar(500); EXEC dbo.spCtc_RoleTag_Upsert " & _
                RoleID & ", " & _
                SQLQuotes(TagName, DBType.DBStringN) & ", " & _
                IGWebAppSecure.Main.GetCurrentLoginID & ", " &
                IIf(CheckSecurity, "1", "0") & ", " &
                IIf(RecalcPersonData, "1", "0") & ", @Success OUTPUT, @ReturnMsg OUTPUT; " &
                "SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
        ' ExecSQLDR fills dt itself; the rows are read only after it returns a positive value.
        dt = Nothing
        If ExecSQLDR(strSQL, dt) > 0 Then
            ' This overwrites strError rather than appending to it, so text built up by earlier
            ' calls is lost on this path; a null message becomes an empty string.
            strError = NZStr(dt.Rows(0)("ReturnMsg"), "")
            ' A null Success is treated as failure because NZInt falls back to 0.
            If NZInt(dt.Rows(0)("Success"), 0) <> 0 Then
                Return 1
            Else
                ' Logging and the generic message apply only when the procedure failed without
                ' explaining why; a failure that does carry a message keeps that message and is
                ' not logged.
                If Len(strError) = 0 Then
                    ModuleLog("!!! Err in draraVel.vb AddRoleTags SQL:" & strSQL, SeverityLvl.ErrorNotify)
                    strError = strError & "Unexpected error occurred when calling AddRoleTags - this error has been logged.<br>"
                End If
            End If
        Else
            'error log
            ModuleLog("!!! Err in draraVel.vb AddRoleTags (2) SQL:" & strSQL, SeverityLvl.ErrorNotify)
            ' When no row comes back, the generic text is appended to whatever strError already
            ' held.
            strError = strError & "Unexpected error occurred when calling AddRoleTags - this error has been logged (2).<br>"
        End If
        ' Reached by both failure branches above.
        Return 0
    End Function

#End Region

#Region "boundary function - Role >> Tag"

    ''' <summary>
    ''' Needs Security permission on the tag. When denied there is no Return, so the result is the
    ''' Integer default of 0. RebuildSecurity is ByRef and is passed through to the inner routine.
    ''' </summary>
    Public Function DeleteTagSecurityMod(ByVal TagName As String, ByVal SecGroupID As Integer, Optional ByRef strError As String = Nothing, Optional ByRef RebuildSecurity As Boolean = True) As Integer
        If HaveTagPermission(TagName, Permission.Security) Then
            Return _DeleteTagSecurityMod(TagName, SecGroupID, strError, RebuildSecurity)
        Else
            strError = strError & "You do not have sufficient permission to configure this contact group.<br>"
        End If
    End Function

    ''' <summary>
    ''' Same check as the overload above, but without a security group argument.
    ''' </summary>
    Public Function DeleteTagSecurityMod(ByVal TagName As String, Optional ByRef strError As String = Nothing, Optional ByRef RebuildSecurity As Boolean = True) As Integer
        If HaveTagPermission(TagName, Permission.Security) Then
            Return _DeleteTagSecurityMod(TagName, strError, RebuildSecurity)
        Else
            strError = strError & "You do not have sufficient permission to configure this contact group.<br>"
        End If
    End Function

    ''' <summary>
    ''' Always recalculates person data and asks the procedure to check security.
    ''' </summary>
    Public Function AddRoleTags(ByVal RoleID As Integer, ByVal TagName As String, Optional ByRef strError As String = Nothing) As Integer
        Return AddRoleTags2(RoleID, TagName, True, True, strError)
    End Function

    ''' <summary>
    ''' Lets the caller skip the person-data recalculation, while the security flag stays on.
    ''' </summary>
    Public Function AddRoleTags(ByVal RoleID As Integer, ByVal TagName As String, ByVal RecalcPersonData As Boolean, ByRef strError As String) As Integer
        Return AddRoleTags2(RoleID, TagName, RecalcPersonData, True, strError)
    End Function

    ''' <summary>
    ''' Changes only the modification stamp of an existing role/tag link. It needs Edit permission
    ''' on the tag and a positive ModifiedBy before any SQL runs.
    ''' </summary>
    Public Function UpdateRoleTag(ByVal RoleID As Integer, ByVal TagName As String, ByVal ModifiedBy As Integer, ByVal ModifiedDate As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveTagPermission(TagName, Permission.Edit) Then
            If ModifiedBy > 0 Then
                ' The IF EXISTS guard means a role/tag pair that is not present is left alone. A
                ' ModifiedDate that IsDate rejects, for example "n/a", is replaced by GETDATE() on
                ' the server. This method quotes with SQLQuotes2, not SQLQuotes.
                Dim strSQL As String = "IF EXISTS (SELECT TOP 1 RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(TagName, DBType.DBStringN) & " AND RoleID = " & RoleID & ") " & _
                        "UPDATE tblCtcRoleTags SET " & _
                        "ModifiedDate = " & IIf(IsDate(ModifiedDate), SQLQuotes2(ModifiedDate, DBType.DBDateTime), "GETDATE()") & ", " & _
                        "ModifiedBy = " & ModifiedBy & " WHERE RoleID = " & RoleID & " AND TagName = " & SQLQuotes2(TagName, DBType.DBStringN)
                ' Assigning to the function name sets the return value that the Select below
                ' inspects.
                UpdateRoleTag = ExecSQLNonQuery(strSQL)
                ' Every branch returns the same value; only the message differs. The code reads 0
                ' as an error and -1 as the tag not being on the contact, and returns any other
                ' value unchanged.
                Select Case UpdateRoleTag
                Case 0 'error
                    strError = strError & "Error updating records to tblCtcRoleTags.<br>"
                    Return UpdateRoleTag
                Case -1
                    strError = strError & "Contact Group does not exist on this contact.<br>"
                    Return UpdateRoleTag
                Case Else
                    Return UpdateRoleTag
                End Select
            Else
                ' A ModifiedBy of zero or less is rejected before any database call, and the
                ' result is 0.
                strError = strError & "Invalid ModifiedBy.<br>"
            End If
        Else
            strError = strError & "You do not have sufficient permission to update this role in the contact group.<br>"
        End If
    End Function

    ''' <summary>
    ''' Shorthand for the overload below with person-data recalculation switched on.
    ''' </summary>
    Public Function DeleteRoleTags2(ByVal RoleID As Integer, ByVal TagName As String, Optional ByRef strError As String = Nothing, Optional Reason As String = Nothing) As Integer
        Return DeleteRoleTags2(RoleID, TagName, True, strError, Reason)
    End Function

    ''' <summary>
    ''' Same success and error handling as AddRoleTags2, but Reason decides which delete procedure
    ''' runs.
    ''' </summary>
    Public Function DeleteRoleTags2(ByVal RoleID As Integer, ByVal TagName As String, ByVal RecalcPersonData As Boolean, Optional ByRef strError As String = Nothing, Optional Reason As String = Nothing) As Integer
        Dim dt As DataTable
        Dim strSQL As String
        ' Len(Nothing) is 0, so a null or empty Reason uses the plain delete procedure. A
        ' non-empty Reason selects the Delete2 procedure and is passed after the output
        ' parameters.
        If Len(Reason) > 0 Then
            ' The fourth argument is always the literal 1 here, whereas AddRoleTags2 passes
            ' CheckSecurity in that position.
            strSQL = "DECLARE @Success bit, @ReturnMsg nvarchar(500); EXEC dbo.spCtc_RoleTag_Delete2 " & _
                    RoleID & ", " & _
                    SQLQuotes(TagName, DBType.DBStringN) & ", " & _
                    IGWebAppSecure.Main.GetCurrentLoginID & ", 1, " & _
                    IIf(RecalcPersonData, "1", "0") & ", @Success OUTPUT, @ReturnMsg OUTPUT, " & _
                    SQLQuotes(Reason, DBType.DBStringN) & "; " & _
                    "SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
        Else
            ' Same argument order as the Delete2 call, without the reason.
            strSQL = "DECLARE @Success bit, @ReturnMsg nvarchar(500); EXEC dbo.spCtc_RoleTag_Delete " & _
                    RoleID & ", " & _
                    SQLQuotes(TagName, DBType.DBStringN) & ", " & _
                    IGWebAppSecure.Main.GetCurrentLoginID & ", 1, " & _
                    IIf(RecalcPersonData, "1", "0") & ", @Success OUTPUT, @ReturnMsg OUTPUT; " & _
                    "SELECT @Success AS Success, @ReturnMsg AS ReturnMsg;"
        End If
        ' ExecSQLDR fills dt; rows are read only when it returns a positive value.
        dt = Nothing
        If ExecSQLDR(strSQL, dt) > 0 Then
            ' strError is replaced with ReturnMsg even when the delete succeeds, so a caller's
            ' earlier messages do not survive this path.
            strError = NZStr(dt.Rows(0)("ReturnMsg"), "")
            If NZInt(dt.Rows(0)("Success"), 0) <> 0 Then
                Return 1
            Else
                If Len(strError) = 0 Then
                    ' Logged only when the procedure fails without returning a message.
                    ModuleLog("!!! Err in draraVel.vb DeleteRoleTags2 SQL:" & strSQL, SeverityLvl.ErrorNotify)
                    strError = strError & "Unexpected error occurred when calling DeleteRoleTags2 - this error has been logged.<br>"
                End If
            End If
        Else
            'error log
            ModuleLog("!!! Err in draraVel.vb DeleteRoleTags2 (2) SQL:" & strSQL, SeverityLvl.ErrorNotify)
            ' No result row came back; the generic message is appended.
            strError = strError & "Unexpected error occurred when calling DeleteRoleTags2 - this error has been logged (2).<br>"
        End If
        ' Reached by both failure branches.
        Return 0
    End Function

    ''' <summary>
    ''' Passes straight through with no permission check.
    ''' </summary>
    Public Function AddRoleTagFields(ByVal RoleID As Integer, ByVal TagName As String) As Integer
        Return _AddRoleTagFields(RoleID, TagName)
    End Function

    ''' <summary>
    ''' Also passes straight through, with no permission check.
    ''' </summary>
    Public Function AddRolesTagFields(ByVal FieldName As String) As Integer
        Return _AddRolesTagFields(FieldName)
    End Function

    ''' <summary>
    ''' Needs View permission on the tag. A denial returns False, which looks the same as the role
    ''' not being in the tag; only strError tells the two apart.
    ''' </summary>
    Public Function InRoleTag(ByVal RoleID As Integer, ByVal TagName As String, Optional ByRef strError As String = Nothing) As Boolean
        If HaveTagPermission(TagName, Permission.View) Then
            Return _InRoleTag(RoleID, TagName)
        Else
            strError = strError & "You do not have sufficient permission to perform search with this contact group.<br>"
        End If
    End Function

    ''' <summary>
    ''' Same as InRoleTag, but the lookup is keyed by person rather than role.
    ''' </summary>
    Public Function InRoleTagUsingPersonID(ByVal PersonID As Integer, ByVal TagName As String, Optional ByRef strError As String = Nothing) As Boolean
        If HaveTagPermission(TagName, Permission.View) Then
            Return _InRoleTagUsingPersonID(PersonID, TagName)
        Else
            strError = strError & "You do not have sufficient permission to perform search with this contact group.<br>"
        End If
    End Function

#End Region

#Region "boundary function - Role >> Data"

    ''' <summary>
    ''' Plain pass-through; the field methods below depend on it for their checks.
    ''' </summary>
    Public Function HaveFieldPermission(ByVal FieldName As String, ByVal PermissionType As Permission) As Boolean
        Return _HaveFieldPermission(FieldName, PermissionType)
    End Function

    ''' <summary>
    ''' The check is made against the template, not the field, because the field may not exist yet.
    ''' TemplateID defaults to "Default".
    ''' </summary>
    Public Function AddNewFields(ByVal FieldName As String, ByVal FieldType As Integer, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = Nothing) As Integer
        If HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.FieldName) Then
            Return _AddNewFields(FieldName, FieldType, TemplateID, strError)
        Else
            strError = strError & "You do not have sufficient permission to add new field.<br>"
        End If
    End Function

    ''' <summary>
    ''' Edit permission on the field is always required. The template is checked only when one is
    ''' given; Nothing skips that check and is passed on unchanged.
    ''' </summary>
    Public Function UpdateFields2(ByVal FieldName As String, ByVal FieldType As Integer, Optional ByVal TemplateID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer
        If HaveFieldPermission(FieldName, Permission.Edit) Then
            If TemplateID IsNot Nothing AndAlso Not HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.FieldName) Then
                strError = strError & "You do not have sufficient permissin to use that security template.<br>"
            Else
                Return _UpdateFields2(FieldName, FieldType, TemplateID, strError)
            End If
        Else
            strError = strError & "You do not have sufficient permission to edit the field.<br>"
        End If
    End Function

    ''' <summary>
    ''' Deleting a field needs Security permission, which is stricter than the Edit permission used
    ''' to change it.
    ''' </summary>
    Public Function DeleteFields(ByVal FieldName As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveFieldPermission(FieldName, Permission.Security) Then
            Return _DeleteFields(FieldName, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete the field.<br>"
        End If
    End Function

    ''' <summary>
    ''' Passes True as the final argument to the inner routine, as UpdateRoleData does.
    ''' </summary>
    Public Function AddRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveFieldPermission(FieldName, Permission.Edit) Then
            Return _AddRoleData(RoleID, FieldName, FieldData, strError, True)
        Else
            strError = strError & "You do not have sufficient permission to attach the field to the contact.<br>"
        End If
    End Function

    ''' <summary>
    ''' Needs Edit permission on the field, and the denial message names the field.
    ''' </summary>
    Public Function UpdateRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveFieldPermission(FieldName, Permission.Edit) Then
            Return _UpdateRoleData(RoleID, FieldName, FieldData, strError, True)
        Else
            strError = strError & "You do not have sufficient permission to edit " & FieldName & " of the contact.<br>"
        End If
    End Function

    ''' <summary>
    ''' Removing data from a contact needs only Edit permission on the field, unlike DeleteFields.
    ''' </summary>
    Public Function DeleteRoleData(ByVal RoleID As Integer, ByVal FieldName As String, Optional ByRef strError As String = Nothing) As Integer
        If HaveFieldPermission(FieldName, Permission.Edit) Then
            Return _DeleteRoleData(RoleID, FieldName, strError)
        Else
            strError = strError & "You do not have sufficient permission to delete " & FieldName & " from the contact.<br>"
        End If
    End Function

    ''' <summary>
    ''' Needs View permission on the role; a denial returns 0.
    ''' </summary>
    Public Function GetPersonID(ByVal RoleID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If HaveRolePermission(RoleID, Permission.View) Then
            Return _GetPersonID(RoleID, strError)
        Else
            strError = strError & "You do not have sufficient permission to get PersonID of this record.<br>"
        End If
    End Function

#End Region

#Region "boundary function - person"

    ''' <summary>
    ''' The current login ID goes through NZInt, so a missing or non-numeric login becomes 0 before
    ''' CanAccessPerson is asked. When access is denied the ByRef outputs are left as the caller
    ''' supplied them.
    ''' </summary>
    Public Sub GetPersonDetails(
            ByVal PersonID As Integer,
            Optional ByRef Title As String = Nothing,
            Optional ByRef FirstName As String = Nothing,
            Optional ByRef MiddleName As String = Nothing,
            Optional ByRef LastName As String = Nothing,
            Optional ByRef Suffix As String = Nothing,
            Optional ByRef DisplayName As String = Nothing,
            Optional ByRef Sex As String = Nothing,
            Optional ByRef BirthdayDD As String = Nothing,
            Optional ByRef BirthdayMM As String = Nothing,
            Optional ByRef BirthdayYY As String = Nothing,
            Optional ByRef Remarks As String = Nothing,
            Optional ByRef LoginID As String = Nothing,
            Optional ByRef CreatedBy As String = Nothing,
            Optional ByRef CreatedDate As String = Nothing,
            Optional ByRef ModifiedBy As String = Nothing,
            Optional ByRef ModifiedDate As String = Nothing,
            Optional ByRef strError As String = Nothing
        )

        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), PersonID, Permission.View) Then
            _GetPersonDetails(PersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, CreatedBy, CreatedDate, ModifiedBy, ModifiedDate, strError)
        Else
            strError = strError & "You do not have sufficient permission to view this person information.<br>"
        End If
    End Sub

    ''' <summary>
    ''' Runs the same check and the same _GetPersonDetails call as GetPersonDetails, with three
    ''' extra outputs passed after strError.
    ''' </summary>
    Public Sub GetPersonDetails2(
            ByVal PersonID As Integer,
            Optional ByRef Title As String = Nothing,
            Optional ByRef FirstName As String = Nothing,
            Optional ByRef MiddleName As String = Nothing,
            Optional ByRef LastName As String = Nothing,
            Optional ByRef Suffix As String = Nothing,
            Optional ByRef DisplayName As String = Nothing,
            Optional ByRef Sex As String = Nothing,
            Optional ByRef BirthdayDD As String = Nothing,
            Optional ByRef BirthdayMM As String = Nothing,
            Optional ByRef BirthdayYY As String = Nothing,
            Optional ByRef Remarks As String = Nothing,
            Optional ByRef LoginID As String = Nothing,
            Optional ByRef CreatedBy As String = Nothing,
            Optional ByRef CreatedDate As String = Nothing,
            Optional ByRef ModifiedBy As String = Nothing,
            Optional ByRef ModifiedDate As String = Nothing,
            Optional ByRef OtherName As String = Nothing,
            Optional ByRef EntityKey As String = Nothing,
            Optional ByRef EntityKeyType As String = Nothing,
            Optional ByRef strError As String = Nothing
        )
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), PersonID, Permission.View) Then
            _GetPersonDetails(PersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, CreatedBy, CreatedDate, ModifiedBy, ModifiedDate, strError, OtherName, EntityKey, EntityKeyType)
        Else
            strError = strError & "You do not have sufficient permission to view this person information.<br>"
        End If
    End Sub

    ''' <summary>
    ''' Uses the same person access check as GetPersonDetails; a denial returns 0.
    ''' </summary>
    Public Function GetPersonInfoID(ByVal PersonID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), PersonID, Permission.View) Then
            Return _GetPersonInfoID(PersonID)
        Else
            strError = strError & "You do not have sufficient permission to view this person information.<br>"
        End If
    End Function

    ''' <summary>
    ''' No access check; the matching mode defaults to an exact match with no automatic wildcard.
    ''' </summary>
    Public Function GetPersonData(ByVal PersonID As Integer, ByVal FieldName As String, Optional ByVal MatchCond As draraVelPickerTextBox.Matching = draraVelPickerTextBox.Matching.ExactMatch, Optional ByVal AutoWildCard As Boolean = False) As String
        Return _GetPersonData(PersonID, FieldName, MatchCond, AutoWildCard)
    End Function

    ''' <summary>
    ''' Resolves the person for whoever is logged in, with no permission check.
    ''' </summary>
    Public Function GetCurrentPersonID() As Integer
        Return _GetCurrentPersonID(IGWebAppSecure.Main.GetCurrentLoginID)
    End Function

    ''' <summary>
    ''' Person View access is required; a denial returns 0.
    ''' </summary>
    Public Function GetPersonalRoleID(ByVal PersonID As Integer, Optional ByRef strError As String = Nothing) As Integer
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), PersonID, Permission.View) Then
            Return _GetPersonalRoleID(PersonID)
        Else
            strError = strError & "You do not have sufficient permission to get RoleID of this record.<br>"
        End If
    End Function

#End Region

#Region "boundary Functions - Role"

    Public Sub GetRoleDetails(ByVal RoleID As Integer, _
            Optional ByRef Title As String = Nothing, _
            Optional ByRef FirstName As String = Nothing, _
            Optional ByRef MiddleName As String = Nothing, _
            Optional ByRef LastName As String = Nothing, _
            Optional ByRef Suffix As String = Nothing, _
            Optional ByRef DisplayName As String = Nothing, _
            Optional ByRef Sex As String = Nothing, _
            Optional ByRef BirthdayDD As String = Nothing, _
            Optional ByRef BirthdayMM As String = Nothing, _
            Optional ByRef BirthdayYY As String = Nothing, _
            Optional ByRef Remarks As String = Nothing, _
            Optional ByRef LoginID As String = Nothing, _
            Optional ByRef Organisation As String = Nothing, _
            Optional ByRef Designation As String = Nothing, _
            Optional ByRef Department As String = Nothing, _
            Optional ByRef Address As String = Nothing, _
            Optional ByRef City As String = Nothing, _
            Optional ByRef State As String = Nothing, _
            Optional ByRef Country As String = Nothing, _
            Optional ByRef PostalCode As String = Nothing, _
            Optional ByRef Tel1 As String = Nothing, _
            Optional ByRef Tel2 As String = Nothing, _
            Optional ByRef Fax As String = Nothing, _
            Optional ByRef Mobile As String = Nothing, _
            Optional ByRef Email1 As String = Nothing, _
            Optional ByRef Email2 As String = Nothing, _
            Optional ByRef Website1 As String = Nothing, _
            Optional ByRef Website2 As String = Nothing, _
            Optional ByRef CreatedBy As String = Nothing, _
            Optional ByRef CreatedDate As String = Nothing, _
            Optional ByRef ModifiedBy As String = Nothing, _
            Optional ByRef ModifiedDate As String = Nothing, _
            Optional ByRef InfoID As String = Nothing, _
            Optional ByRef strError As String = Nothing _
        )
        ' The person is found through the public GetPersonID, which runs its own role View check.
        ' Because no strError is passed to it, a denial there adds no message and yields PersonID
        ' 0, and that 0 is what CanAccessPerson then checks.
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0), GetPersonID(RoleID), Permission.View) Then
            ' The five Nothing arguments between Address and City fill inner parameters that this
            ' method does not expose.
            _GetRoleDetails(RoleID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, CreatedBy, CreatedDate, ModifiedBy, ModifiedDate, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to view this person information.<br>"
        End If
    End Sub

#End Region

End Module

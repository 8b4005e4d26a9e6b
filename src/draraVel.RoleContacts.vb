' Adds permission-checked entry points for creating and updating a person's role contact records.
' Every function has the same shape: it asks CanAccessPerson whether the current login may edit
' the person concerned, and only then hands all its fields, unchanged, to an underscore-prefixed
' worker (_UpdatePersonRoleContact, _UpdatePersonRoleContact2, _CreateRoleTempContact,
' iCtcEntity._CreateRoleContact or iCtcEntity._UpdateRoleContact), returning that worker's
' Integer. Create functions check the iPersonID they receive; update functions first map RoleID to
' its person through GetPersonID. The numbered suffixes differ only in address shape: a single
' Address string, five AddrP parts, or both, with the unused shape passed on as Nothing.
Imports System.Data.OleDb
Imports iKnowledgeBase.iKnowledgeBase
Imports System.Net.Mail
Imports Telerik.Web.UI
Imports System.Web
Imports PetersDatePackage.DateCalc
Imports iLib.modMain
Imports iLib.modDBFieldMap
Imports iControls.modCtWeb

Partial Public Module draraVel

    ''' <summary>
    ''' Updates both the personal fields (name, sex, birthday, login and template) and the role's
    ''' contact fields of a role, taking the address as one Address string. On success it returns
    ''' whatever _UpdatePersonRoleContact returns. On refusal no Return runs, so the function ends
    ''' with the Integer default of 0 and the reason is added to strError. Callers therefore have to
    ''' read strError, or know what the worker returns, to tell a refusal from a worker result of 0.
    ''' </summary>
    Public Function UpdatePersonRoleContact2(RoleID As Integer, _
                                    Optional Title As String = Nothing, _
                                    Optional FirstName As String = Nothing, _
                                    Optional MiddleName As String = Nothing, _
                                    Optional LastName As String = Nothing, _
                                    Optional Suffix As String = Nothing, _
                                    Optional DisplayName As String = Nothing, _
                                    Optional Sex As String = Nothing, _
                                    Optional BirthdayDD As String = Nothing, _
                                    Optional BirthdayMM As String = Nothing, _
                                    Optional BirthdayYY As String = Nothing, _
                                    Optional Remarks As String = Nothing, _
                                    Optional LoginID As String = Nothing, _
                                    Optional TemplateID As String = Nothing, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional Address As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' Before the permission test runs, the role is resolved to its owning person with
        ' GetPersonID(RoleID, Nothing), because the edit right belongs to the person and not to
        ' the role. The current login ID is passed through NZInt with 0 as its second argument, so
        ' CanAccessPerson always gets an Integer even when GetCurrentLoginID yields something
        ' empty.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.Edit) Then
            ' All 31 values are passed in declaration order, and strError is forwarded ByRef so
            ' the worker can add its own messages to it. Adding, removing or reordering a
            ' parameter here means changing the worker signature to match, since the arguments are
            ' positional.
            Return _UpdatePersonRoleContact(RoleID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            ' The message is appended rather than assigned, so earlier errors survive. For
            ' example, "Bad date.<br>" becomes "Bad date.<br>You do not have sufficient permission
            ' to edit this record.<br>". If strError comes in as Nothing, VB's & treats it as
            ' empty, so the result is just the permission message. If the caller left the optional
            ' ByRef argument out, the text goes into a temporary and is never seen.
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function
    ''' <summary>
    ''' Same as UpdatePersonRoleContact2, except the street address arrives as five parts, AddrP1 to
    ''' AddrP5, and there is no single Address parameter. It delegates to _UpdatePersonRoleContact2,
    ''' not _UpdatePersonRoleContact. The numeral on the public name is one higher than on its
    ''' worker, so check the signature before swapping them.
    ''' </summary>
    Public Function UpdatePersonRoleContact3(RoleID As Integer, _
                                    Optional Title As String = Nothing, _
                                    Optional FirstName As String = Nothing, _
                                    Optional MiddleName As String = Nothing, _
                                    Optional LastName As String = Nothing, _
                                    Optional Suffix As String = Nothing, _
                                    Optional DisplayName As String = Nothing, _
                                    Optional Sex As String = Nothing, _
                                    Optional BirthdayDD As String = Nothing, _
                                    Optional BirthdayMM As String = Nothing, _
                                    Optional BirthdayYY As String = Nothing, _
                                    Optional Remarks As String = Nothing, _
                                    Optional LoginID As String = Nothing, _
                                    Optional TemplateID As String = Nothing, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional AddrP1 As String = Nothing, _
                                    Optional AddrP2 As String = Nothing, _
                                    Optional AddrP3 As String = Nothing, _
                                    Optional AddrP4 As String = Nothing, _
                                    Optional AddrP5 As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' This uses the same person lookup and login check as the single-address variant. A
        ' refused call returns 0 and writes nothing.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.Edit) Then
            ' The five AddrP values sit where the single-address call passed Address, followed by
            ' City. The argument count here is 35, against 31 in the other update path.
            Return _UpdatePersonRoleContact2(RoleID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, Organisation, Designation, Department, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            ' This is the same cumulative, HTML-terminated message used by every function in the
            ' module. Pages that show strError as markup will display it as one line per error.
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function


    ''' <summary>
    ''' Creates a temporary role contact for an existing person from a single Address string. It
    ''' returns _CreateRoleTempContact's Integer when allowed and 0 when refused.
    ''' </summary>
    Public Function CreateRoleTempContact2(iPersonID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional Address As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' Create functions have no RoleID yet, so the permission test uses the supplied iPersonID
        ' directly instead of calling GetPersonID.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), iPersonID, Permission.Edit) Then
            ' _CreateRoleTempContact takes both address shapes. Here Address fills the single slot
            ' and the five part slots get Nothing. For example, Address "12 High St" goes through
            ' with AddrP1 to AddrP5 all Nothing.
            Return _CreateRoleTempContact(iPersonID, Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            ' On refusal, the temporary contact is not created and nothing is returned explicitly,
            ' so the caller receives 0.
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' This is the split-address twin of CreateRoleTempContact2. It calls the same worker, with the
    ''' address slots filled the other way round.
    ''' </summary>
    Public Function CreateRoleTempContact3(iPersonID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional AddrP1 As String = Nothing, _
                                    Optional AddrP2 As String = Nothing, _
                                    Optional AddrP3 As String = Nothing, _
                                    Optional AddrP4 As String = Nothing, _
                                    Optional AddrP5 As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), iPersonID, Permission.Edit) Then
            ' The single Address slot gets Nothing, and AddrP1 to AddrP5 fill the five part slots.
            ' The worker therefore sees exactly one of the two address shapes populated.
            Return _CreateRoleTempContact(iPersonID, Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' Creates a permanent role contact through iCtcEntity, using a single Address string. Unlike
    ''' the temporary variants, the worker takes an extra second argument.
    ''' </summary>
    Public Function CreateRoleContact2(iPersonID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional Address As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' The check runs against iPersonID, the person who will own the new role. A caller with no
        ' edit right on that person gets 0 back and nothing is inserted.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), iPersonID, Permission.Edit) Then
            ' The literal "" goes into the worker's second position, ahead of Organisation, so
            ' callers of this wrapper cannot set that value. After Address come five Nothing
            ' values for the address parts, then City through InfoID in declaration order.
            Return iCtcEntity._CreateRoleContact(iPersonID, "", Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' This is the split-address form of CreateRoleContact2. It calls the same
    ''' iCtcEntity._CreateRoleContact, with the same fixed "" second argument.
    ''' </summary>
    Public Function CreateRoleContact3(iPersonID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional AddrP1 As String = Nothing, _
                                    Optional AddrP2 As String = Nothing, _
                                    Optional AddrP3 As String = Nothing, _
                                    Optional AddrP4 As String = Nothing, _
                                    Optional AddrP5 As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' The permission rule is identical to the other create functions: an edit right on
        ' iPersonID is required, and a refusal returns 0.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), iPersonID, Permission.Edit) Then
            ' Nothing takes the single Address slot, and AddrP1 to AddrP5 follow in order. The
            ' positions match those in CreateRoleContact2, so the worker can tell which shape was
            ' supplied.
            Return iCtcEntity._CreateRoleContact(iPersonID, "", Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' This is the only wrapper that accepts and forwards both the single Address and the five
    ''' AddrP parts. The worker may therefore receive both shapes filled at once. For example,
    ''' Address "12 High St" with AddrP1 "Unit 4" passes on both values.
    ''' </summary>
    Public Function CreateRoleContact4(iPersonID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional Address As String = Nothing, _
                                    Optional AddrP1 As String = Nothing, _
                                    Optional AddrP2 As String = Nothing, _
                                    Optional AddrP3 As String = Nothing, _
                                    Optional AddrP4 As String = Nothing, _
                                    Optional AddrP5 As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' The same edit check on iPersonID applies, and the same default return of 0 on refusal.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), iPersonID, Permission.Edit) Then
            ' Neither address shape is replaced with Nothing here, which is the only difference
            ' from CreateRoleContact2 and CreateRoleContact3. Any Optional argument left out still
            ' arrives as Nothing through its default.
            Return iCtcEntity._CreateRoleContact(iPersonID, "", Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function


    ''' <summary>
    ''' Updates only the contact fields of an existing role, using a single Address string. The
    ''' personal fields handled by UpdatePersonRoleContact2 are not touched. It returns
    ''' iCtcEntity._UpdateRoleContact's Integer, or 0 when refused.
    ''' </summary>
    Public Function UpdateRoleContact2(RoleID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional Address As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' The role is mapped to its person before the check, as in the person-and-contact updates.
        ' A RoleID that GetPersonID cannot resolve is decided by CanAccessPerson with whatever
        ' person ID comes back.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.Edit) Then
            ' The argument layout mirrors the create call, with RoleID instead of iPersonID and ""
            ' in the second position again. The five address parts are Nothing because only
            ' Address is supplied.
            Return iCtcEntity._UpdateRoleContact(RoleID, "", Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' This is the split-address counterpart of UpdateRoleContact2, calling the same
    ''' iCtcEntity._UpdateRoleContact worker.
    ''' </summary>
    Public Function UpdateRoleContact3(RoleID As Integer, _
                                    Optional Organisation As String = Nothing, _
                                    Optional Designation As String = Nothing, _
                                    Optional Department As String = Nothing, _
                                    Optional AddrP1 As String = Nothing, _
                                    Optional AddrP2 As String = Nothing, _
                                    Optional AddrP3 As String = Nothing, _
                                    Optional AddrP4 As String = Nothing, _
                                    Optional AddrP5 As String = Nothing, _
                                    Optional City As String = Nothing, _
                                    Optional State As String = Nothing, _
                                    Optional Country As String = Nothing, _
                                    Optional PostalCode As String = Nothing, _
                                    Optional Tel1 As String = Nothing, _
                                    Optional Tel2 As String = Nothing, _
                                    Optional Fax As String = Nothing, _
                                    Optional Mobile As String = Nothing, _
                                    Optional Email1 As String = Nothing, _
                                    Optional Email2 As String = Nothing, _
                                    Optional Website1 As String = Nothing, _
                                    Optional Website2 As String = Nothing, _
                                    Optional InfoID As String = Nothing, _
                                    Optional ByRef strError As String = Nothing _
                                    ) As Integer
        ' This is the same role-to-person lookup and edit check used by every update function in
        ' the module.
        If CanAccessPerson(NZInt(IGWebAppSecure.GetCurrentLoginID, 0), GetPersonID(RoleID, Nothing), Permission.Edit) Then
            ' Address goes as Nothing and AddrP1 to AddrP5 carry the parts. Every other argument,
            ' including the fixed "", matches UpdateRoleContact2 position for position.
            Return iCtcEntity._UpdateRoleContact(RoleID, "", Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError = strError & "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

End Module

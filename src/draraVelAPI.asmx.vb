' Exposes draraVel routines as session-enabled web methods. Each method forwards its arguments to
' one draraVel function and returns that function's result unchanged. WSCreateRoleContact takes a
' person ID as its first argument, so a caller needs that ID before creating a role. The tag, data
' and creation methods fill some draraVel arguments with fixed values that web callers cannot set.
Imports System.Web.Services

<WebService(Namespace:="http://webservices.example/draraVel/draraVelAPI")> _
Public Class draraVelAPI
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' WebMethod(True) enables session state. The duplicate check itself is done by
    ''' draraVel.IsPotentialDup.
    ''' </summary>
    <WebMethod(True)> Public Function WSIsPotentialDuplicate(ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal DisplayName As String, ByVal PTel1 As String, ByVal PTel2 As String, ByVal PMobile As String, ByVal PFax As String, ByVal PEmail1 As String, ByVal PEmail2 As String, ByVal PWebsite1 As String, ByVal PWebsite2 As String, ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Mobile As String, ByVal Fax As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String) As Boolean
        ' All 23 string arguments are passed positionally in declaration order. Because they share
        ' one type, reordering either list would silently swap fields rather than fail to compile.
        Dim IsPotentialDup As Boolean = draraVel.IsPotentialDup(FirstName, MiddleName, LastName, DisplayName, PTel1, PTel2, PMobile, PFax, PEmail1, PEmail2, PWebsite1, PWebsite2, Organisation, Designation, Department, Tel1, Tel2, Mobile, Fax, Email1, Email2, Website1, Website2)
        Return IsPotentialDup
    End Function

    ''' <summary>
    ''' The caller's DataSet is passed ByRef and gains a new table, which GetPotentialDup fills.
    ''' A DS of Nothing throws here.
    ''' </summary>
    <WebMethod(True, BufferResponse:=True)> Public Function WSGetPotentialDuplicate(ByRef DS As DataSet) As Integer
        ' The new table goes at the end, so Count - 1 addresses it whatever the DataSet already
        ' holds. For example, a DataSet with two tables gets the new one at index 2.
        DS.Tables.Add(New DataTable)
        Dim intReturn As Integer = draraVel.GetPotentialDup(DS.Tables(DS.Tables.Count - 1))
        Return intReturn
    End Function


    <WebMethod(True)> Public Function WSCreatePersonContact(ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' strError is ByRef, so any message CreatePersonContact2 writes into it is returned to the
        ' caller along with the integer.
        Dim intReturn As Integer = draraVel.CreatePersonContact2(Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError)
        Return intReturn
    End Function

    <WebMethod(True)> Public Function WSCreateRoleContact(ByVal iPersonID As Integer, ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, ByVal Address As String, ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, ByRef strError As String) As Integer
        ' strError is passed through in the same way, and iPersonID links the role to an existing
        ' person.
        Dim intReturn As Integer = draraVel.CreateRoleContact2(iPersonID, Organisation, Designation, Department, Address, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Return intReturn
    End Function

    <WebMethod(True)> Public Function WSAddRoleTags(ByVal RoleID As Integer, ByVal TagName As String) As Integer
        ' The fourth argument is always Nothing here, so web callers cannot supply it.
        Dim intReturn As Integer = draraVel.AddRoleTags(RoleID, TagName, Nothing)
        Return intReturn
    End Function

    <WebMethod(True)> Public Function WSAddRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByVal FieldData As String) As Integer
        Dim intReturn As Integer = draraVel.AddRoleData(RoleID, FieldName, FieldData, Nothing)
        Return intReturn
    End Function

    <WebMethod(True)> Public Function WSCreateNewTag(ByVal TagName As String) As Integer
        ' The second and third arguments are fixed at 3 and "Default", so every tag created
        ' through this method gets the same values for them.
        Dim intReturn As Integer = draraVel.AddNewTags2(TagName, 3, "Default", Nothing)
        Return intReturn
    End Function

    <WebMethod(True)> Public Function WSCreateNewField(ByVal FieldName As String, ByVal FieldType As Integer) As Integer
        ' FieldType comes from the caller, while the "Default" argument and the trailing Nothing
        ' are fixed.
        Dim intReturn As Integer = draraVel.AddNewFields(FieldName, FieldType, "Default", Nothing)
        Return intReturn
    End Function

End Class

' Maintains external role contacts: it updates a person together with one of their roles, creates
' temporary roles, adds and removes paired relationships between roles, copies one role's address
' onto other roles of the same organisation, and deletes a person along with every record tied to
' their roles. Role-level updates first resolve the owning person from the role ID, write person
' fields through _UpdatePersonContact and role fields through iCtcEntity._UpdateRoleContact. All
' SQL is built as text and run through ExecSQLScalar, ExecSQLNonQuery or ExecSQLDR with a 240
' timeout. Failures are reported by appending to the ByRef strError string rather than by
' throwing, so callers must check both the return value and strError.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Security
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.DBNull
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports System.Drawing
Imports System.ComponentModel
Imports Telerik.Web.UI
Imports Telerik.Web.UI.Calendar
Imports Telerik.Web
Imports System.Web.Util
Imports System.Reflection
Imports System.Web.UI.Page
Imports System.Web.UI.HtmlControls.HtmlControl
Imports System.Web.HttpContext
Imports System.Web.Mail
Imports System.Web.HttpRequest
Imports System.Web.HttpServerUtility
Imports System.Web.HttpRuntime

Imports AdvancedIntellect.Ssl

Imports IGWebAppSecure
Imports System.Web.UI.ClientScriptManager
Imports JsonFx.Json

Partial Public Module draraVel

#Region "External Role Contacts"

#Region "Function: Create/Update Person Roles"
    '   20090918
    Private Function _UpdatePersonRoleContact(ByVal RoleID As Integer, ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, ByVal TemplateID As String, ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, ByVal Address As String, ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, ByRef strError As String) As Integer

        ' The result is the sum of the person update and the role update. For example, 1 from each
        ' gives 2, so the total alone does not show which half failed.
        Dim strResult, strFinal As Integer
        Dim iPersonID As Integer

        ' The person is looked up from the role first because name, sex and birthday live on the
        ' person record. strError is passed along so any lookup message accumulates with later
        ' ones.
        iPersonID = _GetPersonID(RoleID, strError)

        strFinal = _UpdatePersonContact(iPersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, Nothing, Nothing, Nothing)

        ' The single Address field is passed here and the five address-part arguments go as
        ' Nothing. The second argument is also Nothing.
        strResult = iCtcEntity._UpdateRoleContact(RoleID, Nothing, Organisation, Designation, Department, Address, Nothing, Nothing, Nothing, Nothing, Nothing, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)

        strFinal = strFinal + strResult

        Return strFinal
    End Function
#End Region

#Region "Function: Create/Update Person Roles 2 (with Role address p1 to p5)"
    ''' <summary>
    ''' Same flow as _UpdatePersonRoleContact, except that the role address arrives split into five
    ''' parts instead of one Address string.
    ''' </summary>
    Private Function _UpdatePersonRoleContact2(ByVal RoleID As Integer, ByVal Title As String, ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal Suffix As String, ByVal DisplayName As String, ByVal Sex As String, ByVal BirthdayDD As String, ByVal BirthdayMM As String, ByVal BirthdayYY As String, ByVal Remarks As String, ByVal LoginID As String, ByVal TemplateID As String, ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, ByVal AddrP1 As String, ByVal AddrP2 As String, ByVal AddrP3 As String, ByVal AddrP4 As String, ByVal AddrP5 As String, ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, ByRef strError As String) As Integer

        Dim strResult, strFinal As Integer
        Dim iPersonID As Integer

        iPersonID = _GetPersonID(RoleID, strError)

        strFinal = _UpdatePersonContact(iPersonID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, BirthdayDD, BirthdayMM, BirthdayYY, Remarks, LoginID, TemplateID, strError, Nothing, Nothing, Nothing)

        ' Here the single Address argument is Nothing and the parts AddrP1 to AddrP5 carry the
        ' address. The second argument is "" rather than Nothing as in the other variant.
        strResult = iCtcEntity._UpdateRoleContact(RoleID, "", Organisation, Designation, Department, Nothing, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)

        strFinal = strFinal + strResult

        Return strFinal
    End Function

#End Region

#Region "Function: Temp Roles"
    '   20090918
    Private Function _CreateRoleTempContact(ByVal iPersonID As Integer, ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, ByVal Address As String, ByVal AddrP1 As String, ByVal AddrP2 As String, ByVal AddrP3 As String, ByVal AddrP4 As String, ByVal AddrP5 As String, ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, ByVal Email1 As String, ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String, ByVal InfoID As String, ByRef strError As String) As Integer
        ' Inserts one row into tblCtcTempRoles for the given person and returns its new identity.
        ' Each string argument that is Nothing becomes SQL NULL, while an empty string is quoted
        ' and stored as an empty value. InfoID is written only if IsNumeric accepts it; otherwise
        ' it becomes NULL. CreatedBy is the current login.
        Dim strSQL As String
        Dim iRoleID As Integer
        Dim LoginID As Integer
        strSQL = "INSERT INTO tblCtcTempRoles (PersonID, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, CreatedBy) " & _
                "VALUES(" & iPersonID & ", " & _
                    IIf(Organisation Is Nothing, "NULL", SQLQuotes2(Organisation, DBType.DBStringN)) & ", " & _
                    IIf(Designation Is Nothing, "NULL", SQLQuotes2(Designation, DBType.DBStringN)) & ", " & _
                    IIf(Department Is Nothing, "NULL", SQLQuotes2(Department, DBType.DBStringN)) & ", " & _
                    IIf(Address Is Nothing, "NULL", SQLQuotes2(Address, DBType.DBStringN)) & ", " & _
                    IIf(AddrP1 Is Nothing, "NULL", SQLQuotes2(AddrP1, DBType.DBStringN)) & ", " & _
                    IIf(AddrP2 Is Nothing, "NULL", SQLQuotes2(AddrP2, DBType.DBStringN)) & ", " & _
                    IIf(AddrP3 Is Nothing, "NULL", SQLQuotes2(AddrP3, DBType.DBStringN)) & ", " & _
                    IIf(AddrP4 Is Nothing, "NULL", SQLQuotes2(AddrP4, DBType.DBStringN)) & ", " & _
                    IIf(AddrP5 Is Nothing, "NULL", SQLQuotes2(AddrP5, DBType.DBStringN)) & ", " & _
                    IIf(City Is Nothing, "NULL", SQLQuotes2(City, DBType.DBStringN)) & ", " & _
                    IIf(State Is Nothing, "NULL", SQLQuotes2(State, DBType.DBStringN)) & ", " & _
                    IIf(Country Is Nothing, "NULL", SQLQuotes2(Country, DBType.DBStringN)) & ", " & _
                    IIf(PostalCode Is Nothing, "NULL", SQLQuotes2(PostalCode, DBType.DBStringN)) & ", " & _
                    IIf(Tel1 Is Nothing, "NULL", SQLQuotes2(Tel1, DBType.DBStringN)) & ", " & _
                    IIf(Tel2 Is Nothing, "NULL", SQLQuotes2(Tel2, DBType.DBStringN)) & ", " & _
                    IIf(Fax Is Nothing, "NULL", SQLQuotes2(Fax, DBType.DBStringN)) & ", " & _
                    IIf(Mobile Is Nothing, "NULL", SQLQuotes2(Mobile, DBType.DBStringN)) & ", " & _
                    IIf(Email1 Is Nothing, "NULL", SQLQuotes2(Email1, DBType.DBStringN)) & ", " & _
                    IIf(Email2 Is Nothing, "NULL", SQLQuotes2(Email2, DBType.DBStringN)) & ", " & _
                    IIf(Website1 Is Nothing, "NULL", SQLQuotes2(Website1, DBType.DBStringN)) & ", " & _
                    IIf(Website2 Is Nothing, "NULL", SQLQuotes2(Website2, DBType.DBStringN)) & ", " & _
                    IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL") & ", " & _
                    IGWebAppSecure.GetCurrentLoginID & "); " & _
                "SELECT SCOPE_IDENTITY() as RoleID;"

        ' The INSERT and SELECT SCOPE_IDENTITY() run in one batch, so the scalar returned is the
        ' new row's identity. NZInt turns a missing or non-numeric result into 0, which is treated
        ' as failure. Exit Function then returns the Integer default of 0.
        iRoleID = NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)
        If iRoleID = 0 Then
            strError &= "Error updating records into tblCtcRoles (Personal)."
            Exit Function
        Else
            ' Cached recipient strings are dropped under both keys, by login ID if the person has
            ' a login and by person ID, so the next read rebuilds them including the new role.
            LoginID = GetLoginID(iPersonID)
            If LoginID > 0 Then
                If System.Web.HttpContext.Current.Cache("RolecipientString" & LoginID) IsNot Nothing Then System.Web.HttpContext.Current.Cache.Remove("RolecipientString" & LoginID)
            End If
            If System.Web.HttpContext.Current.Cache("RolecipientStringP" & iPersonID) IsNot Nothing Then System.Web.HttpContext.Current.Cache.Remove("RolecipientStringP" & iPersonID)
        End If

        Return iRoleID
    End Function
#End Region

#Region "Function: Relationship Add / Delete"
    ''' <summary>
    ''' Writes two mirrored rows in one batch: A to B with RelKeyAB and RelDataAB, and B to A with
    ''' RelKeyBA and RelDataBA. Both rows share one LinkID, so _RelationshipRemove deletes the pair
    ''' with a single call.
    ''' </summary>
    Private Function _RelationshipAdd(ByVal RoleID_A As Integer, ByVal RoleID_B As Integer, ByVal RelLookUpID As Integer, ByVal RelDataAB As String, ByVal RelDataBA As String, ByRef strError As String) As Integer
        Dim strSQL As String
        Dim LinkID As String

        Dim strOutList As String
        Dim strKeyAB, strKeyBA As String
        Dim strSexA, strSexB As String
        Dim ArrOut() As String
        Dim Result As Integer

        strOutList = _GetRelation(RelLookUpID)
        ' The lookup must return four pipe-separated fields. If there is no set-up row, or either
        ' key column is NULL, the SQL concatenation yields NULL and NZStr gives "". Split
        ' then returns one element, and the function stops with an error.
        ArrOut = Split(strOutList, "|")
        If UBound(ArrOut) < 3 Then
            strError &= "Error reading relationship set-up from tblCtcRelationSetUp."
            Exit Function
        End If
        strKeyAB = NZStr(ArrOut(0), "")
        strKeyBA = NZStr(ArrOut(1), "")
        strSexA = NZStr(ArrOut(2), "")
        strSexB = NZStr(ArrOut(3), "")

        ' For example, RoleID_A = 12, RoleID_B = 34 and strKeyAB = "X" give LinkID "12;34;X". The
        ' same string is stored on both directional rows.
        LinkID = RoleID_A & ";" & RoleID_B & ";" & strKeyAB

        strSQL = "INSERT INTO tblCtcRelationships (RoleID_A, RoleID_B, RelKeyAB,RelData, LinkID) " & _
                "VALUES(" & RoleID_A & ", " & RoleID_B & ", " & SQLQuotes(strKeyAB, DBType.DBStringN) & "," & _
                    IIf(RelDataAB Is Nothing, "NULL", SQLQuotes2(RelDataAB, DBType.DBStringN)) & ", " & _
                    IIf(LinkID Is Nothing, "NULL", SQLQuotes2(LinkID, DBType.DBStringN)) & ");"

        strSQL &= "INSERT INTO tblCtcRelationships (RoleID_A, RoleID_B,RelKeyAB ,RelData, LinkID) " & _
                "VALUES(" & RoleID_B & ", " & RoleID_A & "," & SQLQuotes(strKeyBA, DBType.DBStringN) & ", " & _
                    IIf(RelDataBA Is Nothing, "NULL", SQLQuotes2(RelDataBA, DBType.DBStringN)) & ", " & _
                    IIf(LinkID Is Nothing, "NULL", SQLQuotes2(LinkID, DBType.DBStringN)) & ");"

        ' These gender updates run immediately, before the relationship batch executes below. They
        ' therefore persist even if the insert then fails. An empty sex field from the set-up
        ' means the person is left unchanged.
        If strSexA <> "" Then _UpdateGender(strSexA, RoleID_A)
        If strSexB <> "" Then _UpdateGender(strSexB, RoleID_B)

        ' The result is whatever ExecSQLNonQuery reports for the two-INSERT batch. A result of 0
        ' is treated as failure, and the function then returns its default of 0 with strError
        ' extended.
        Result = NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), 0)
        If Result = 0 Then
            strError &= "Error inserting records into tblCtcRelationships."
            Exit Function
        End If

        Return Result
    End Function
    ''' <summary>
    ''' Deletes every row carrying this LinkID, which covers both directions written by
    ''' _RelationshipAdd. An unknown LinkID deletes nothing and is reported as an error. If strError
    ''' was Nothing, VB string concatenation still yields just the message.
    ''' </summary>
    Private Function _RelationshipRemove(ByVal LinkID As String, Optional ByRef strError As String = Nothing) As Integer
        Dim strSQL As String
        Dim Result As Integer

        strSQL = "DELETE FROM tblCtcRelationships WHERE LinkID=" & SQLQuotes(LinkID, DBType.DBStringN)
        Result = NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), 0)

        If Result = 0 Then
            strError &= "Error in deleting records into tblCtcRelationships."
            Exit Function
        End If

        Return Result
    End Function
    Private Function _GetRelation(ByVal RelLookUpID As Integer) As String
        Dim strSQL As String
        ' Returns one string of four pipe-separated fields: KeyAB, KeyBA, SexA and SexB. The sex
        ' columns are wrapped in ISNULL so a missing sex gives an empty field rather than nulling
        ' the whole string. If no set-up row exists, NZStr gives "".
        strSQL = "SELECT RelKeyAB +'|'+ RelKeyBA +'|'+ ISNULL(RelSexA,'') +'|'+ ISNULL(RelSexB,'') as Relationship FROM tblCtcRelationSetUp" &
                    " WHERE RelLookUpID= " & RelLookUpID

        Return NZStr(ExecSQLScalar(strSQL, 240, False, ""), "")
    End Function
    ''' <summary>
    ''' Sets Sex on the person that owns the role. Single quotes in the value are doubled so it fits
    ''' inside the SQL literal. If the person lookup gives nothing, NZInt makes the ID 0. The
    ''' affected row count is returned but _RelationshipAdd ignores it.
    ''' </summary>
    Private Function _UpdateGender(ByVal Gender As String, ByVal RoleID As Integer) As Integer
        Dim strSQL As String
        Dim Result As Integer
        Dim PersonID As Integer
        PersonID = NZInt(GetPersonID(RoleID, Nothing), 0)
        strSQL = "UPDATE tblCtcPersons SET Sex='" & Replace(Gender, "'", "''") & "' WHERE PersonID=" & PersonID
        Result = NZInt(ExecSQLNonQuery(strSQL, 240, False, ""), 0)
        Return Result
    End Function

#End Region

#Region "Function: Sync Organisation with Address"
    ''' <summary>
    ''' Runs only when the current login has Edit permission on the role's person. Otherwise the
    ''' function falls through without a Return and yields 0, and strError is not written.
    ''' </summary>
    Private Function _SyncOrganisationAddress(ByVal RoleID As Integer, ByRef strError As String) As Integer
        If CanAccessPerson(IGWebAppSecure.GetCurrentLoginID, GetPersonID(RoleID, Nothing), Permission.Edit) Then
            ' This is a self-join: ORoles is the source role given by RoleID, and the update
            ' target is every other role whose Organisation text equals the source's, provided
            ' that text is non-empty. For example, if role 5 and roles 7 and 9 share one
            ' organisation, roles 7 and 9 receive role 5's address, city, state, country and
            ' postcode, and role 5 is unchanged.
            Dim SQLMain As String = "UPDATE tblCtcRoles" & _
                                    " SET Address = ORoles.Address, AddrP1 = ORoles.AddrP1, AddrP2 = ORoles.AddrP2, AddrP3 = ORoles.AddrP3, AddrP4 = ORoles.AddrP4, AddrP5 = ORoles.AddrP5, City = ORoles.City, State = ORoles.State, Country = ORoles.Country, PostalCode = ORoles.PostalCode" & _
                                    " FROM tblCtcRoles " & _
                                    " INNER JOIN tblCtcRoles ORoles ON tblCtcRoles.Organisation = ORoles.Organisation AND LEN(ISNULL(ORoles.Organisation,'')) > 0 AND ORoles.RoleID = " & RoleID & _
                                    " AND tblCtcRoles.RoleID <> " & RoleID
            Return ExecSQLNonQuery(SQLMain, 240, False, "")
        End If
    End Function

#End Region

#Region "Function: Delete Person Contact"

    ''' <summary>
    ''' Removes a person and everything linked to their roles. Link tables are cleared first, with
    ''' their counters adjusted, then the person's security rows, and finally the role tables and
    ''' the person row. Result sums the affected rows across the steps.
    ''' </summary>
    Private Function _DeletePersonContact(ByVal PersonID As Integer, ByRef strError As String) As Integer
        Dim strSQL As String
        Dim Result As Integer = 0
        Dim dt As DataTable
        Dim iResult As Integer
        Dim r As DataRow
        Dim iLoginID As Integer

        Dim RolecipientString As String

        ' The return value is used directly after WHERE in each query below, so it must be a SQL
        ' condition selecting the person's roles by RoleID.
        RolecipientString = _GenerateRolecipientStringFromPersonID(PersonID, "RoleID", -1)

        iLoginID = GetLoginID(PersonID)

        If iLoginID > 0 Then
            ' If the person has a login, UpdateUser is called with "D". A failure here only
            ' appends a message; the deletion continues regardless.
            If UpdateUser(CStr(iLoginID), Nothing, "D", Nothing) Then
            Else
                strError &= "Error updating tblSecLogins records.<br>"
            End If
        End If

        'tblCtcURLCountRoles
        strSQL = "SELECT DISTINCT URLID FROM tblCtcURLCountRoles WHERE " & RolecipientString
        dt = New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")
        ' For each URL the person's roles touched, their count rows are deleted and HitCount is
        ' lowered by exactly the number deleted. For example, 3 rows removed for one URLID reduce
        ' its HitCount by 3.
        For Each r In dt.Rows
            strSQL = "DELETE FROM tblCtcURLCountRoles WHERE URLID = " & NZInt(r("URLID"), 0) & " AND " & RolecipientString
            iResult = ExecSQLNonQuery(strSQL, 240, False, "")
            Result += iResult
            strSQL = "UPDATE tblCtcURLCount SET HitCount = HitCount - " & iResult & " WHERE URLID = " & NZInt(r("URLID"), 0)
            Result += ExecSQLNonQuery(strSQL, 240, False, "")
        Next
        dt = Nothing

        'tblCtcSpecialDatesRoles
        strSQL = "SELECT DISTINCT SDID FROM tblCtcSpecialDatesRoles WHERE " & RolecipientString
        dt = New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")
        ' For each special date, the role rows are removed first. Then matching tblCtcContactInfo
        ' rows for that date's contact are deleted, and the contact's RecCount is reduced by the
        ' number of special-date role rows just removed.
        For Each r In dt.Rows
            strSQL = "DELETE FROM tblCtcSpecialDatesRoles WHERE SDID = " & NZInt(r("SDID"), 0) & " AND " & RolecipientString
            iResult = ExecSQLNonQuery(strSQL, 240, False, "")
            Result += iResult
            strSQL = "DELETE FROM tblCtcContactInfo WHERE " & RolecipientString & " AND ContactID IN (SELECT ContactID FROM tblCtcSpecialDates WHERE SDID = " & NZInt(r("SDID"), 0) & ");" & _
                                "UPDATE tblCtcContact SET RecCount = RecCount - " & iResult & " FROM tblCtcContact INNER JOIN tblCtcSpecialDates ON tblCtcContact.ContactID = tblCtcSpecialDates.ContactID WHERE SDID = " & NZInt(r("SDID"), 0) & ";"
            Result += ExecSQLNonQuery(strSQL, 240, False, "")
        Next
        dt = Nothing

        'tblCtcContactInfo
        strSQL = "SELECT DISTINCT ContactID FROM tblCtcContactInfo WHERE " & RolecipientString
        dt = New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")
        ' Handles contact info left after the special-date pass, lowering each contact's RecCount
        ' by the rows deleted for that ContactID.
        For Each r In dt.Rows
            strSQL = "DELETE FROM tblCtcContactInfo WHERE ContactID = " & NZInt(r("ContactID"), 0) & " AND " & RolecipientString
            iResult = ExecSQLNonQuery(strSQL, 240, False, "")
            Result += iResult
            strSQL = "UPDATE tblCtcContact SET RecCount = RecCount - " & iResult & " WHERE ContactID = " & NZInt(r("ContactID"), 0)
            Result += ExecSQLNonQuery(strSQL, 240, False, "")
        Next
        dt = Nothing

        'tblCtcTempContactInfo
        strSQL = "SELECT DISTINCT TempCID FROM tblCtcTempContactInfo WHERE " & RolecipientString
        dt = New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")
        ' Same pattern as the contact-info pass, applied to the temporary contact tables and their
        ' RecCount.
        For Each r In dt.Rows
            strSQL = "DELETE FROM tblCtcTempContactInfo WHERE TempCID = " & NZInt(r("TempCID"), 0) & " AND " & RolecipientString
            iResult = ExecSQLNonQuery(strSQL, 240, False, "")
            Result += iResult
            strSQL = "UPDATE tblCtcTempContact SET RecCount = RecCount - " & iResult & " WHERE TempCID = " & NZInt(r("TempCID"), 0)
            Result += ExecSQLNonQuery(strSQL, 240, False, "")
        Next
        dt = Nothing

        ' The row count of this delete is not added to Result.
        strSQL = "DELETE FROM tblCtcPersonSecurity WHERE PersonID = " & PersonID & ";"
        ExecSQLNonQuery(strSQL, 240, False, "")

        ' Dependent role tables are cleared before tblCtcRoles, and the role rows before the
        ' person row. The person row is stamped with the current login and time in the same batch,
        ' immediately before it is deleted.
        strSQL = "DELETE FROM tblCtcTempDup WHERE " & RolecipientString & _
                        ";DELETE FROM tblCtcShortlist WHERE " & RolecipientString & _
                        ";DELETE FROM tblCtcRoleTags WHERE " & RolecipientString & _
                        ";DELETE FROM tblCtcRoleData WHERE " & RolecipientString & _
                        ";DELETE FROM tblCtcRoles WHERE " & RolecipientString & _
                        ";UPDATE tblCtcPersons SET ModifiedBy=" & IGWebAppSecure.GetCurrentLoginID & ", ModifiedDate=GETDATE() WHERE PersonID=" & PersonID & _
                        ";DELETE FROM tblCtcPersons WHERE PersonID = " & PersonID & ";"
        Result += ExecSQLNonQuery(strSQL, 240, False, "")

        ' An error is reported only when no step changed any row. A partial deletion therefore
        ' still returns a non-zero count without an error message.
        If Result = 0 Then
            strError &= "Error deleting contact. Please inform the system administrator.<br>"
        End If
        Return Result
    End Function
#End Region

#End Region

End Module

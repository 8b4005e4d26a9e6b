' Creates and updates contact-role rows in tblCtcRoles for a person entity. The two public
' functions check edit permission, then pass every field to the Friend workers. The workers build
' one SQL string and run it. A denied call only appends an HTML message to strError and returns 0.
' Creation inserts all columns, maps Nothing to NULL, reads back the new RoleID and clears the
' person's cached recipient strings. Updating writes only the columns whose argument is not
' Nothing and turns an empty string into NULL, so a caller can either leave a field alone or blank
' it.
Imports System.Web

Public Module iCtcEntity

#Region "RoleContact"

    ''' <summary>
    ''' Public entry for adding a role. Permission is checked against the target entity through
    ''' HavePersonPermission. When permission is denied, the function reaches End Function without a
    ''' Return, so VB yields the Integer default 0, the same value _CreateRoleContact uses for
    ''' failure.
    ''' </summary>
    Public Function CreateEntityRoleContact(ByVal EntityID As Integer, _
                                     Optional ByVal OrgType As String = Nothing, _
                                     Optional ByVal Organisation As String = Nothing, Optional ByVal Designation As String = Nothing, Optional ByVal Department As String = Nothing, _
                                     Optional ByVal Address As String = Nothing, _
                                     Optional ByVal AddrP1 As String = Nothing, Optional ByVal AddrP2 As String = Nothing, Optional ByVal AddrP3 As String = Nothing, Optional ByVal AddrP4 As String = Nothing, Optional ByVal AddrP5 As String = Nothing, _
                                     Optional ByVal City As String = Nothing, Optional ByVal State As String = Nothing, Optional ByVal Country As String = Nothing, Optional ByVal PostalCode As String = Nothing, _
                                     Optional ByVal Tel1 As String = Nothing, Optional ByVal Tel2 As String = Nothing, Optional ByVal Fax As String = Nothing, Optional ByVal Mobile As String = Nothing, _
                                     Optional ByVal Email1 As String = Nothing, Optional ByVal Email2 As String = Nothing, _
                                     Optional ByVal Website1 As String = Nothing, Optional ByVal Website2 As String = Nothing, _
                                     Optional ByVal InfoID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer

        If HavePersonPermission(EntityID, Permission.Edit) = True Then
            Return _CreateRoleContact(EntityID, OrgType, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            ' The message ends in an HTML line break and is appended rather than assigned, so
            ' strError can collect several messages across calls.
            strError &= "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    Public Function UpdateEntityRoleContact(ByVal RoleID As Integer, _
                                     Optional ByVal OrgType As String = Nothing, _
                                     Optional ByVal Organisation As String = Nothing, Optional ByVal Designation As String = Nothing, Optional ByVal Department As String = Nothing, _
                                     Optional ByVal Address As String = Nothing, _
                                     Optional ByVal AddrP1 As String = Nothing, Optional ByVal AddrP2 As String = Nothing, Optional ByVal AddrP3 As String = Nothing, Optional ByVal AddrP4 As String = Nothing, Optional ByVal AddrP5 As String = Nothing, _
                                     Optional ByVal City As String = Nothing, Optional ByVal State As String = Nothing, Optional ByVal Country As String = Nothing, Optional ByVal PostalCode As String = Nothing, _
                                     Optional ByVal Tel1 As String = Nothing, Optional ByVal Tel2 As String = Nothing, Optional ByVal Fax As String = Nothing, Optional ByVal Mobile As String = Nothing, _
                                     Optional ByVal Email1 As String = Nothing, Optional ByVal Email2 As String = Nothing, _
                                     Optional ByVal Website1 As String = Nothing, Optional ByVal Website2 As String = Nothing, _
                                     Optional ByVal InfoID As String = Nothing, Optional ByRef strError As String = Nothing) As Integer

        ' Unlike creation, this check resolves the owning person from RoleID with GetPersonID and
        ' tests the current login against that person. NZInt supplies 0 when no login ID is
        ' available. A denied call also returns 0.
        If CanAccessPerson(NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), GetPersonID(RoleID, Nothing), Permission.Edit) = True Then
            Return _UpdateRoleContact(RoleID, OrgType, Organisation, Designation, Department, Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, City, State, Country, PostalCode, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, strError)
        Else
            strError &= "You do not have sufficient permission to edit this record.<br>"
        End If
    End Function

    ''' <summary>
    ''' Insert worker with no permission check of its own, so callers must check first. It returns
    ''' the new RoleID, or 0 with a message added to strError.
    ''' </summary>
    Friend Function _CreateRoleContact(ByVal EntityID As Integer, _
                                     ByVal OrgType As String, _
                                     ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, _
                                     ByVal Address As String, _
                                     ByVal AddrP1 As String, ByVal AddrP2 As String, ByVal AddrP3 As String, ByVal AddrP4 As String, ByVal AddrP5 As String, _
                                     ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, _
                                     ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, _
                                     ByVal Email1 As String, ByVal Email2 As String, _
                                     ByVal Website1 As String, ByVal Website2 As String, _
                                     ByVal InfoID As String, ByRef strError As String) As Integer

        Dim strSQL As String
        Dim objValue As Object
        Dim RoleID As Integer

        ' The column list and the VALUES list match by position, so an added column must go into
        ' both at the same place. Nothing becomes NULL, while an empty string still goes through
        ' SQLQuotes2. VB's IIf evaluates both branches, so SQLQuotes2 runs even for Nothing
        ' arguments. InfoID is written only when IsNumeric accepts it: "42" gives 42, while "abc"
        ' or Nothing gives NULL. The trailing SELECT SCOPE_IDENTITY() in the same batch returns
        ' the identity of the row just inserted.
        strSQL = "INSERT INTO tblCtcRoles (PersonID, OrgType, Organisation, Designation, Department, " & _
                "Address, AddrP1, AddrP2, AddrP3, AddrP4, AddrP5, " & _
                "City, State, Country, PostalCode, " & _
                "Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, InfoID, CreatedBy) " & _
                "VALUES(" & EntityID & ", " & _
                IIf(OrgType Is Nothing, "NULL", SQLQuotes2(OrgType, DBType.DBStringN)) & ", " & _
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
                IGWebAppSecure.Main.GetCurrentLoginID() & "); " & _
                "SELECT SCOPE_IDENTITY() as RoleID;"

        objValue = ExecSQLScalar(strSQL, 240, False, "")
        ' NZInt falls back to 0 when the scalar cannot be used, which makes 0 the single failure
        ' signal tested next.
        RoleID = NZInt(objValue, 0)

        If RoleID = 0 Then
            ' Creation failures are reported here without throwing. Exceptions from ExecSQLScalar
            ' are not caught in this function, though.
            strError &= "Error updating records into tblCtcRoles."
        Else
            ' Cached recipient strings are kept under two keys: one by the entity's login ID, and
            ' one with a P suffix by the entity ID itself. Both are removed after a successful
            ' insert, but the login-keyed entry only when GetLoginID returns a positive ID.
            Dim CtcID As Integer = GetLoginID(EntityID)
            If CtcID > 0 Then
                If HttpContext.Current.Cache.Item("RolecipientString" & CtcID) IsNot Nothing Then HttpContext.Current.Cache.Remove("RolecipientString" & CtcID) : '## Clear cache
            End If
            ' This entry is removed whether or not the entity has a login ID.
            If HttpContext.Current.Cache.Item("RolecipientStringP" & EntityID) IsNot Nothing Then HttpContext.Current.Cache.Remove("RolecipientStringP" & EntityID) : '## Clear cache
        End If

        Return RoleID
    End Function

    ''' <summary>
    ''' Partial-update worker. An argument left as Nothing keeps its column unchanged, and an empty
    ''' string clears the column to NULL. Like the insert worker, it does no permission check.
    ''' </summary>
    Friend Function _UpdateRoleContact(ByVal RoleID As Integer, _
                                      ByVal OrgType As String, _
                                      ByVal Organisation As String, ByVal Designation As String, ByVal Department As String, _
                                      ByVal Address As String, _
                                      ByVal AddrP1 As String, ByVal AddrP2 As String, ByVal AddrP3 As String, ByVal AddrP4 As String, ByVal AddrP5 As String, _
                                      ByVal City As String, ByVal State As String, ByVal Country As String, ByVal PostalCode As String, _
                                      ByVal Tel1 As String, ByVal Tel2 As String, ByVal Fax As String, ByVal Mobile As String, _
                                      ByVal Email1 As String, ByVal Email2 As String, _
                                      ByVal Website1 As String, ByVal Website2 As String, _
                                      ByVal InfoID As String, ByRef strError As String) As Integer


        Dim strSQL As String
        Dim strUpdate As String

        ' Any runtime error while building or running the statement jumps to ErrorHandler, which
        ' returns 0 instead of raising.
        On Error GoTo ErrorHandler

        ' Each supplied field adds a fragment that starts with ", ", so the string is a comma-led
        ' run of assignments. Fragment order does not matter to SQL, but the leading separator
        ' does. For InfoID, Nothing skips the column, and any non-numeric text, including an empty
        ' string, writes NULL.
        strUpdate = _
                    IIf(Organisation Is Nothing, "", ", Organisation = " & IIf(Organisation = "", "NULL", SQLQuotes2(Organisation, DBType.DBStringN))) & _
                    IIf(OrgType Is Nothing, "", ", OrgType = " & IIf(OrgType = "", "NULL", SQLQuotes2(OrgType, DBType.DBStringN))) & _
                    IIf(Designation Is Nothing, "", ", Designation = " & IIf(Designation = "", "NULL", SQLQuotes2(Designation, DBType.DBStringN))) & _
                    IIf(Department Is Nothing, "", ", Department = " & IIf(Department = "", "NULL", SQLQuotes2(Department, DBType.DBStringN))) & _
                    IIf(Address Is Nothing, "", ", Address = " & IIf(Address = "", "NULL", SQLQuotes2(Address, DBType.DBStringN))) & _
                    IIf(AddrP1 Is Nothing, "", ", AddrP1 = " & IIf(AddrP1 = "", "NULL", SQLQuotes2(AddrP1, DBType.DBStringN))) & _
                    IIf(AddrP2 Is Nothing, "", ", AddrP2 = " & IIf(AddrP2 = "", "NULL", SQLQuotes2(AddrP2, DBType.DBStringN))) & _
                    IIf(AddrP3 Is Nothing, "", ", AddrP3 = " & IIf(AddrP3 = "", "NULL", SQLQuotes2(AddrP3, DBType.DBStringN))) & _
                    IIf(AddrP4 Is Nothing, "", ", AddrP4 = " & IIf(AddrP4 = "", "NULL", SQLQuotes2(AddrP4, DBType.DBStringN))) & _
                    IIf(AddrP5 Is Nothing, "", ", AddrP5 = " & IIf(AddrP5 = "", "NULL", SQLQuotes2(AddrP5, DBType.DBStringN))) & _
                    IIf(City Is Nothing, "", ", City = " & IIf(City = "", "NULL", SQLQuotes2(City, DBType.DBStringN))) & _
                    IIf(State Is Nothing, "", ", State = " & IIf(State = "", "NULL", SQLQuotes2(State, DBType.DBStringN))) & _
                    IIf(Country Is Nothing, "", ", Country = " & IIf(Country = "", "NULL", SQLQuotes2(Country, DBType.DBStringN))) & _
                    IIf(PostalCode Is Nothing, "", ", PostalCode = " & IIf(PostalCode = "", "NULL", SQLQuotes2(PostalCode, DBType.DBStringN))) & _
                    IIf(Tel1 Is Nothing, "", ", Tel1 = " & IIf(Tel1 = "", "NULL", SQLQuotes2(Tel1, DBType.DBStringN))) & _
                    IIf(Tel2 Is Nothing, "", ", Tel2 = " & IIf(Tel2 = "", "NULL", SQLQuotes2(Tel2, DBType.DBStringN))) & _
                    IIf(Fax Is Nothing, "", ", Fax = " & IIf(Fax = "", "NULL", SQLQuotes2(Fax, DBType.DBStringN))) & _
                    IIf(Mobile Is Nothing, "", ", Mobile = " & IIf(Mobile = "", "NULL", SQLQuotes2(Mobile, DBType.DBStringN))) & _
                    IIf(Email1 Is Nothing, "", ", Email1 = " & IIf(Email1 = "", "NULL", SQLQuotes2(Email1, DBType.DBStringN))) & _
                    IIf(Email2 Is Nothing, "", ", Email2 = " & IIf(Email2 = "", "NULL", SQLQuotes2(Email2, DBType.DBStringN))) & _
                    IIf(Website1 Is Nothing, "", ", Website1 = " & IIf(Website1 = "", "NULL", SQLQuotes2(Website1, DBType.DBStringN))) & _
                    IIf(Website2 Is Nothing, "", ", Website2 = " & IIf(Website2 = "", "NULL", SQLQuotes2(Website2, DBType.DBStringN))) & _
                    IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL"))

        ' A length above 2 means at least one fragment is present, and Mid from position 3 drops
        ' the leading comma and space. Example: if only City is given, strUpdate is ", City =
        ' <quoted>" and the statement becomes SET City = <quoted>, ModifiedBy = <login>,
        ' ModifiedDate = GETDATE() WHERE RoleID = <RoleID>.
        If Len(strUpdate) > 2 Then
            ' ModifiedBy and ModifiedDate are added only when some field changes, so a call with
            ' every argument Nothing leaves the audit columns untouched.
            strSQL = "UPDATE tblCtcRoles SET " & Mid(strUpdate, 3) & _
                      ", ModifiedBy = " & IGWebAppSecure.Main.GetCurrentLoginID() & _
                      ", ModifiedDate = GETDATE() WHERE RoleID = " & RoleID

            ' The result of ExecSQLNonQuery is returned unchanged as this function's result.
            Return ExecSQLNonQuery(strSQL, 240, False, "")
        End If
        ' Reached when no field was supplied. No SQL runs, and the function returns the Integer
        ' default 0 without adding to strError.
        Exit Function

ErrorHandler:
        _UpdateRoleContact = 0
        ' Callers get 0 both here and when nothing was supplied, and only the text in strError
        ' tells the two apart.
        strError &= "Error updating records into tblCtcRoles."
    End Function


#End Region

End Module

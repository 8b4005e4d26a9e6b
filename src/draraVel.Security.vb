' Contact-security helpers for a web app, working through SQL strings run by shared data helpers.
' They build role-filter fragments, resolve the current person and check contact, contact-info and
' schedule permissions with a fallback to contact-admin status. They also copy template
' permissions onto contacts, rebuild group and role permissions, and create, edit and delete
' schedule rows and reminders. State is shared through the ASP.NET Cache keys "RolecipientStringP"
' & PersonID and "iCtcTNSM", and the session keys "CurPersonID" and "recipientstring". Most
' failures are appended to the ByRef strError as HTML lines ending in <br> rather than thrown.
Imports System.Net.Mail
Imports System.Web
Imports System.Web.HttpContext
Imports System.Web.UI
Imports iControls
Imports System.Web.UI.WebControls
Imports IGWebAppSecure
Imports System.Drawing
Imports System.Drawing.Color
Imports Telerik.Web.UI

Partial Public Module draraVel

    ''' <summary>
    ''' Builds a SQL filter listing the person's roles from vwCtcPRoles. Rows 3, 7 and 12 give ", 3,
    ''' 7, 12"; Mid(...,3) drops the leading comma and space, so the result is "RoleID IN (3, 7,
    ''' 12)". With no rows the result is "RoleID IN (" &amp; DefaultRoleID &amp; ")", which by
    ''' default is "RoleID IN (-1)". The fragment is cached per PersonID with the plain RoleID
    ''' column name.
    ''' </summary>
    Private Function _GenerateRolecipientStringFromPersonID(ByVal PersonID As Integer,
                                                            Optional ByVal FieldName As String = "RoleID",
                                                            Optional ByVal DefaultRoleID As Integer = -1) As String
        Dim strRolecipientString As String

        If Current.Cache("RolecipientStringP" & PersonID) Is Nothing Then

            Dim strSQL As String
            Dim dtRoles As DataTable
            Dim strRoleIDs As String
            Dim drRow As DataRow

            strSQL = "SELECT RoleID " & _
            "FROM vwCtcPRoles " & _
            "WHERE PersonID = " & PersonID

            dtRoles = New DataTable
            strRolecipientString = "RoleID IN ("

            If ExecSQLDR(strSQL, dtRoles) > 0 Then
                strRoleIDs = ""

                For Each drRow In dtRoles.Rows
                    strRoleIDs &= ", " & drRow("RoleID")
                Next

                strRolecipientString &= Mid(strRoleIDs, 3)
            Else
                strRolecipientString &= DefaultRoleID
            End If

            strRolecipientString &= ")"

            ' Only a list built from real rows is cached, so a person who gets roles later is seen
            ' on the next call instead of keeping the default-filled fragment.
            If dtRoles.Rows.Count > 0 Then Current.Cache("RolecipientStringP" & PersonID) = strRolecipientString
        Else
            strRolecipientString = Current.Cache("RolecipientStringP" & PersonID)
        End If

        ' The rename runs after caching, so one cached value serves every FieldName. For example,
        ' "Target" yields "Target IN (3, 7, 12)".
        If FieldName <> "RoleID" Then strRolecipientString = Replace(strRolecipientString, "RoleID", MakeFieldNameSafe(FieldName))

        Return strRolecipientString
    End Function

    ''' <summary>
    ''' Keeps the person ID in session. When the stored value is missing, zero or negative, it is
    ''' looked up again for LoginID and written back. A lookup that gives zero or less is therefore
    ''' retried on every call.
    ''' </summary>
    Private Function _GetCurrentPersonID(ByVal LoginID As Integer) As Integer
        Dim intPersonID As Integer = NZInt(Current.Session("CurPersonID"), 0)

        If intPersonID <= 0 Then
            ' The person ID is taken as the value GetNextNo2 returns for this LoginID, less one.
            intPersonID = GetNextNo2("PersonID", "tblCtcPersons", "Where LoginID = " & LoginID) - 1
            Current.Session("CurPersonID") = intPersonID
        End If

        Return intPersonID
    End Function

    ''' <summary>
    ''' Fills the five address parts from the first lookup row matching Country and PostalCode,
    ''' turning database nulls into "". When no row matches, the ByRef arguments keep whatever the
    ''' caller passed in.
    ''' </summary>
    Public Sub GetAddressFromCountryPostalCode(ByVal Country As String, ByVal PostalCode As String, _
                                               ByRef AddrP1 As String, ByRef AddrP2 As String, _
                                               ByRef AddrP3 As String, ByRef AddrP4 As String, _
                                               ByRef AddrP5 As String)
        Dim strSQL As String
        Dim dtAddress As DataTable = Nothing

        strSQL = "SELECT TOP 1 AddrP1,AddrP2,AddrP3,AddrP4,AddrP5 " & _
        "FROM tblCtcAddrLookup " & _
        "WHERE Country=" & SQLQuotes(Country, DBType.DBStringN) & " AND PostalCode=" & SQLQuotes(PostalCode, DBType.DBStringN)

        If ExecSQLDR(strSQL, dtAddress) > 0 Then
            AddrP1 = NZStr(dtAddress.Rows(0)("AddrP1"), "")
            AddrP2 = NZStr(dtAddress.Rows(0)("AddrP2"), "")
            AddrP3 = NZStr(dtAddress.Rows(0)("AddrP3"), "")
            AddrP4 = NZStr(dtAddress.Rows(0)("AddrP4"), "")
            AddrP5 = NZStr(dtAddress.Rows(0)("AddrP5"), "")
        End If
    End Sub

    ''' <summary>
    ''' True when any role of the current person carries a tag listed under lookup category
    ''' 'CtcAdminRoleTags'. SELECT TOP 1 1 yields 1 or no row, and NZInt maps no row to 0, so the
    ''' result is False.
    ''' </summary>
    Friend Function IsContactAdmin() As Boolean
        Dim strSQL As String

        strSQL = "SELECT TOP 1 1 FROM tblCtcRoles R " & _
        "INNER JOIN tblCtcRoleTags RT ON R.RoleID=RT.RoleID " & _
        "INNER JOIN tblCtcLookup CL ON RT.TagName=CL.LookupKey AND CL.LookupCat='CtcAdminRoleTags' " & _
        "WHERE R.PersonID=" & GetCurrentPersonID()

        Return (NZInt(ExecSQLScalarCustom(strSQL, ConnStr), 0) <> 0)
    End Function

    ''' <summary>
    ''' Fills dt with the template IDs for one permission and one template type, run against the
    ''' connection string given.
    ''' </summary>
    Private Sub _GetTemplateIDs(ByVal _ConnStr As String, ByRef dt As DataTable, _
                                ByVal Type As PermissionType, _
                                ByVal PermissionType As Permission)
        Dim strSQL As String

        ' Concatenating the Permission enum writes its numeric value, while [Enum].GetName writes
        ' the member's name as a quoted string to match the Type column.
        strSQL = "SELECT TemplateID " & _
                 "FROM tblCtcTemplateSecurity " & _
                 "WHERE Permission = " & PermissionType & " AND Type = " & SQLQuotes2([Enum].GetName(GetType(PermissionType), Type), DBType.DBStringN)

        ' The session role filter is added only inside a web request. Without an HttpContext the
        ' query returns templates for every role.
        If Not HttpContext.Current Is Nothing Then strSQL &= " AND " & Current.Session("recipientstring")

        ExecSQLDRCustom(strSQL, dt, _ConnStr)
    End Sub

#Region " Security Functions "

    Friend Function CreatePersonSecurity(ByVal PersonID As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        Return 1
    End Function

    Friend Function CreatePersonTempSecurity(ByVal PersonID As Integer, _
                                                             ByVal TemplateID As String, _
                                                             ByRef strError As String) As Integer
        Return 1
    End Function

    ''' <summary>
    ''' Rebuilds group and role permissions for the person's login when one exists (loginId &gt; 0),
    ''' then rebuilds GDA data for each role the person owns. The role loop runs even when there is
    ''' no login.
    ''' </summary>
    Public Function RegenUserAll(ByVal PersonID As Integer, ByRef strError As String) As Boolean
        ' Any error jumps to L0, which appends a user message, logs the error number and
        ' description, and returns False.
        On Error GoTo L0

        Dim loginId = GetLoginID(PersonID)
        If loginId > 0 Then
            iCtcGroups.BuildGroupRolesPermissions(loginId)
        End If
        ' Loop through Roles and build GDA roles for each
        Dim dtRoles As DataTable = Nothing
        Dim strSQL = "SELECT RoleID FROM tblCtcRoles WHERE PersonID=" & PersonID
        If ExecSQLDR(strSQL, dtRoles) > 0 Then
            For Each drRole As DataRow In dtRoles.Rows
                iCtcGroups.BuildRoleGDA(NZInt(drRole("RoleID"), 0))
            Next
        End If

        ' Returning here keeps the success path from falling through into the error handler below.
        Return True

L0:
        strError &= "Error regenerating data for contact account. Please inform the system administrator.<br>"
        ModuleLog("draraVel.RegenUserAll Err: " & Err.Number & "/" & Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Runs the security-group procedure for the login only when HaveTagNamesSecurityMod reports
    ''' tag rows, and returns the non-query result. Otherwise it returns 1 without touching the
    ''' database. On error the result is 0.
    ''' </summary>
    Public Function RegenLoginSecurity(ByVal LoginID As Integer, ByRef strError As String) As Integer
        On Error GoTo L1
        Dim result As Integer

        If HaveTagNamesSecurityMod() = True Then
            Dim strSQL As String = "EXEC dbo.spCtc_AssignToSecGroup " & LoginID
            result = ExecSQLNonQuery(strSQL)
        Else
            result = 1
        End If

' Shared exit reached both on success and from the error handler.
L0:
        Dim dtLoginIDs As DataTable = Nothing

        Return result

L1:
        strError &= "Error generating security groups for contact login account. Please inform the system administrator.<br>"
        ModuleLog("draraVel.RegenLoginSecurity Err: " & Err.Number & "/" & Err.Description)
        result = 0
        ' Goes back to the common exit so the function still returns result, now 0.
        GoTo L0
    End Function

    ''' <summary>
    ''' Checks once whether tblCtcTagNamesSecurityMod has any row and caches the Boolean under
    ''' "iCtcTNSM". Rows added later go unnoticed while that cache entry lives.
    ''' </summary>
    Friend Function HaveTagNamesSecurityMod() As Boolean
        If Current.Cache("iCtcTNSM") Is Nothing Then
            Current.Cache("iCtcTNSM") = (NZInt(ExecSQLScalar("IF EXISTS (SELECT TOP 1 TagName FROM tblCtcTagNamesSecurityMod) SELECT 1 ELSE SELECT 0"), 0) > 0)
        End If

        Return Current.Cache("iCtcTNSM")
    End Function

#End Region

#Region " Permissions "

    ''' <summary>
    ''' A schedule permission holds when the value GetNextNo2 returns for a count of security rows,
    ''' less one, exceeds zero. Those rows join the schedule's contact and match PermissionType, and
    ''' their Target lies in the current login's roles. IsContactAdmin is queried only when that
    ''' check fails, so admins always pass.
    ''' </summary>
    Private Function _HaveSchedulePermission(ByVal SDID As Integer, ByVal PermissionType As Permission) As Boolean
        Dim blnResult As Boolean

        blnResult = (GetNextNo2("Count(SDID)", "tblCtcContactSecurity CS INNER JOIN tblCtcSpecialDates SD ON SD.ContactID = CS.ContactID", _
                                "Where Permission = " & PermissionType & " AND SD.SDID = " & SDID & " AND " & _
                                GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target")) - 1) > 0

        If Not blnResult Then blnResult = IsContactAdmin()

        Return blnResult
    End Function

    ''' <summary>
    ''' Same rule as the schedule check, but it reaches the contact through tblCtcContactInfo by
    ''' ContactInfoID, with the same admin fallback.
    ''' </summary>
    Private Function _HaveContactInfoPermission(ByVal ContactInfoID As Integer, ByVal PermissionType As Permission) As Boolean
        Dim blnResult As Boolean

        blnResult = (GetNextNo2("Count(ContactInfoID)", "tblCtcContactSecurity CS INNER JOIN tblCtcContactInfo CI ON CI.ContactID = CS.ContactID", _
                                "Where Permission = " & PermissionType & " AND ContactInfoID = " & ContactInfoID & " AND " & _
                                GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target")) - 1) > 0

        If Not blnResult Then blnResult = IsContactAdmin()

        Return blnResult
    End Function

    ''' <summary>
    ''' Same rule applied directly to tblCtcContactSecurity by ContactID, with the same admin
    ''' fallback.
    ''' </summary>
    Private Function _HaveContactPermission(ByVal ContactID As Integer, ByVal PermissionType As Permission) As Boolean
        Dim blnResult As Boolean

        blnResult = (GetNextNo2("Count(ContactID)", "tblCtcContactSecurity", "Where Permission = " & PermissionType & " AND ContactID = " & ContactID & " AND " & _
                                GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "Target")) - 1) > 0

        If Not blnResult Then blnResult = IsContactAdmin()

        Return blnResult
    End Function

    ''' <summary>
    ''' Copies every permission row of the template (Type 'Contact') onto the contact, passing each
    ''' Target through GenCreatorParserSQL. The whole INSERT runs only if both the contact and the
    ''' template exist. The return value is read as -1 for a missing ID, 0 for a failed insert, or
    ''' the row count otherwise; the first two add to strError and are logged with ErrorNotify.
    ''' </summary>
    Friend Function CreateContactSecurity(ByVal ContactID As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim intResult As Integer
        Dim strSQL As String

        strSQL = "IF (EXISTS (SELECT ContactID FROM tblCtcContact WHERE ContactID = " & ContactID & ") AND " & _
                     "EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Contact", DBType.DBStringN) & ")) " & _
                 "INSERT INTO tblCtcContactSecurity (ContactID, Permission, Target) " & _
                 "SELECT " & ContactID & ", Permission, " & GenCreatorParserSQL("Target") & " " & _
                 "FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Contact", DBType.DBStringN)

        intResult = ExecSQLNonQuery(strSQL)
        Select Case intResult
            Case -1
                strError &= "ContactID or TemplateID does not exist.<br>"
                ModuleLog("Error in CreateContactSecurity (ContactID or TemplateID does not exist) SQL: " & strSQL, SeverityLvl.ErrorNotify)
            Case 0
                strError &= "Error inserting records into tblCtcContactSecurity.<br>"
                ModuleLog("Error in CreateContactSecurity (Error inserting records into tblCtcContactSecurity) SQL: " & strSQL, SeverityLvl.ErrorNotify)
        End Select

        Return intResult
    End Function

    ''' <summary>
    ''' Rewrites Target on the contact's existing security rows whose Permission matches a row of
    ''' the template, using the same existence guard. No rows are added for template permissions the
    ''' contact lacks. It maps -1 and 0 to messages like the create path, but does not log them.
    ''' </summary>
    Friend Function UpdateContactSecurity(ByVal ContactID As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim intResult As Integer
        Dim strSQL As String

        strSQL = "IF (EXISTS (SELECT ContactID FROM tblCtcContact WHERE ContactID = " & ContactID & ") AND " & _
                     "EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Contact", DBType.DBStringN) & ")) " & _
                 "UPDATE tblCtcContactSecurity " & _
                 "SET Target = " & GenCreatorParserSQL("TS.Target") & " " & _
                 "FROM tblCtcContactSecurity PS INNER JOIN tblCtcTemplateSecurity TS ON PS.Permission = TS.Permission " & _
                 "WHERE ContactID = " & ContactID & " AND TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Contact", DBType.DBStringN)

        intResult = ExecSQLNonQuery(strSQL)
        Select Case intResult
            Case -1
                strError &= "ContactID or TemplateID does not exist.<br>"
            Case 0
                strError &= "Error updating records into tblCtcContactSecurity.<br>"
        End Select

        Return intResult
    End Function

#End Region

    ''' <summary>
    ''' Inserts a schedule row and returns its new SDID, read back with SCOPE_IDENTITY in the same
    ''' batch. On any error it appends to strError and returns 0.
    ''' </summary>
    Private Function _CreateSchedule(ByVal ContactID As Integer, ByVal DateMod As Integer, ByVal DateFrom As String, ByVal DateTo As String, _
                              ByVal RepeatType As String, ByVal TableName As String, ByVal FieldName As String, ByVal Cond As String, _
                              ByRef strError As String) As Integer
        Dim intResult As Integer = 0
        Dim strSQL As String

        On Error GoTo L0

        ' A DateFrom that is not a date becomes GETDATE(), and a DateTo that is not a date becomes
        ' NULL. A Nothing string becomes NULL, while "" is stored as an empty string.
        strSQL = "INSERT INTO tblCtcSpecialDates (ContactID, DateMod, DateFrom, DateTo, RepeatType, TableName, FieldName, Cond) " & _
                 "VALUES(" & ContactID & ", " & _
                            IIf(IsNumeric(DateMod), NZInt(DateMod, 0), "NULL") & ", " & _
                            IIf(IsDate(DateFrom), SQLQuotes2(DateFrom, DBType.DBDateTime), "GETDATE()") & ", " & _
                            IIf(IsDate(DateTo), SQLQuotes2(DateTo, DBType.DBDateTime), "NULL") & ", " & _
                            IIf(RepeatType Is Nothing, "NULL", SQLQuotes2(RepeatType, DBType.DBStringN)) & ", " & _
                            IIf(TableName Is Nothing, "NULL", SQLQuotes2(TableName, DBType.DBStringN)) & ", " & _
                            IIf(FieldName Is Nothing, "NULL", SQLQuotes2(FieldName, DBType.DBStringN)) & ", " & _
                            IIf(Cond Is Nothing, "NULL", SQLQuotes2(Cond, DBType.DBStringN)) & "); SELECT SCOPE_IDENTITY() as SDID;"

        Return NZInt(ExecSQLScalar(strSQL), 0)

L0:
        strError &= "draraVel._CreateSchedule Err " & Err.Number & "/" & Err.Description & "<br>"
        Return intResult
    End Function

    ''' <summary>
    ''' Partial update. A Nothing argument leaves its column untouched, while "" (or, for DateMod,
    ''' DateFrom and DateTo, a value that is not numeric or not a date) sets the column to NULL.
    ''' </summary>
    Private Function _UpdateSchedule(ByVal SDID As Integer, ByVal Description As String, ByVal DateMod As String, ByVal DateFrom As String, ByVal DateTo As String, _
                              ByVal RepeatType As String, ByVal TableName As String, ByVal FieldName As String, ByVal Cond As String, _
                              ByRef strError As String) As Integer
        Dim intResult As Integer = 0
        Dim strSQL As String
        Dim strFields As String

        On Error GoTo L0

        ' Each piece starts with ", ". For example, Description "X" and Cond "" give ",
        ' Description = <quoted X>, Cond = NULL", and Mid(...,3) trims that to a valid SET list.
        strFields = IIf(Description Is Nothing, "", ", Description = " & IIf(Description = "", "NULL", SQLQuotes2(Description, DBType.DBStringN))) & _
                    IIf(DateMod Is Nothing, "", ", DateMod = " & IIf(IsNumeric(DateMod), SQLQuotes2(DateMod, DBType.DBStringN), "NULL")) & _
                    IIf(DateFrom Is Nothing, "", ", DateFrom = " & IIf(IsDate(DateFrom), SQLQuotes2(DateFrom, DBType.DBDateTime), "NULL")) & _
                    IIf(DateTo Is Nothing, "", ", DateTo = " & IIf(IsDate(DateTo), SQLQuotes2(DateTo, DBType.DBDateTime), "NULL")) & _
                    IIf(RepeatType Is Nothing, "", ", RepeatType = " & IIf(RepeatType = "", "NULL", SQLQuotes2(RepeatType, DBType.DBStringN))) & _
                    IIf(TableName Is Nothing, "", ", TableName = " & IIf(TableName = "", "NULL", SQLQuotes2(TableName, DBType.DBStringN))) & _
                    IIf(FieldName Is Nothing, "", ", FieldName = " & IIf(FieldName = "", "NULL", SQLQuotes2(FieldName, DBType.DBStringN))) & _
                    IIf(Cond Is Nothing, "", ", Cond = " & IIf(Cond = "", "NULL", SQLQuotes2(Cond, DBType.DBStringN)))

        ' When every argument is Nothing, the string is empty, no query runs and 0 is returned.
        If Len(strFields) > 2 Then
            strSQL = "UPDATE tblCtcSpecialDates " & _
                     "SET " & Mid(strFields, 3) & " " & _
                     "WHERE SDID = " & SDID

            Return ExecSQLNonQuery(strSQL)
        Else
            Return intResult
        End If

L0:
        strError &= "draraVel._UpdateSchedule Err " & Err.Number & "/" & Err.Description & "<br>"
        Return intResult
    End Function

    ''' <summary>
    ''' With DeleteContactToo, it looks up the schedule's ContactID and returns whatever
    ''' _DeleteContact returns. Otherwise it deletes only the schedule and its role links. Errors
    ''' return 0.
    ''' </summary>
    Private Function _DeleteSchedule(ByVal SDID As Integer, ByVal DeleteContactToo As Boolean, ByRef strError As String) As Integer
        Dim intResult As Integer = 0
        Dim strSQL As String
        Dim intContactID As Integer

        On Error GoTo L0

        If DeleteContactToo Then
            strSQL = "SELECT ContactID FROM tblCtcSpecialDates WHERE SDID = " & SDID

            intContactID = CInt(ExecSQLScalar(strSQL))

            Return _DeleteContact(intContactID, strError)
        Else
            ' Role links are removed before the schedule row in one batch, so no link is left
            ' pointing at a deleted SDID.
            strSQL = "DELETE FROM tblCtcSpecialDatesRoles WHERE SDID = " & SDID & ";" & _
                     "DELETE FROM tblCtcSpecialDates WHERE SDID = " & SDID & ";"

            Return ExecSQLNonQuery(strSQL)
        End If

L0:
        strError &= "draraVel._DeleteSchedule Err " & Err.Number & "/" & Err.Description & "<br>"
        Return intResult
    End Function

    ''' <summary>
    ''' Removes every role link of one schedule while keeping the schedule row itself. Errors return
    ''' 0.
    ''' </summary>
    Private Function _DeleteScheduleRoles(ByVal SDID As Integer, ByRef strError As String) As Integer
        Dim intResult As Integer = 0
        Dim strSQL As String

        On Error GoTo L0

        strSQL = "DELETE FROM tblCtcSpecialDatesRoles WHERE SDID = " & SDID

        Return ExecSQLNonQuery(strSQL)

L0:
        strError &= "draraVel._DeleteScheduleRoles Err " & Err.Number & "/" & Err.Description & "<br>"
        Return intResult
    End Function

    ''' <summary>
    ''' Removes the link between one schedule and one role, leaving the other links in place. Errors
    ''' return 0.
    ''' </summary>
    Private Function _DeleteScheduleRole(ByVal SDID As Integer, ByVal RoleID As Integer, ByRef strError As String) As Integer
        Dim intResult As Integer = 0
        Dim strSQL As String

        On Error GoTo L0

        strSQL = "DELETE FROM tblCtcSpecialDatesRoles WHERE SDID = " & SDID & " AND RoleID = " & RoleID

        Return ExecSQLNonQuery(strSQL)

L0:
        strError &= "draraVel._DeleteScheduleRoles Err " & Err.Number & "/" & Err.Description & "<br>"
        Return intResult
    End Function

    ''' <summary>
    ''' Wrapper around CreateSingleContact2 that sends a reminder from FromLoginID to TargetRoleID
    ''' with the fixed codes "O" and "P" and the flag True, and asks for the ContactID as the return
    ''' value.
    ''' </summary>
    Private Function _CreateReminderFromLoginID(ByVal FromLoginID As String, ByVal TargetRoleID As String, _
                                           ByVal strSubject As String, ByVal strReminderMsg As String, ByVal strMedium As String, ByVal strURL As String, _
                                           ByVal strTargetDate As String, ByVal FromAddress As String, ByVal InfoID As String, ByVal FileID As String, _
                                           ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, _
                                           ByRef strError As String) As Integer
        Dim intResult As Integer

        intResult = CreateSingleContact2(FromLoginID, Nothing, Nothing, Nothing, strTargetDate, FromAddress, strSubject, strReminderMsg, strMedium, Nothing, strURL, _
                                         "O", Nothing, TargetRoleID, Nothing, "P", Nothing, True, SingleContactReturn.ContactID, Nothing, _
                                         InfoID, FileID, OContactID, strProjectID, _
                                         TemplateID, strError)

        Return intResult
    End Function

    ''' <summary>
    ''' Resolves the target role from ToLoginID and PickRoleType, then sends from the current login
    ''' through the same CreateSingleContact2 call. When no role is found (0 or less), it appends an
    ''' error and returns 0, the default of intResult. CInt throws on a ToLoginID that is not
    ''' numeric, and nothing here catches it.
    ''' </summary>
    Private Function _CreateReminderToLoginID(ByVal ToLoginID As String, ByVal PickRoleType As draraVelPickerTextBox.PickerType, _
                                              ByVal strSubject As String, ByVal strReminderMsg As String, ByVal strMedium As String, ByVal strURL As String, _
                                              ByVal strTargetDate As String, ByVal FromAddress As String, ByVal InfoID As String, ByVal FileID As String, _
                                              ByVal OContactID As String, ByVal strProjectID As String, ByVal TemplateID As String, _
                                              ByRef strError As String) As Integer
        Dim TargetRoleID As Integer
        Dim intResult As Integer

        TargetRoleID = GetRoleID(CInt(ToLoginID), PickRoleType)

        If TargetRoleID > 0 Then
            intResult = CreateSingleContact2(NZStr(GetCurrentLoginID, ""), Nothing, Nothing, Nothing, strTargetDate, FromAddress, strSubject, strReminderMsg, strMedium, Nothing, strURL, _
                                             "O", Nothing, NZStr(TargetRoleID, ""), Nothing, "P", Nothing, True, SingleContactReturn.ContactID, Nothing, _
                                             InfoID, FileID, OContactID, strProjectID, _
                                             TemplateID, strError)
        Else
            strError &= "Unable to locate record with LoginID " & ToLoginID & ".<br>"
        End If

        Return intResult
    End Function

End Module

' Reads contact records: the person linked to a login, that person's roles, and the free-form
' field data stored against roles. A role belongs to one person, and a role with no Organisation
' counts as the personal one. Each helper builds its own SQL text with the integer ids pasted in
' and runs it through ExecSQLScalar or ExecSQLDR, so the helpers share no state and can be called
' in any order. The two detail loaders use their ByRef arguments both to choose which columns to
' fetch and to return the values. The two field-data lookups return a value only when a security
' row grants read access to the current login.
Imports iKnowledgeBase.iKB
Imports BizCubeMain.Main
Imports System.Net.Mail
Imports DayPilot.Web.Ui.Events.Scheduler
Imports System.Data
Imports System.Data.SqlClient
Imports IGWebAppSecure.Main
Imports draraVel.MsgBoard
Imports PetersDatePackage.DatePicker
Imports draraVel.clsUserActivities.clsUAConstants
Imports draraVel.clsSQL.tblUserActivities.Actions
Imports System.Web.UI.WebControls
Imports iKnowledgeBase


Partial Public Module draraVel

    ''' <summary>
    ''' Finds one role of the person who owns LoginID, preferring a role with no Organisation or one
    ''' with an Organisation, depending on PickRoleType. A role with an empty but non-null
    ''' Organisation counts as an organisation role here, unlike in _GetPersonalRoleID.
    ''' </summary>
    Private Function _GetRoleID(ByVal LoginID As Integer, PickRoleType As draraVelPickerTextBox.PickerType) As Integer
        '67/14* This should only be used for getting personal role id.
        '68/14*
        Dim strSQL As String
        ' Each row's sort key is the comparison result turned into a number by NZInt, and the
        ' other kind of row gets 0. If NZInt maps True to -1 as CInt does, PickPerson sorts a role
        ' with a null Organisation at -1 ahead of an organisation role at 0, so that role wins.
        ' Ties between roles of the same kind go to the lowest RoleID.
        strSQL = "SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = (SELECT PersonID FROM tblCtcPersons WHERE LoginID = " & LoginID & ") ORDER BY CASE WHEN Organisation IS NULL THEN " & NZInt(PickRoleType = draraVelPickerTextBox.PickerType.PickPerson, 0) & " ELSE " & NZInt(PickRoleType = draraVelPickerTextBox.PickerType.PickOrganisation, 0) & " END, RoleID"
        ' Gives -1 when the login has no person or the person has no role, whereas the
        ' personal-role helpers below give 0.
        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), -1)
    End Function

    ''' <summary>
    ''' The inner join to tblSecLogins returns the LoginID only when that login row exists, so a
    ''' person pointing at a missing login yields 0, the same as a person with no LoginID.
    ''' </summary>
    Friend Function GetLoginID(PersonID As Integer) As Integer
        Return NZInt(ExecSQLScalar("SELECT TOP 1 P.LoginID FROM tblCtcPersons P INNER JOIN tblSecLogins L ON P.LoginID=L.LoginID WHERE P.PersonID = " & PersonID, 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' Treats both a null and an empty Organisation as personal, and picks the lowest RoleID among
    ''' those. Returns 0 when the person has none.
    ''' </summary>
    Private Function _GetPersonalRoleID(ByVal PersonID As Integer) As Integer
        '68/14*
        Return NZInt(ExecSQLScalar("SELECT TOP 1 RoleID FROM tblCtcRoles WHERE PersonID = " & PersonID & " AND LEN(ISNULL(Organisation,'')) = 0 ORDER BY RoleID", 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' A parameter passed in as Nothing is left out of the query and comes back as Nothing. Any
    ''' other value, even "", asks for that column and is overwritten with the fetched value.
    ''' strError is only added to, never cleared, so callers can collect messages from several
    ''' calls; the messages end in &lt;br&gt; for HTML display.
    ''' </summary>
    Private Sub _GetRoleDetails(ByVal RoleID As Integer, _
                                       ByRef Title As String, _
                                       ByRef FirstName As String, _
                                       ByRef MiddleName As String, _
                                       ByRef LastName As String, _
                                       ByRef Suffix As String, _
                                       ByRef DisplayName As String, _
                                       ByRef Sex As String, _
                                       ByRef BirthdayDD As String, _
                                       ByRef BirthdayMM As String, _
                                       ByRef BirthdayYY As String, _
                                       ByRef Remarks As String, _
                                       ByRef LoginID As String, _
                                       ByRef Organisation As String, _
                                       ByRef Designation As String, _
                                       ByRef Department As String, _
                                       ByRef Address As String, _
                                       ByRef AddrP1 As String, _
                                       ByRef AddrP2 As String, _
                                       ByRef AddrP3 As String, _
                                       ByRef AddrP4 As String, _
                                       ByRef AddrP5 As String, _
                                       ByRef City As String, _
                                       ByRef State As String, _
                                       ByRef Country As String, _
                                       ByRef PostalCode As String, _
                                       ByRef Tel1 As String, _
                                       ByRef Tel2 As String, _
                                       ByRef Fax As String, _
                                       ByRef Mobile As String, _
                                       ByRef Email1 As String, _
                                       ByRef Email2 As String, _
                                       ByRef Website1 As String, _
                                       ByRef Website2 As String, _
                                       ByRef CreatedBy As String, _
                                       ByRef CreatedDate As String, _
                                       ByRef ModifiedBy As String, _
                                       ByRef ModifiedDate As String, _
                                       ByRef InfoID As String, _
                                       ByRef strError As String)

        Dim strHeader As String
        ' Each requested column adds ", Name", so the string always begins with a comma and a
        ' space. Passing Title = "" and Email1 = "" gives ", Title, Email1".
        strHeader = IIf(Title Is Nothing, "", ", Title") & _
                                        IIf(FirstName Is Nothing, "", ", FirstName") & _
                                        IIf(MiddleName Is Nothing, "", ", MiddleName") & _
                                        IIf(LastName Is Nothing, "", ", LastName") & _
                                        IIf(Suffix Is Nothing, "", ", Suffix") & _
                                        IIf(DisplayName Is Nothing, "", ", DisplayName") & _
                                        IIf(Sex Is Nothing, "", ", Sex") & _
                                        IIf(BirthdayDD Is Nothing, "", ", BirthdayDD") & _
                                        IIf(BirthdayMM Is Nothing, "", ", BirthdayMM") & _
                                        IIf(BirthdayYY Is Nothing, "", ", BirthdayYY") & _
                                        IIf(Remarks Is Nothing, "", ", Remarks") & _
                                        IIf(LoginID Is Nothing, "", ", LoginID") & _
                                        IIf(Organisation Is Nothing, "", ", Organisation") & _
                                        IIf(Designation Is Nothing, "", ", Designation") & _
                                        IIf(Department Is Nothing, "", ", Department") & _
                                        IIf(Address Is Nothing, "", ", Address") & _
                                        IIf(AddrP1 Is Nothing, "", ", AddrP1") & _
                                        IIf(AddrP2 Is Nothing, "", ", AddrP2") & _
                                        IIf(AddrP3 Is Nothing, "", ", AddrP3") & _
                                        IIf(AddrP4 Is Nothing, "", ", AddrP4") & _
                                        IIf(AddrP5 Is Nothing, "", ", AddrP5") & _
                                        IIf(City Is Nothing, "", ", City") & _
                                        IIf(State Is Nothing, "", ", State") & _
                                        IIf(Country Is Nothing, "", ", Country") & _
                                        IIf(PostalCode Is Nothing, "", ", PostalCode") & _
                                        IIf(Tel1 Is Nothing, "", ", Tel1") & _
                                        IIf(Tel2 Is Nothing, "", ", Tel2") & _
                                        IIf(Fax Is Nothing, "", ", Fax") & _
                                        IIf(Mobile Is Nothing, "", ", Mobile") & _
                                        IIf(Email1 Is Nothing, "", ", Email1") & _
                                        IIf(Email2 Is Nothing, "", ", Email2") & _
                                        IIf(Website1 Is Nothing, "", ", Website1") & _
                                        IIf(Website2 Is Nothing, "", ", Website2") & _
                                        IIf(CreatedBy Is Nothing, "", ", CreatedBy") & _
                                        IIf(CreatedDate Is Nothing, "", ", CreatedDate") & _
                                        IIf(ModifiedBy Is Nothing, "", ", ModifiedBy") & _
                                        IIf(ModifiedDate Is Nothing, "", ", ModifiedDate") & _
                                        IIf(InfoID Is Nothing, "", ", InfoID")
        ' More than two characters means at least one column was requested, because a single field
        ' already adds more than the two-character separator.
        If Len(strHeader) > 2 Then
            ' The row holds only the requested columns, so reading an unrequested one raises an
            ' error. Resume Next skips the whole assignment, which is why those parameters keep
            ' their Nothing value.
            On Error Resume Next
            Dim strSQL As String
            ' Mid from position 3 drops the leading ", ", so ", Title, Email1" becomes "SELECT TOP
            ' 1 Title, Email1". Role details come from the view vwCtcPRoles, not from a base
            ' table.
            strSQL = "SELECT TOP 1 " & Mid(strHeader, 3) & " FROM vwCtcPRoles" & " WHERE RoleID = " & RoleID
            Dim dt As New DataTable

            ' A positive return is taken to mean at least one row, so dt.Rows(0) is read only in
            ' that branch.
            If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then

                Dim row = dt.Rows(0)
                Title = NZStr(row("Title"), "")
                FirstName = NZStr(row("FirstName"), "")
                MiddleName = NZStr(row("MiddleName"), "")
                LastName = NZStr(row("LastName"), "")
                Suffix = NZStr(row("Suffix"), "")
                DisplayName = NZStr(row("DisplayName"), "")
                Sex = NZStr(row("Sex"), "")
                BirthdayDD = NZStr(row("BirthdayDD"), "")
                BirthdayMM = NZStr(row("BirthdayMM"), "")
                BirthdayYY = NZStr(row("BirthdayYY"), "")
                Remarks = NZStr(row("Remarks"), "")
                LoginID = NZStr(row("LoginID"), "")
                Organisation = NZStr(row("Organisation"), "")
                Designation = NZStr(row("Designation"), "")
                Department = NZStr(row("Department"), "")
                Address = NZStr(row("Address"), "")
                AddrP1 = NZStr(row("AddrP1"), "")
                AddrP2 = NZStr(row("AddrP2"), "")
                AddrP3 = NZStr(row("AddrP3"), "")
                AddrP4 = NZStr(row("AddrP4"), "")
                AddrP5 = NZStr(row("AddrP5"), "")
                City = NZStr(row("City"), "")
                State = NZStr(row("State"), "")
                Country = NZStr(row("Country"), "")
                PostalCode = NZStr(row("PostalCode"), "")
                Tel1 = NZStr(row("Tel1"), "")
                Tel2 = NZStr(row("Tel2"), "")
                Fax = NZStr(row("Fax"), "")
                Mobile = NZStr(row("Mobile"), "")
                Email1 = NZStr(row("Email1"), "")
                Email2 = NZStr(row("Email2"), "")
                Website1 = NZStr(row("Website1"), "")
                Website2 = NZStr(row("Website2"), "")
                CreatedBy = NZStr(row("CreatedBy"), "")
                ' A null or non-date value leaves CreatedDate as the caller passed it, rather than
                ' setting it to "". The date is written as day, short month name, four-digit year
                ' and 24-hour time.
                If IsDate(row("CreatedDate")) Then CreatedDate = Format(row("CreatedDate"), "d MMM yyyy HH:mm:ss")
                ModifiedBy = NZStr(row("ModifiedBy"), "")
                If IsDate(row("ModifiedDate")) Then ModifiedDate = Format(row("ModifiedDate"), "d MMM yyyy HH:mm:ss")
                ' The integer goes into the String parameter by implicit conversion, so a null
                ' InfoID comes back as "-1".
                InfoID = NZInt(row("InfoID"), -1)

                row = Nothing
            Else
                ' Reached when the view has no row for RoleID, for example when RoleID is 0 or -1
                ' from the lookups above.
                strError = strError & "No result found.<br>"
            End If

        Else
            ' Reached when every parameter was Nothing, so no query is run at all.
            strError = strError & "No fields have been initialised. Please contact the system administrator.<br>"
        End If

    End Sub

    ''' <summary>
    ''' Follows the same request-by-non-Nothing rule as _GetRoleDetails, but reads the person row in
    ''' tblCtcPersons. The three optional parameters default to Nothing, so OtherName, EntityKey and
    ''' EntityKeyType are fetched only when the caller passes a variable for them.
    ''' </summary>
    Private Sub _GetPersonDetails(ByVal PersonID As Integer, _
                                       ByRef Title As String, _
                                       ByRef FirstName As String, _
                                       ByRef MiddleName As String, _
                                       ByRef LastName As String, _
                                       ByRef Suffix As String, _
                                       ByRef DisplayName As String, _
                                       ByRef Sex As String, _
                                       ByRef BirthdayDD As String, _
                                       ByRef BirthdayMM As String, _
                                       ByRef BirthdayYY As String, _
                                       ByRef Remarks As String, _
                                       ByRef LoginID As String, _
                                       ByRef CreatedBy As String, _
                                       ByRef CreatedDate As String, _
                                       ByRef ModifiedBy As String, _
                                       ByRef ModifiedDate As String, _
                                       ByRef strError As String, _
                                       Optional ByRef OtherName As String = Nothing, _
                                       Optional ByRef EntityKey As String = Nothing, _
                                       Optional ByRef EntityKeyType As String = Nothing)

        Dim strHeader As String
        ' The optional columns are placed after DisplayName. A request for only EntityKey gives ",
        ' EntityKey", which trims to "EntityKey".
        strHeader = IIf(Title Is Nothing, "", ", Title") & _
                                        IIf(FirstName Is Nothing, "", ", FirstName") & _
                                        IIf(MiddleName Is Nothing, "", ", MiddleName") & _
                                        IIf(LastName Is Nothing, "", ", LastName") & _
                                        IIf(Suffix Is Nothing, "", ", Suffix") & _
                                        IIf(DisplayName Is Nothing, "", ", DisplayName") & _
                                        IIf(OtherName Is Nothing, "", ", OtherName") & _
                                        IIf(EntityKey Is Nothing, "", ", EntityKey") & _
                                        IIf(EntityKeyType Is Nothing, "", ", EntityKeyType") & _
                                        IIf(Sex Is Nothing, "", ", Sex") & _
                                        IIf(BirthdayDD Is Nothing, "", ", BirthdayDD") & _
                                        IIf(BirthdayMM Is Nothing, "", ", BirthdayMM") & _
                                        IIf(BirthdayYY Is Nothing, "", ", BirthdayYY") & _
                                        IIf(Remarks Is Nothing, "", ", Remarks") & _
                                        IIf(LoginID Is Nothing, "", ", LoginID") & _
                                        IIf(CreatedBy Is Nothing, "", ", CreatedBy") & _
                                        IIf(CreatedDate Is Nothing, "", ", CreatedDate") & _
                                        IIf(ModifiedBy Is Nothing, "", ", ModifiedBy") & _
                                        IIf(ModifiedDate Is Nothing, "", ", ModifiedDate")
        If Len(strHeader) > 2 Then
            On Error Resume Next
            Dim strSQL As String
            ' Looks up by PersonID directly, so there is no role or Organisation filter here.
            strSQL = "SELECT TOP 1 " & Mid(strHeader, 3) & " FROM tblCtcPersons" & " WHERE PersonID = " & PersonID
            Dim dt As New DataTable

            If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then

                Dim row = dt.Rows(0)
                Title = NZStr(row("Title"), "")
                FirstName = NZStr(row("FirstName"), "")
                MiddleName = NZStr(row("MiddleName"), "")
                LastName = NZStr(row("LastName"), "")
                Suffix = NZStr(row("Suffix"), "")
                DisplayName = NZStr(row("DisplayName"), "")
                ' When an optional argument was left out, this read fails on the missing column,
                ' and Resume Next skips it.
                OtherName = NZStr(row("OtherName"), "")
                EntityKey = NZStr(row("EntityKey"), "")
                EntityKeyType = NZStr(row("EntityKeyType"), "")
                Sex = NZStr(row("Sex"), "")
                BirthdayDD = NZStr(row("BirthdayDD"), "")
                BirthdayMM = NZStr(row("BirthdayMM"), "")
                BirthdayYY = NZStr(row("BirthdayYY"), "")
                Remarks = NZStr(row("Remarks"), "")
                LoginID = NZStr(row("LoginID"), "")
                CreatedBy = NZStr(row("CreatedBy"), "")
                If IsDate(row("CreatedDate")) Then CreatedDate = Format(row("CreatedDate"), "d MMM yyyy HH:mm:ss")
                ModifiedBy = NZStr(row("ModifiedBy"), "")
                If IsDate(row("ModifiedDate")) Then ModifiedDate = Format(row("ModifiedDate"), "d MMM yyyy HH:mm:ss")

                row = Nothing
            Else
                strError = strError & "No result found.<br>"
            End If

        Else
            ' This branch also fires when all three optional parameters are omitted and every
            ' required one is Nothing.
            strError = strError & "No fields are initialise. Please contact the system administrator.<br>"
        End If

    End Sub

    ''' <summary>
    ''' Reads InfoID from the person's lowest-numbered role whose Organisation is null or empty.
    ''' </summary>
    Private Function _GetPersonInfoID(PersonID As Integer) As Integer
        ' MIN over no rows gives NULL, RoleID = NULL matches nothing, and the null scalar becomes
        ' 0 through NZInt.
        Return NZInt(ExecSQLScalar("SELECT InfoID FROM tblCtcRoles WHERE RoleID = (SELECT TOP 1 MIN(RoleID) FROM tblCtcRoles WHERE LEN(ISNULL(Organisation,'')) = 0 AND PersonID = " & PersonID & ")", 240, False, ""), 0)
    End Function

    ''' <summary>
    ''' A value comes back only when tblCtcFieldNamesSecurity has a ReadOnly row for the matched
    ''' field name whose Target condition matches the current login. Otherwise the result is the same as
    ''' for a field the role does not have.
    ''' </summary>
    Private Function _GetRoleData(RoleID As Integer, FieldName As String, MatchCond As draraVelPickerTextBox.Matching, AutoWildCard As Boolean) As String
        ' ExactMatch compares field names with =, and any other setting uses LIKE. AutoWildCard
        ' wraps the name in %, so "Phone" becomes '%Phone%' and can match "Home Phone". The same
        ' pattern is applied twice: once to the security row in the join and once to the role's
        ' data row. The Target clause built for the current login is placed inside the join
        ' condition.
        Return NZStr(ExecSQLScalar( _
            "SELECT TOP 1 RD.FieldData FROM tblCtcRoleData RD INNER JOIN tblCtcFieldNamesSecurity FNS ON RD.FieldName = FNS.FieldName AND Permission = " & PermissionLevel.ReadOnly & " AND FNS.FieldName " & IIf(MatchCond = draraVelPickerTextBox.Matching.ExactMatch, "=", "LIKE") & " " & SQLQuotes2(IIf(AutoWildCard, "%" & FieldName & "%", FieldName), DBType.DBStringN) & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & _
            " WHERE RD.RoleID = " & RoleID & _
            " AND RD.FieldName " & IIf(MatchCond = draraVelPickerTextBox.Matching.ExactMatch, "=", "LIKE") & " " & SQLQuotes2(IIf(AutoWildCard, "%" & FieldName & "%", FieldName), DBType.DBStringN), _
            240, False, ""), "")
    End Function

    ''' <summary>
    ''' Takes a RoleID but searches the data of every role held by that role's person. It uses the
    ''' same ReadOnly-permission and current-login Target join as _GetRoleData, and returns "" when
    ''' nothing matches.
    ''' </summary>
    Private Function _GetPersonData(RoleID As Integer, FieldName As String, MatchCond As draraVelPickerTextBox.Matching, AutoWildCard As Boolean) As String
        ' The CASE sorts other roles (0) ahead of the given role (1), and longer FieldData first
        ' within each group. For example, if a person holds roles 7 and 9 and both have a matching
        ' field, calling with RoleID 7 returns role 9's value. Role 7's own value comes back only
        ' when no other role of that person has a match.
        Return NZStr(ExecSQLScalar( _
            "SELECT TOP 1 RD.FieldData FROM tblCtcRoleData RD INNER JOIN tblCtcFieldNamesSecurity FNS ON RD.FieldName = FNS.FieldName AND Permission = " & PermissionLevel.ReadOnly & " AND FNS.FieldName " & IIf(MatchCond = draraVelPickerTextBox.Matching.ExactMatch, "=", "LIKE") & " " & SQLQuotes2(IIf(AutoWildCard, "%" & FieldName & "%", FieldName), DBType.DBStringN) & " AND " & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "Target") & _
            " INNER JOIN tblCtcRoles R ON RD.RoleID = R.RoleID WHERE R.PersonID IN (" & _
            "SELECT PersonID FROM tblCtcRoles WHERE RoleID = " & _
            RoleID & ")" & _
            " AND RD.FieldName " & IIf(MatchCond = draraVelPickerTextBox.Matching.ExactMatch, "=", "LIKE") & " " & SQLQuotes2(IIf(AutoWildCard, "%" & FieldName & "%", FieldName), DBType.DBStringN) & " ORDER BY CASE WHEN RD.RoleID = " & RoleID & " THEN 1 ELSE 0 END, LEN(RD.FieldData) DESC", _
            240, False, ""), "")
    End Function

End Module

' Handles the database side of roles: per-field role data, tag membership checks, contact tabs,
' and the security rows for tabs and tags. Each operation builds a SQL string and runs it through
' the shared Exec helpers. Most writers wrap their statement in an IF EXISTS or IF NOT EXISTS
' guard and then read the returned count. A count of 0 is reported as a failure, and -1 is read as
' the guard having skipped the write. Messages are appended to the caller's strError rather than
' replacing it. _AddRoleData and _UpdateRoleData can fall back on each other, and tab creation and
' update hand off to CreateTabSecurity and UpdateTabSecurity, which copy permission rows from a
' security template.
Imports IGWebAppSecure

Partial Public Module draraVel
    ''' <summary>
    ''' Removes a role and everything linked to it, in this order: URL hit rows, special-date links,
    ''' contact links, temp contact links, then the remaining per-role tables and finally the role
    ''' row itself. Each link loop deletes one key's rows and lowers the matching counter by exactly
    ''' the number deleted, so the counters stay in step with the link tables.
    ''' </summary>
    Private Function _DeleteRoleContact(ByVal RoleID As Integer, ByRef strError As String) As Integer
        Dim ReturnValue As Integer = 0
        Dim sSQL As String
        Dim Affected As Integer
        Dim DT As DataTable
        Dim DR As DataRow

        'Delete URL trail stats 
        sSQL = "SELECT DISTINCT URLID FROM tblCtcURLCountRoles WHERE RoleID = " & RoleID
        DT = New DataTable
        ExecSQLDR(sSQL, DT)
        For Each DR In DT.Rows
            sSQL = "DELETE FROM tblCtcURLCountRoles WHERE URLID = " & NZInt(DR("URLID")) & " AND RoleID = " & RoleID
            Affected = ExecSQLNonQuery(sSQL)
            ReturnValue += Affected
            sSQL = "UPDATE tblCtcURLCount SET HitCount = HitCount - " & Affected & " WHERE URLID = " & NZInt(DR("URLID"))
            ReturnValue += ExecSQLNonQuery(sSQL)
        Next
        DT = Nothing

        'Delete special days in this role and all its contacts. 
        sSQL = "SELECT DISTINCT SDID FROM tblCtcSpecialDatesRoles WHERE RoleID = " & RoleID
        DT = New DataTable
        ExecSQLDR(sSQL, DT)
        For Each DR In DT.Rows
            sSQL = "DELETE FROM tblCtcSpecialDatesRoles WHERE SDID = " & NZInt(DR("SDID")) & " AND RoleID = " & RoleID
            Affected = ExecSQLNonQuery(sSQL)
            ReturnValue += Affected
            ' Besides unlinking the date, this batch removes this role's contact-info rows for the
            ' contact that owns the date. It then lowers that contact's RecCount by the number of
            ' date-role rows just removed, not by the number of contact-info rows deleted.
            sSQL = "DELETE FROM tblCtcContactInfo WHERE RoleID = " & RoleID & " AND ContactID IN (SELECT ContactID FROM tblCtcSpecialDates WHERE SDID = " & NZInt(DR("SDID")) & ");" & _
                "UPDATE tblCtcContact SET RecCount = RecCount - " & Affected & " FROM tblCtcContact INNER JOIN tblCtcSpecialDates ON tblCtcContact.ContactID = tblCtcSpecialDates.ContactID WHERE SDID = " & NZInt(DR("SDID")) & ";"
            ReturnValue += ExecSQLNonQuery(sSQL)
        Next
        DT = Nothing

        'Delete Contacts from group which this contact only belong to. 
        sSQL = "SELECT DISTINCT ContactID FROM tblCtcContactInfo WHERE RoleID = " & RoleID
        DT = New DataTable
        ExecSQLDR(sSQL, DT)
        ' Only the link rows in tblCtcContactInfo are removed here; the tblCtcContact rows stay,
        ' with RecCount lowered by the same count, so a contact linked twice drops by 2.
        For Each DR In DT.Rows
            sSQL = "DELETE FROM tblCtcContactInfo WHERE ContactID = " & NZInt(DR("ContactID")) & " AND RoleID = " & RoleID
            Affected = ExecSQLNonQuery(sSQL)
            ReturnValue += Affected
            sSQL = "UPDATE tblCtcContact SET RecCount = RecCount - " & Affected & " WHERE ContactID = " & NZInt(DR("ContactID"))
            ReturnValue += ExecSQLNonQuery(sSQL)
        Next
        DT = Nothing

        'Temp Contact table
        sSQL = "SELECT DISTINCT TempCID FROM tblCtcTempContactInfo WHERE RoleID = " & RoleID
        DT = New DataTable
        ExecSQLDR(sSQL, DT)
        ' Same pattern for temporary contacts: link rows for this role go, and each
        ' tblCtcTempContact RecCount falls by the number removed.
        For Each DR In DT.Rows
            sSQL = "DELETE FROM tblCtcTempContactInfo WHERE TempCID = " & NZInt(DR("TempCID")) & " AND RoleID = " & RoleID
            Affected = ExecSQLNonQuery(sSQL)
            ReturnValue += Affected
            sSQL = "UPDATE tblCtcTempContact SET RecCount = RecCount - " & Affected & " WHERE TempCID = " & NZInt(DR("TempCID"))
            ReturnValue += ExecSQLNonQuery(sSQL)
        Next
        DT = Nothing

        'Remove fields associated to contact so that if the contact is reused, there won't be any problems.
        sSQL = "DELETE FROM tblCtcShortlist WHERE RoleID = " & RoleID & ";DELETE FROM tblCtcTempDup WHERE RoleID = " & RoleID & ";DELETE FROM tblCtcRoleTags WHERE RoleID = " & RoleID & ";DELETE FROM tblCtcRoleData WHERE RoleID = " & RoleID & ";" & _
            "UPDATE tblCtcRoles SET ModifiedBy=" & Main.GetCurrentLoginID & ", ModifiedDate=GETDATE() WHERE RoleID=" & RoleID & ";" & _
            "DELETE FROM tblCtcRoles WHERE RoleID = " & RoleID & ";"
        ' ReturnValue is replaced here, not added to, so the value checked below and returned is
        ' this final batch's result. The ModifiedBy stamp in the batch runs just before the role
        ' row itself is deleted.
        ReturnValue = ExecSQLNonQuery(sSQL)
        Select Case ReturnValue
            Case 0
                strError &= "Error deleting contact. Please inform the system administrator.<br>"
        End Select

        Return ReturnValue
    End Function

    '--- RoleData ---
    Private Function _AddRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByVal FieldData As String, ByRef strError As String, ByVal UpdateIfExists As Boolean) As Integer
        ' Inserts one named field for a role, unless that name already exists on the role. A
        ' Nothing FieldData is stored as NULL, while an empty string is stored as is. When the
        ' field exists and UpdateIfExists is set, the call becomes an update, passed
        ' AddIfNotExists False so the two methods cannot keep calling each other.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF NOT EXISTS (SELECT RoleID FROM tblCtcRoleData WHERE FieldName = " & SQLQuotes2(FieldName, DBType.DBStringN) & " AND RoleID = " & RoleID & ") " & _
            "INSERT INTO tblCtcRoleData (RoleID, FieldName, FieldData, CreatedBy) VALUES(" & RoleID & ", " & SQLQuotes2(FieldName, DBType.DBStringN) & ", " & IIf(FieldData Is Nothing, "NULL", SQLQuotes2(FieldData, DBType.DBStringN)) & ", " & Main.GetCurrentLoginID & ")"
        Affected = ExecSQLNonQuery(sSQL)
        ' 0 means the insert ran but wrote nothing; -1 is read as the NOT EXISTS guard having
        ' skipped the insert because the field is already present.
        Select Case Affected
            Case 0
                strError &= "Error inserting records into tblCtcRoleData.<br>"
            Case -1
                If UpdateIfExists Then
                    Affected = _UpdateRoleData(RoleID, FieldName, FieldData, strError, False)
                Else
                    strError &= "Field already exist on this contact.<br>"
                End If
        End Select

        Return Affected
    End Function

    ''' <summary>
    ''' Mirrors _AddRoleData: it changes an existing field's value and stamps ModifiedBy and
    ''' ModifiedDate. Here both Nothing and an empty string become NULL, because Len of Nothing is
    ''' 0. With AddIfNotExists set, a missing field is inserted through _AddRoleData with
    ''' UpdateIfExists False, ending the fallback after one hop.
    ''' </summary>
    Private Function _UpdateRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByVal FieldData As String, ByRef strError As String, ByVal AddIfNotExists As Boolean) As Integer
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF EXISTS (SELECT RoleID FROM tblCtcRoleData WHERE FieldName = " & SQLQuotes2(FieldName, DBType.DBStringN) & " AND RoleID = " & RoleID & ") " & _
            "UPDATE tblCtcRoleData SET FieldData = " & IIf(Len(FieldData) = 0, "NULL", SQLQuotes2(FieldData, DBType.DBStringN)) & ", ModifiedBy = " & Main.GetCurrentLoginID & ", ModifiedDate = GETDATE() WHERE RoleID = " & RoleID & " AND FieldName = " & SQLQuotes2(FieldName, DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case 0
                strError &= "Error updating records to tblCtcRoleData.<br>"
            Case -1
                If AddIfNotExists Then
                    Affected = _AddRoleData(RoleID, FieldName, FieldData, strError, False)
                Else
                    strError &= "Field does not exist on this contact.<br>"
                End If
        End Select

        Return Affected
    End Function

    ''' <summary>
    ''' Deletes one named field from a role. -1 is read as the field not being there, and 0 as the
    ''' guarded delete matching nothing.
    ''' </summary>
    Private Function _DeleteRoleData(ByVal RoleID As Integer, ByVal FieldName As String, ByRef strError As String) As Integer
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF EXISTS (SELECT RoleID FROM tblCtcRoleData WHERE FieldName = " & SQLQuotes2(FieldName, DBType.DBStringN) & " AND RoleID = " & RoleID & ") " & _
            "DELETE FROM tblCtcRoleData WHERE RoleID = " & RoleID & " AND FieldName = " & SQLQuotes2(FieldName, DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case 0
                strError &= "Error deleting records from tblCtcRoleData.<br>"
            Case -1
                strError &= "Field does not exist on this contact.<br>"
        End Select

        Return Affected
    End Function

    '--- Contact group ---
    Private Function _InRoleTag(ByVal RoleID As Integer, ByVal TagName As String) As Boolean
        ' Checks a tag for one role: any returned RoleID is numeric, so True means at least one
        ' row with this tag exists for the role.
        Dim sSQL As String
        sSQL = "SELECT TOP 1 RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(TagName, DBType.DBStringN) & " AND RoleID = " & RoleID
        Return IsNumeric(ExecSQLScalar(sSQL))
    End Function

    Private Function _InRoleTagUsingPersonID(ByVal PersonID As Integer, ByVal TagName As String) As Boolean
        ' Runs the same check across every role of the person, returning True if any of the
        ' person's roles carries the tag.
        Dim sSQL As String
        sSQL = "SELECT TOP 1 PersonID FROM tblCtcRoles R INNER JOIN tblCtcRoleTags RT ON R.RoleID = RT.RoleID AND RT.TagName = " & SQLQuotes2(TagName, DBType.DBStringN) & " AND R.PersonID = " & PersonID
        Return IsNumeric(ExecSQLScalar(sSQL))
    End Function

    '--- Contact Tab ---
    Private Function _AddNewTab(ByVal TabName As String,
                          ByVal URL As String,
                          ByVal Disabled As Boolean,
                          ByVal CSS As String,
                          ByVal JS As String,
                          ByVal DispOrder As Integer,
                          ByVal TemplateID As String,
                          ByRef strError As String) As Integer
        ' Creates a tab only if no tab has this name. On success, the tab's security rows are
        ' built from TemplateID through CreateTabSecurity. That call's count is not added to the
        ' result, but its messages land in the same strError.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF NOT EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") " & _
            "INSERT INTO tblCtcTabs (TabName, URL, Disabled, CSS, JS, DispOrder) VALUES(" & SQLQuotes2(TabName, DBType.DBStringN) & ", " & SQLQuotes2(URL, DBType.DBStringN) & ", " & IIf(Disabled, 1, 0) & ", " & SQLQuotes2(CSS, DBType.DBStringN) & ", " & SQLQuotes2(JS, DBType.DBStringN) & ", " & SQLQuotes2(DispOrder, DBType.DBNumeric) & ")"
        Affected = ExecSQLNonQuery(sSQL)
        ' -1 is read as the name already existing, since the guarded insert did not run.
        Select Case Affected
            Case -1
                strError &= "Contact Tab already exists.<br>"
            Case 0
                strError &= "Error inserting records into tblCtcTabs.<br>"
            Case Else
                CreateTabSecurity(TabName, TemplateID, strError)
        End Select

        Return Affected
    End Function

    Private Function _UpdateTab(ByVal TabName As String,
                          ByVal URL As String,
                          ByVal Disabled As Boolean,
                          ByVal CSS As String,
                          ByVal JS As String,
                          ByVal DispOrder As Integer,
                          ByVal TemplateID As String,
                          ByRef strError As String) As Integer
        ' Overwrites every stored attribute of an existing tab, looked up by name; the name itself
        ' cannot change here. A Nothing TemplateID leaves the tab's security rows untouched, while
        ' any other value re-derives their targets from that template.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") " & _
            "UPDATE tblCtcTabs SET URL = " & SQLQuotes2(URL, DBType.DBStringN) & ", Disabled = " & IIf(Disabled, 1, 0) & ", CSS = " & SQLQuotes2(CSS, DBType.DBStringN) & ", JS = " & SQLQuotes2(JS, DBType.DBStringN) & ", DispOrder = " & DispOrder & " WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "Contact Tab does not exists.<br>"
            Case 0
                strError &= "Error updating records to tblCtcTabs.<br>"
            Case Else
                If TemplateID IsNot Nothing Then
                    UpdateTabSecurity(TabName, TemplateID, strError)
                End If
        End Select

        Return Affected
    End Function

    Private Function _DeleteTab(ByVal TabName As String, ByRef strError As String) As Integer
        Dim sSQL As String
        Dim Affected As Integer

        ' The tab and its security rows are removed together inside one guarded BEGIN...END block,
        ' so nothing is deleted when the tab name is unknown and no security rows outlive the tab.
        sSQL = "IF EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") BEGIN " & _
            "DELETE FROM tblCtcTabsSecurity WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ";" & _
            "DELETE FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ";END"
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "Contact Tab does not exists.<br>"
            Case 0
                strError &= "Error deleting records from tblCtcTabs.<br>"
        End Select

        Return Affected
    End Function

    ''' <summary>
    ''' Grants the permission when tblCtcTabsSecurity has a row for this tab and permission whose
    ''' Target matches the current login, as filtered by GenerateRecipientQueryStringForLoginID;
    ''' otherwise, contact admins still pass.
    ''' </summary>
    Private Function _HavetabPermission(ByVal TabName As String, ByVal PermissionType As Permission) As Boolean
        Dim ReturnValue As Boolean
        ' The GetNextNo2 result less one must exceed zero: a result of 1 gives 0 and falls through
        ' to the admin check, while 2 grants directly.
        ReturnValue = GetNextNo2("Count(TabName)", "tblCtcTabsSecurity", "Where Permission = " & CInt(PermissionType) & " AND TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target")) - 1 > 0
        If Not ReturnValue Then
            ReturnValue = IsContactAdmin()
        End If
        Return ReturnValue
    End Function

    Friend Function CreateTabSecurity(ByVal TabName As String, _
                                       ByVal TemplateID As String,
                                       ByRef strError As String) As Integer
        ' Copies every Type 'Tab' permission row of the template onto the tab, passing each Target
        ' through GenCreatorParserSQL. The guard passes if either the tab or the template exists,
        ' so a known tab with an unknown template runs an insert of zero rows and is reported as
        ' an error.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF (EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") " & _
            "OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Tab", DBType.DBStringN) & ")) " & _
             "INSERT INTO tblCtcTabsSecurity (TabName, Permission, Target) SELECT " & SQLQuotes2(TabName, DBType.DBStringN) & _
             ", Permission, " & GenCreatorParserSQL("Target") & " FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Tab", DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "TabName or TemplateID does not exist.<br>"
            Case 0
                strError &= "Error updating records into tblCtcTabsSecurity.<br>"
        End Select

        Return Affected
    End Function

    Friend Function UpdateTabSecurity(ByVal TabName As String, _
                                       ByVal TemplateID As String,
                                       ByRef strError As String) As Integer
        ' Refreshes Target on the tab's existing security rows from the template row with the same
        ' Permission. Permissions that are in the template but absent on the tab are not added,
        ' and the guard behaves as in CreateTabSecurity.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF (EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") " & _
            "OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Tab", DBType.DBStringN) & ")) " & _
             "UPDATE tblCtcTabsSecurity SET Target = " & GenCreatorParserSQL("TS.Target") & " FROM tblCtcTabsSecurity PS INNER JOIN tblCtcTemplateSecurity TS ON PS.Permission = TS.Permission WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & " AND TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("Tab", DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "TabName or TemplateID does not exist.<br>"
            Case 0
                strError &= "Error updating records into tblCtcTabsSecurity.<br>"
        End Select

        Return Affected
    End Function

    Private Sub _GetTabPermissions(ByVal TabName As String, ByRef DT As DataTable)
        ' Fills the caller's DataTable with each Permission and Target pair stored for the tab.
        Dim sSQL As String
        sSQL = "SELECT Permission, Target FROM tblCtcTabsSecurity WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN)
        ExecSQLDR(sSQL, DT)
    End Sub

    Private Function _UpdateTabPermission(ByVal TabName As String, ByVal PermissionType As Permission, ByVal Target As String, ByRef strError As String) As Integer
        ' Sets the Target for one permission of an existing tab, stored as given without
        ' GenCreatorParserSQL. If the tab exists but has no row for that permission, nothing is
        ' updated, the 0 is reported as an error, and no row is created.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF EXISTS (SELECT TabName FROM tblCtcTabs WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & ") " & _
            "UPDATE tblCtcTabsSecurity SET Target = " & SQLQuotes2(Target, DBType.DBStringN) & " WHERE TabName = " & SQLQuotes2(TabName, DBType.DBStringN) & " AND Permission = " & CInt(PermissionType)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "Contact tab does not exists.<br>"
            Case 0
                strError &= "Error updating records to tblCtcTabsSecurity.<br>"
        End Select

        Return Affected
    End Function

    Private Function _HaveTagPermission(ByVal TagName As String, ByVal PermissionType As Permission) As Boolean
        ' Tag counterpart of _HavetabPermission: the same count-minus-one test against
        ' tblCtcTagNamesSecurity, with the same contact-admin fallback.
        Dim ReturnValue As Boolean
        ReturnValue = GetNextNo2("Count(TagName)", "tblCtcTagNamesSecurity", "Where Permission = " & CInt(PermissionType) & " AND TagName = " & SQLQuotes2(TagName, DBType.DBStringN) & " AND " & Main.GenerateRecipientQueryStringForLoginID(Main.GetCurrentLoginID(), "Target")) - 1 > 0
        If Not ReturnValue Then
            ReturnValue = IsContactAdmin()
        End If
        Return ReturnValue

    End Function

    Friend Function CreateTagSecurity(ByVal TagName As String, _
                                            ByVal TemplateID As String,
                                            ByRef strError As String) As Integer
        ' Tag counterpart of CreateTabSecurity: it copies template rows of Type 'TagName' and is
        ' guarded by either the tag name or the template existing, so an unknown template on a
        ' known tag likewise reports 0.
        Dim sSQL As String
        Dim Affected As Integer

        sSQL = "IF (EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBType.DBStringN) & ") " & _
            "OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("TagName", DBType.DBStringN) & ")) " & _
             "INSERT INTO tblCtcTagNamesSecurity (TagName, Permission, Target) SELECT " & SQLQuotes2(TagName, DBType.DBStringN) & _
             ", Permission, " & GenCreatorParserSQL("Target") & " FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBType.DBStringN) & " AND Type = " & SQLQuotes2("TagName", DBType.DBStringN)
        Affected = ExecSQLNonQuery(sSQL)
        Select Case Affected
            Case -1
                strError &= "TagName or TemplateID does not exist.<br>"
            Case 0
                strError &= "Error updating records into tblCtcTagNamesSecurity.<br>"
        End Select

        Return Affected
    End Function

End Module

' Maintains contact tags, the fields linked to them, per-permission security rows, tag security
' modifiers and special email records. It does this by building T-SQL batches and running them
' through ExecSQLNonQuery, ExecSQLDR or ExecSQLScalar. String values pass through SQLQuotes2
' before being joined into the text, while enum and integer values are joined as numbers. Most
' writes sit behind an IF EXISTS or IF NOT EXISTS guard, so a missing or duplicate key leaves the
' tables unchanged. Results come back as affected-row counts, with HTML error fragments appended
' to a ByRef string, and field create, update and delete steps keep the FieldDataValueList lookup
' rows in line with the field type.
Imports System.Web
Imports System.Web.UI.WebControls
Imports ceTe.DynamicPDF
Imports System.Math
Imports System.Web.UI
Imports PetersDateInputBox
Imports JaldaZa.Web.Security
Imports System.Collections.Generic
Imports System.Text.RegularExpressions
Imports Telerik.Web.UI
Imports JaldaZa.iControls
Imports ClosedXML

Partial Public Module draraVel

    'Not good security design but will do as current GUI not having much bug
    Friend Function UpdateTagSecurity(ByVal TagName As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Either the tag existing or the template having TagName rows is enough to pass the guard.
        ' The UPDATE joins each security row to the template rows by Permission, so only
        ' permissions the template defines get a new Target, built from the template Target
        ' through GenCreatorParserSQL; the other rows keep theirs.
        Dim SQL As String = "IF (EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("TagName", DBStringN) & ")) UPDATE tblCtcTagNamesSecurity SET Target = " & GenCreatorParserSQL("TS.Target") & " FROM tblCtcTagNamesSecurity PS INNER JOIN tblCtcTemplateSecurity TS ON PS.Permission = TS.Permission WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("TagName", DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        ' The same convention is used across the module: -1 is read as the IF guard having been
        ' false so nothing ran, 0 as the statement running but touching no rows, and anything else
        ' as success; messages are appended rather than assigned, so a caller can collect errors
        ' from several calls in one string.
        Select Case RecordsAffected
            Case -1 : strError &= "TagName or TemplateID does not exist.<br>"
            Case 0 : strError &= "Error updating records into tblCtcTagNamesSecurity.<br>"
        End Select
        UpdateTagSecurity = RecordsAffected
    End Function

    ''' <summary>
    ''' Fills the caller's DataTable with one Permission and Target pair per security row of the
    ''' tag; for an unknown tag the query matches no rows.
    ''' </summary>
    Private Sub _GetTagPermissions(ByVal TagName As String, ByRef DT As DataTable)
        Dim strSQL As String = "SELECT Permission, Target FROM tblCtcTagNamesSecurity WHERE TagName = " & SQLQuotes2(TagName, DBStringN)
        ExecSQLDR(strSQL, DT)
    End Sub

    ''' <summary>
    ''' Overwrites Target only on the tag's rows for the given permission kind, which is joined into
    ''' the SQL as its numeric enum value; an unknown tag trips the guard and gives -1.
    ''' </summary>
    Private Function _UpdateTagPermission(ByVal TagName As String, ByVal PermissionType As draraVel.Permission, ByVal Target As String, ByRef strError As String) As Integer
        Dim SQL As String = "IF EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") UPDATE tblCtcTagNamesSecurity SET Target = " & SQLQuotes2(Target, DBStringN) & " WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND Permission = " & PermissionType
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Contact groups does not exists.<br>"
            Case 0 : strError &= "Error updating records to tblCtcTagNamesSecurity.<br>"
        End Select
        _UpdateTagPermission = RecordsAffected
    End Function

    Friend Function CreateFieldSecurity(ByVal FieldName As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Copies a template into new security rows, one per template permission of Type FieldName,
        ' with Target passed through GenCreatorParserSQL. There is no check for existing rows of
        ' the field; _AddNewFields calls this right after inserting the field.
        Dim SQL As String = "IF (EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("FieldName", DBStringN) & ")) INSERT INTO tblCtcFieldNamesSecurity (FieldName, Permission, Target) SELECT " & SQLQuotes2(FieldName, DBStringN) & ", Permission, " & GenCreatorParserSQL("Target") & " FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("FieldName", DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "FieldName or TemplateID does not exist.<br>"
            Case 0 : strError &= "Error updating records into tblCtcFieldNamesSecurity.<br>"
        End Select
        CreateFieldSecurity = RecordsAffected
    End Function

    Friend Function UpdateFieldSecurity(ByVal FieldName As String, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Same join and guard as UpdateTagSecurity, applied to field security rows, so only
        ' permissions present in the template get their Target replaced.
        Dim SQL As String = "IF (EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") OR EXISTS (SELECT TemplateID FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("FieldName", DBStringN) & ")) UPDATE tblCtcFieldNamesSecurity SET Target = " & GenCreatorParserSQL("TS.Target") & " FROM tblCtcFieldNamesSecurity PS INNER JOIN tblCtcTemplateSecurity TS ON PS.Permission = TS.Permission WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & " AND TemplateID = " & SQLQuotes2(TemplateID, DBStringN) & " AND Type = " & SQLQuotes2("FieldName", DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "FieldName or TemplateID does not exist.<br>"
            Case 0 : strError &= "Error updating records into tblCtcFieldNamesSecurity.<br>"
        End Select
        UpdateFieldSecurity = RecordsAffected
    End Function

    ''' <summary>
    ''' The permission holds when the GetNextNo2 result for Count(FieldName), less one, is above
    ''' zero. That count covers rows that match the field, the permission and the current login's
    ''' Target filter; for example, a result of 1 gives 0 and fails.
    ''' </summary>
    Private Function _HaveFieldPermission(ByVal FieldName As String, ByVal PermissionType As draraVel.Permission) As Boolean
        _HaveFieldPermission = GetNextNo2("Count(FieldName)", "tblCtcFieldNamesSecurity", _
                                         "Where Permission = " & PermissionType & " AND FieldName = " & SQLQuotes2(FieldName, DBStringN) & " AND " & _
                                         IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID(), "Target")) - 1 > 0
        ' Contact administrators pass even without a matching security row.
        If _HaveFieldPermission = False Then
            _HaveFieldPermission = IsContactAdmin()
        End If
    End Function

    ''' <summary>
    ''' Field counterpart of _GetTagPermissions; the DataTable receives one Permission and Target
    ''' pair per row.
    ''' </summary>
    Private Sub _GetFieldPermissions(ByVal FieldName As String, ByRef DT As DataTable)
        Dim strSQL As String = "SELECT Permission, Target FROM tblCtcFieldNamesSecurity WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN)
        ExecSQLDR(strSQL, DT)
    End Sub

    Private Function _UpdateFieldPermission(ByVal FieldName As String, ByVal PermissionType As draraVel.Permission, ByVal Target As String, ByRef strError As String) As Integer
        ' Overwrites Target for the field's rows of one permission kind; a field missing from
        ' tblCtcFieldNames gives -1.
        Dim SQL As String = "IF EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") UPDATE tblCtcFieldNamesSecurity SET Target = " & SQLQuotes2(Target, DBStringN) & " WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & " AND Permission = " & PermissionType
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Field Name does not exists.<br>"
            Case 0 : strError &= "Error updating records to tblCtcFieldNamesSecurity.<br>"
        End Select
        _UpdateFieldPermission = RecordsAffected
    End Function

    Friend Function GetFieldValueList(ByVal _ConnStr As String, ByVal Key As String) As String
        ' Returns the Description of the FieldDataValueList lookup row keyed by field name.
        ' _AddNewFields and _UpdateFields2 create that row with an empty Description for drop-down
        ' types, and _UpdateFields2 or _DeleteFields remove it.
        GetFieldValueList = ExecSQLScalar("SELECT Description FROM tblCtcLookup WHERE LookupKey=" & SQLQuotes2(Key, DBStringN) & " AND LookupCat='FieldDataValueList'")
    End Function

    Private Function _AddRoleTagFields(ByVal RoleID As Integer, ByVal TagName As String) As Integer
        ' Gives the role every field of the tag that it lacks, stamped with the current login as
        ' CreatedBy. The NOT IN filter keeps (RoleID, FieldName) unique, so a second call adds
        ' nothing. The raw count is returned with no error text.
        Dim SQL As String = "INSERT INTO tblCtcRoleData (RoleID, FieldName, CreatedBy) SELECT " & RoleID & ", FieldName, " & IGWebAppSecure.Main.GetCurrentLoginID() & " FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND FieldName NOT IN (SELECT FieldName FROM tblCtcRoleData WHERE RoleID = " & RoleID & ")"
        _AddRoleTagFields = ExecSQLNonQuery(SQL)
    End Function

    Private Function _AddRolesTagFields(ByVal FieldName As String) As Integer
        ' Works the other way: it adds the field to every role holding any tag that contains it.
        ' DISTINCT is needed because a role holding tags A and B, both listing the field, would
        ' otherwise produce two identical rows. Roles already holding the field are skipped.
        Dim SQL As String = "INSERT INTO tblCtcRoleData (RoleID, FieldName, CreatedBy) SELECT DISTINCT RoleID, FieldName, " & IGWebAppSecure.Main.GetCurrentLoginID() & " FROM tblCtcRoleTags RT INNER JOIN tblCtcTagFieldNames TFN ON RT.TagName = TFN.TagName WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcRoleData WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ")"
        _AddRolesTagFields = ExecSQLNonQuery(SQL)
    End Function

    Private Function _AddNewTags(ByVal TagName As String, ByVal DispOrder As Integer, Optional ByVal TemplateID As String = "Default", Optional ByRef strError As String = "") As Integer
        ' The IF guards only the INSERT. The EXEC of spCtc_Rebuild_TagNamesSecurityMod after the
        ' semicolon runs for the tag with argument 0 whether the tag was new or not, so the count
        ' seen here reflects the whole batch as ExecSQLNonQuery reports it.
        Dim SQL As String = "IF NOT EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") INSERT INTO tblCtcTagNames (TagName, DispOrder) VALUES (" & SQLQuotes2(TagName, DBStringN) & ", " & SQLQuotes2(DispOrder, DBNumeric) & "); EXEC dbo.spCtc_Rebuild_TagNamesSecurityMod " & SQLQuotes2(TagName, DBStringN) & ", 0;"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Could not add as TagName (" & TagName & ") already exists.<br>"
            Case 0 : strError &= "Error inserting records into tblCtcTagNames.<br>"
            ' After a successful insert, BuildGroupRolesPermissions is called with -1.
            Case Else
                iCtcGroups.BuildGroupRolesPermissions(-1)
        End Select
        _AddNewTags = RecordsAffected
    End Function

    Private Function _UpdateTags(ByVal TagName As String, ByVal DispOrder As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' Only DispOrder changes, joined as a plain integer; the tag name itself cannot be renamed
        ' here.
        Dim SQL As String = "IF EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") UPDATE tblCtcTagNames SET DispOrder = " & DispOrder & " WHERE TagName = " & SQLQuotes2(TagName, DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Could not update as TagName (" & TagName & ")  does not exist.<br>"
            Case 0 : strError &= "Error updating records to tblCtcTagNames.<br>"
        End Select
        _UpdateTags = RecordsAffected
    End Function

    Private Function _AddTagField(ByVal TagName As String, ByVal FieldName As String, ByRef strError As String) As Integer
        ' Both the tag and the field must already exist; the link row is inserted as given, and -1
        ' covers either one missing.
        Dim SQL As String = "IF EXISTS (SELECT TagName FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") AND EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") INSERT INTO tblCtcTagFieldNames (TagName, FieldName) VALUES(" & SQLQuotes2(TagName, DBStringN) & "," & SQLQuotes2(FieldName, DBStringN) & ")"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Either contact group does not exist or field name does not exist.<br>"
            Case 0 : strError &= "Error inserting record into tblCtcTagFieldNames.<br>"
        End Select
        _AddTagField = RecordsAffected
    End Function

    Private Function _DeleteTagField(ByVal TagName As String, ByVal FieldName As String, ByRef strError As String) As Integer
        ' Removes one tag-field link; -1 when that exact pair is absent.
        Dim SQL As String = "IF EXISTS (SELECT TagName FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") DELETE FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND FieldName = " & SQLQuotes2(FieldName, DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "That record you are trying to delete, does not exist.<br>"
            Case 0 : strError &= "Error deleting record from tblCtcTagFieldNames.<br>"
        End Select
        _DeleteTagField = RecordsAffected
    End Function

    Private Function _DeleteTagField(ByVal TagName As String, ByRef strError As String) As Integer
        ' Overload without FieldName that removes every field link of the tag at once; TOP 1 is
        ' enough for the existence test.
        Dim SQL As String = "IF EXISTS (SELECT TOP 1 TagName FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") DELETE FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Those records you are trying to delete, does not exist.<br>"
            Case 0 : strError &= "Error deleting records from tblCtcTagFieldNames.<br>"
        End Select
        _DeleteTagField = RecordsAffected
    End Function

    Private Function _AddTagSecurityMod(ByVal TagName As String, ByVal SecGroupID As Integer, ByRef strError As String, ByVal RebuildSecurity As Boolean) As Integer
        ' The guard keeps each (TagName, SecGroupID) pair unique, so -1 here means the pair is
        ' already present.
        Dim SQL As String = "IF NOT EXISTS (SELECT TagName FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND SecGroupID = " & SecGroupID & ") INSERT INTO tblCtcTagNamesSecurityMod (TagName, SecGroupID) VALUES(" & SQLQuotes2(TagName, DBStringN) & ", " & SecGroupID & ")"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "SecurityMod already exists.<br>"
            Case 0 : strError &= "Error inserting records into tblCtcTagNamesSecurityMod.<br>"
            Case Else    ' success update to web in memory cache of security
                System.Web.HttpContext.Current.Cache.Remove("iCtcTNSM")
                ' When RebuildSecurity is False the cache entry is still dropped, but
                ' RegenLoginSecurity is not called and login security is left as it was.
                If RebuildSecurity Then
                    RegenLoginSecurity(0, strError)
                End If
        End Select
        _AddTagSecurityMod = RecordsAffected
    End Function

    Private Function _DeleteTagSecurityMod(ByVal TagName As String, ByVal SecGroupID As Integer, ByRef strError As String, ByVal RebuildSecurity As Boolean) As Integer
        ' Deletes one (TagName, SecGroupID) modifier. A successful change drops the "iCtcTNSM"
        ' cache entry and optionally regenerates login security.
        Dim SQL As String = "IF EXISTS (SELECT TagName FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND SecGroupID = " & SecGroupID & ") DELETE FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & " AND SecGroupID = " & SecGroupID
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "SecurityMod does not exists.<br>"
            Case 0 : strError &= "Error delete records from tblCtcTagNamesSecurityMod.<br>"
            Case Else
                System.Web.HttpContext.Current.Cache.Remove("iCtcTNSM")
                If RebuildSecurity Then
                    RegenLoginSecurity(0, strError)
                End If

        End Select
        _DeleteTagSecurityMod = RecordsAffected
    End Function

    ''' <summary>
    ''' Overload without SecGroupID that removes every modifier of the tag, with the same cache and
    ''' regeneration steps on success.
    ''' </summary>
    Private Function _DeleteTagSecurityMod(ByVal TagName As String, ByRef strError As String, ByVal RebuildSecurity As Boolean) As Integer
        Dim SQL As String = "IF EXISTS (SELECT TOP 1 TagName FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") DELETE FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "SecurityMod does not exists.<br>"
            Case 0 : strError &= "Error delete records from tblCtcTagNamesSecurityMod.<br>"
            Case Else
                System.Web.HttpContext.Current.Cache.Remove("iCtcTNSM")
                If RebuildSecurity Then
                    RegenLoginSecurity(0, strError)
                End If

        End Select
        _DeleteTagSecurityMod = RecordsAffected
    End Function

    Private Function _DeleteTags(ByVal TagName As String, ByRef strError As String) As Integer
        ' This delete of target mods runs before the block below and is skipped, like it,
        ' while any role in tblCtcRoleTags still uses the tag.
        Dim SQL As String = "IF NOT EXISTS (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") DELETE FROM tblCtcTagNamesTargetMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ";"
        ExecSQLNonQuery(SQL)

        ' The child rows are deleted before the tblCtcTagNames row: field links, security
        ' modifiers, security rows, then the tag. All of this sits inside one BEGIN...END under
        ' the same role check, so a tag still held by any role keeps everything and gives -1.
        SQL = "IF NOT EXISTS (SELECT RoleID FROM tblCtcRoleTags WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ") BEGIN DELETE FROM tblCtcTagFieldNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ";DELETE FROM tblCtcTagNamesSecurityMod WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ";DELETE FROM tblCtcTagNamesSecurity WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ";DELETE FROM tblCtcTagNames WHERE TagName = " & SQLQuotes2(TagName, DBStringN) & ";END"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Contact Group still in use by other roles.<br>"
            Case 0 : strError &= "Error deleting records from TagName.<br>"
            Case Else
                ' The tag's security modifiers are gone, so the cached copy is dropped. Login
                ' security is not regenerated here.
                System.Web.HttpContext.Current.Cache.Remove("iCtcTNSM")
        End Select
        _DeleteTags = RecordsAffected
    End Function

    Private Function _AddNewFields(ByVal FieldName As String, ByVal FieldType As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        ' FieldType is joined as an integer and must match a FieldDataType lookup key for the
        ' value-list step below to apply.
        Dim SQL As String = "IF NOT EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") INSERT INTO tblCtcFieldNames (FieldName, FieldType) VALUES(" & SQLQuotes2(FieldName, DBStringN) & ", " & FieldType & ")"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Field name already exists in the system.<br>"
            Case 0 : strError &= "Error inserting records into tblCtcFieldNames.<br>"
            Case Else
                ' Security rows are created from the template before the lookup step. Their errors
                ' go into the same strError, but the returned count stays that of the field
                ' insert.
                CreateFieldSecurity(FieldName, TemplateID, strError)
                ' INSERT...SELECT adds a row only when FieldType maps to a FieldDataType lookup
                ' row whose Description is DropDownList. For example, FieldType 3 with key '3'
                ' marked DropDownList yields one value-list row with an empty Description; any
                ' other type selects nothing and nothing is inserted.
                SQL = "INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) SELECT 'FieldDataValueList', " & SQLQuotes2(FieldName, DBStringN) & ", '' FROM tblCtcLookup WHERE LookupCat = 'FieldDataType' AND Description = 'DropDownList' AND LookupKey = " & SQLQuotes2(FieldType, DBStringN)
                ExecSQLNonQuery(SQL)
        End Select
        _AddNewFields = RecordsAffected
    End Function

    Private Function _UpdateFields2(ByVal FieldName As String, ByVal FieldType As Integer, ByVal TemplateID As String, ByRef strError As String) As Integer
        Dim SQL As String = "IF EXISTS (SELECT FieldName FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") UPDATE tblCtcFieldNames SET FieldType = " & FieldType & " WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN)
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "The Field you are trying to update does not exists in the system.<br>"
            Case 0 : strError &= "Error updating records in tblCtcFieldNames.<br>"
            Case Else
                ' Passing Nothing for TemplateID leaves the field's security Targets as they are.
                If Not TemplateID Is Nothing Then
                    UpdateFieldSecurity(FieldName, TemplateID, strError)
                End If
                ' Keeps the value list in line with the new type. Switching to a drop-down type
                ' with no list adds an empty one, and switching away from drop-down deletes the
                ' existing list. Staying a drop-down keeps the current list contents, and staying
                ' a non-drop-down changes nothing.
                SQL = "IF (EXISTS (SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = 'FieldDataType' AND Description = 'DropDownList' AND LookupKey = " & SQLQuotes2(FieldType, DBStringN) & ") AND NOT EXISTS (SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = 'FieldDataValueList' AND LookupKey = " & SQLQuotes2(FieldName, DBStringN) & ")) INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES('FieldDataValueList', " & SQLQuotes2(FieldName, DBStringN) & ", '') ELSE IF (NOT EXISTS (SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = 'FieldDataType' AND Description = 'DropDownList' AND LookupKey = " & SQLQuotes2(FieldType, DBStringN) & ") AND EXISTS (SELECT LookupKey FROM tblCtcLookup WHERE LookupCat = 'FieldDataValueList' AND LookupKey = " & SQLQuotes2(FieldName, DBStringN) & ")) DELETE FROM tblCtcLookup WHERE LookupCat = 'FieldDataValueList' AND LookupKey = " & SQLQuotes2(FieldName, DBStringN)
                ExecSQLNonQuery(SQL)
        End Select
        _UpdateFields2 = RecordsAffected
    End Function

    Private Function _DeleteFields(ByVal FieldName As String, ByRef strError As String) As Integer
        ' Any role data using the field blocks the whole block and gives -1. Otherwise the lookup
        ' list, tag links and security rows are removed before the field row itself.
        Dim SQL As String = "IF NOT EXISTS (SELECT RoleID FROM tblCtcRoleData WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ") BEGIN DELETE FROM tblCtcLookup WHERE LookupCat = 'FieldDataValueList' AND LookupKey = " & SQLQuotes2(FieldName, DBStringN) & ";DELETE FROM tblCtcTagFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ";DELETE FROM tblCtcFieldNamesSecurity WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ";DELETE FROM tblCtcFieldNames WHERE FieldName = " & SQLQuotes2(FieldName, DBStringN) & ";END"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "The Field you are trying to delete is still in used.<br>"
            Case 0 : strError &= "Error deleting records from tblCtcFieldNames.<br>"
        End Select
        _DeleteFields = RecordsAffected
    End Function

    Private Function _AddNewSpecialEmail(ByVal Email As String, _
                                 ByVal Action As String, _
                                 ByVal ID As String, _
                                 ByVal FromOption As String, _
                                 ByVal FromName As String, _
                                 ByVal FromAddress As String, _
                                 ByVal ReplyToOption As String, _
                                 ByVal ReplyToName As String, _
                                 ByVal ReplyToAddress As String, _
                                 ByVal Description As String, _
                                 ByRef strError As String) As Integer
        ' Email is the unique key, so an existing address gives -1. The send, edit and security
        ' targets are always seeded with '{Security Admin}' whatever the other arguments are.
        Dim SQL As String = "IF NOT EXISTS (SELECT Email FROM tblCtcSpecialEmails WHERE Email = " & SQLQuotes2(Email, DBStringN) & ") " & _
                                " INSERT INTO tblCtcSpecialEmails (Email, Action, ID, " & _
                                "FromOption, FromName, FromAddress, ReplyToOption, ReplyToName, ReplyToAddress, Description, " & _
                                "SendTarget, EditTarget, SecTarget" & _
                                ") VALUES(" & _
                                SQLQuotes2(Email, DBStringN) & ", " & _
                                SQLQuotes2(Action, DBStringN) & ", " & _
                                SQLQuotes2(ID, DBStringN) & ", " & _
                                SQLQuotes2(FromOption, DBStringN) & ", " & _
                                SQLQuotes2(FromName, DBStringN) & ", " & _
                                SQLQuotes2(FromAddress, DBStringN) & ", " & _
                                SQLQuotes2(ReplyToOption, DBStringN) & ", " & _
                                SQLQuotes2(ReplyToName, DBStringN) & ", " & _
                                SQLQuotes2(ReplyToAddress, DBStringN) & ", " & _
                                SQLQuotes2(Description, DBStringN) & ", " & _
                                "'{Security Admin}', '{Security Admin}', '{Security Admin}')"
        Dim RecordsAffected As Integer = ExecSQLNonQuery(SQL)

        Select Case RecordsAffected
            Case -1 : strError &= "Special Email already exists.<br>"
            Case 0 : strError &= "Error inserting records into tblCtcSpecialEmails.<br>"
        End Select
        _AddNewSpecialEmail = RecordsAffected
    End Function

End Module

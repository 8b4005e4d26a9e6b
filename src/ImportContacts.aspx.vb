' Uploads a spreadsheet of contacts, previews one chosen sheet, and imports its rows into person
' and role tables according to a saved import map. btnImport_Click saves the upload through
' DoUpload, reads the workbook's sheet names into ddlSheetName and calls LoadImports, which shows
' a preview from getCurImpDt. btnImportNow_Click checks the sheet against the selected map, loads
' the map's field definitions and hands both to UpdateWithInsert, which decides for each row
' whether to insert or update and then attaches tags. The per-login file path, rebuilt into
' strConn on every request, is shared by every read, by DoUpload and by ClearImportFile. lblError
' collects messages during one request, and success is reported only while it stays empty.
#Region " Imports "
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.SqlClient
Imports System.Math
Imports System.Data.OleDb
Imports System.Text.RegularExpressions
Imports draraVel.ModuleMembership
Imports IGWebAppSecure.Main
#End Region

#Region " Imports Contacts Class "
Public Class ImportContacts
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' OLE DB connection string for the current login's import file, rebuilt in every Page_Load.
    ''' HDR=Yes takes the first sheet row as column names, and IMEX=1 reads columns of mixed types
    ''' as text.
    ''' </summary>
    Dim strConn As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Cleared on every request, so any text found here later came from steps of this postback
        ' alone.
        lblError.Text = ""
        ' The file name here must match the one DoUpload writes and ClearImportFile deletes, or
        ' reads will open a different or absent file.
        strConn = "Provider=Microsoft.Jet.OLEDB.4.0;Extended Properties=""Excel 8.0;HDR=Yes;IMEX=1"";Data Source=" _
                    & ImptPath & "\import" & GetCurrentLoginID() & ".xls"
        ' The lists are filled only on the first request; on postbacks they keep their items and
        ' selection from view state.
        If Not IsPostBack Then
            PopulateMap()
            ddlTemplateID.ConnectionString = ConnStr
            ddlTemplateID.Populate(False, "", "")
        End If

        ' A positive number in the hidden field rebuilds the map list with that map selected;
        ' resetting it to "0" keeps later postbacks from repeating the rebuild.
        If NZInt(hRefresh.Value, 0) > 0 Then
            PopulateMap(NZInt(hRefresh.Value, 0))
            hRefresh.Value = "0"
        End If

    End Sub
    ''' <summary>
    ''' The default of -1 selects the "Select an import map" item, whose value "-1"
    ''' btnImportNow_Click rejects.
    ''' </summary>
    Private Sub PopulateMap(Optional ByVal value As Integer = -1)

        ddlMaps.ConnectionString = ConnStr
        ddlMaps.Populate(True, "Select an import map", "-1")
        ddlMaps.SelectedValue = value

    End Sub
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImport.Click
        ' Any earlier file is deleted first, so a failed upload cannot leave an older file to be
        ' read in its place.
        Call ClearImportFile() '132741
        Dim ResultMsg As String = ""

        If DoUpload(ResultMsg) Then
            With New OleDb.OleDbConnection(strConn)
                Try
                    .Open()
                    ' The fourth restriction limits the schema rows to the TABLE type, which is
                    ' how the provider lists worksheets and named ranges.
                    Dim objSchemaTable As DataTable = .GetOleDbSchemaTable(OleDb.OleDbSchemaGuid.Tables, New Object() {Nothing, Nothing, Nothing, "TABLE"})
                    ddlSheetName.DataSource = objSchemaTable
                    ddlSheetName.DataBind()
                    For Each li As ListItem In ddlSheetName.Items
                        ' Names that the provider wraps in quotes are unwrapped and doubled quotes
                        ' collapsed, e.g. 'Bob''s$' becomes Bob's$. The value is set to the same
                        ' text because getCurImpDt puts it inside square brackets.
                        li.Text = Replace(Regex.Replace(li.Text, "^'(.+?)'$", "$1"), "''", "'")
                        li.Value = li.Text
                    Next
                    Call LoadImports()
                Catch ex As OleDb.OleDbException
                    Dim sMsg As String = String.Empty
                    ' Walks the inner-exception chain. Backslashes are escaped before quotes so
                    ' the added escapes are not doubled, and each message ends with a literal \n
                    ' for the alert string.
                    Do
                        sMsg &= Replace(Replace(ex.Message, "\", "\\"), "'", "\'") & "\n"
                        ex = ex.InnerException
                    Loop While Not ex Is Nothing
                    Dim jsAlert As String = "<script>alert('Invalid import file uploaded.\n" & sMsg & "');</script>"
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "err", jsAlert)
                    ModuleLog(sMsg, SeverityLvl.ErrorLogOnly, False, False)
                Finally
                    ' Runs whether or not reading the schema failed, so the connection to the file
                    ' is not left open for later reads or deletion.
                    .Close()
                End Try
            End With
        End If
    End Sub
    ''' <summary>
    ''' Swaps the upload panel for the preview, labels the import button with the sheet name and
    ''' binds at most ddlMaxRows rows. A bind failure is only logged, so the grid can be left empty
    ''' with no message.
    ''' </summary>
    Private Sub LoadImports()

        pnImports.Visible = True
        pnUpload.Visible = False
        btnImportNow.Text = "Import [" & ddlSheetName.SelectedValue & "] Now"
        btnImportNow.ConfirmationMessage = "Are you sure you want to import [" & ddlSheetName.SelectedValue & "]?"
        dgImports.DataSource = getCurImpDt(ddlMaxRows.SelectedValue)
        Try
            dgImports.DataBind()
        Catch ex As Exception
            ModuleLog(ex.Message, SeverityLvl.ErrorLogOnly, False, False)
        End Try

    End Sub
    ''' <summary>
    ''' Each dtFields row maps a sheet column (FieldOrder, starting at 1) to a database field.
    ''' DispOrder selects its role: 1 PersonID, 2–30 person fields, 31 RoleID, 32–60 first-role
    ''' fields, 61 second RoleID, 62 a second-role field whose empty cell counts as null, 63–90
    ''' other second-role fields, and 999 a tag column. Each row is matched by explicit IDs or by
    ''' key fields, then inserted or updated.
    ''' </summary>
    Private Sub UpdateWithInsert(ByVal dtImp As DataTable, ByVal dtFields As DataTable, ByVal bHavePID As Boolean)

        Dim strSQL As String, strSQL1 As String
        Dim strUpdate As String, strUpdate1 As String, strUpdate2 As String
        Dim strInsert As String, strInsert1 As String, strInsert2 As String
        Dim strSet1 As String, strValues1 As String, strSet2 As String, strValues2 As String
        Dim strKey As String, strKey1 As String, strKey2 As String
        Dim strPersonWhere As String, strRoleWhere1 As String, strRoleWhere2 As String
        Dim i As Integer, dr As DataRow
        Dim intPersonID As Integer, intPersonCnt As Integer
        Dim intRoleFlds As Integer, intRoleCnt As Integer, intRoleID As Integer
        Dim intRole2Flds As Integer, intRole2Cnt As Integer, intRole2ID As Integer
        Dim strFrom As String, strName As String, strFinal As String
        Dim strTags As String   'Task #: 132741
        Dim blnFname As Boolean
        Dim blnNameInc As Boolean

        strUpdate = "UPDATE tblCtcPersons SET "
        strUpdate1 = "UPDATE tblCtcRoles SET "
        strUpdate2 = "UPDATE tblCtcRoles SET "
        strInsert = "INSERT INTO tblCtcPersons ("
        strInsert1 = "INSERT INTO tblCtcRoles ("
        strInsert2 = "INSERT INTO tblCtcRoles ("
        strFrom = "tblCtcPersons INNER JOIN tblCtcRoles ON tblCtcPersons.PersonID = tblCtcRoles.PersonID"
        blnNameInc = False
        For i = 0 To dtImp.Rows.Count - 1
            strSQL1 = ""
            strValues1 = ""
            strValues2 = ""
            strSQL = ""
            strSet1 = ""
            strSet2 = ""
            strPersonWhere = ""
            strRoleWhere1 = ""
            strRoleWhere2 = ""
            strKey = ""
            strKey1 = ""
            strKey2 = ""
            strTags = ""
            strFinal = ""
            strName = ""
            intRoleFlds = 0
            intRole2Flds = 0
            intRoleID = 0
            intRole2ID = 0
            intPersonID = 0
            ' A count of -1 means no lookup ran, so the later "<= 1" checks let updates through
            ' when an explicit ID was given.
            intPersonCnt = -1
            intRoleCnt = -1
            intRole2Cnt = -1
            blnFname = False
            With dtImp.Rows(i)
                ' INSERT column lists are built only on row 0, but the value strings are built on
                ' every row in this same sort order. Each branch appends exactly one value per
                ' field, which keeps values lined up with columns.
                For Each dr In dtFields.Select("1=1", "TableName DESC, DispOrder ASC")
                    Select Case NZInt(dr("DispOrder"), 0)
                        Case 1 'PersonID
                            ' FieldOrder starts at 1, so subtracting one gives the DataTable
                            ' column index; FieldOrder 3 reads column 2.
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                strPersonWhere = "tblCtcPersons.PersonID = " & NZInt(.Item(dr("FieldOrder") - 1), 0)
                                intPersonID = NZInt(.Item(dr("FieldOrder") - 1), 0)
                            End If
                        Case 2 To 30 'person fields
                            If i = 0 Then
                                strInsert &= dr("FieldName") & ", "
                                If dr("FieldName") = "DisplayName" Then
                                    blnNameInc = True
                                End If
                            End If
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                If dr("DispOrder") >= 2 And dr("DispOrder") <= 6 Then
                                    ' Fields 2–6 are joined with spaces into a generated name,
                                    ' each cut to its Length when Length is numeric; a Length of
                                    ' 10 turns "Christopher" into "Christophe".
                                    strName &= IIf(strName <> "", " ", "") & If(IsNumeric(dr("Length")), Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), NZStr(.Item(dr("FieldOrder") - 1), ""))
                                End If
                                If IsNumeric(dr("Length")) Then
                                    strSQL &= dr("FieldName") & " = " & SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                    strSQL1 &= SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                Else
                                    strSQL &= dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                    strSQL1 &= SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                End If
                                ' A person key also goes into both role keys, so role lookups
                                ' through the join match on person keys too.
                                If dr("IsKey") Then
                                    strKey &= IIf(strKey = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                    strKey1 &= IIf(strKey1 = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                    strKey2 &= IIf(strKey2 = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                End If
                            ElseIf dr("FieldName") = "DisplayName" Then
                                ' An empty DisplayName cell puts the generated name into the
                                ' insert values only, not into the update SET, so an existing
                                ' person's name is kept. The name is complete only if DisplayName
                                ' sorts after fields 2–6.
                                strSQL1 &= SQLQuotes2(Left(strName, dr("Length")), DBType.DBStringN) & ", "
                            Else
                                ' Other empty cells write an explicit NULL, so on update an empty
                                ' cell clears the stored value.
                                strSQL &= dr("FieldName") & " = NULL, "
                                strSQL1 &= "NULL, "
                            End If
                        Case 31 'RoleID
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                strRoleWhere1 = "RoleID = " & NZInt(.Item(dr("FieldOrder") - 1), 0)
                                intRoleID = NZInt(.Item(dr("FieldOrder") - 1), 0)
                            End If
                        Case 32 To 60 'role fields
                            If i = 0 Then
                                strInsert1 &= dr("FieldName") & ", "
                            End If
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                ' Counts the non-null first-role cells; zero means no first-role
                                ' insert is made later.
                                intRoleFlds += 1
                                If IsNumeric(dr("Length")) Then
                                    strSet1 &= dr("FieldName") & " = " & SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                    strValues1 &= SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                Else
                                    strSet1 &= dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                    strValues1 &= SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                End If
                                If dr("IsKey") Then
                                    strKey1 &= IIf(strKey1 = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                End If
                            Else
                                strSet1 &= dr("FieldName") & " = NULL, "
                                strValues1 &= "NULL, "
                            End If
                        Case 61 'second RoleID
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                strRoleWhere2 = "RoleID = " & NZInt(.Item(dr("FieldOrder") - 1), 0)
                                intRole2ID = NZInt(.Item(dr("FieldOrder") - 1), 0)
                            End If
                        Case 62
                            If i = 0 Then
                                strInsert2 &= dr("FieldName") & ", "
                            End If
                            ' Unlike the other branches, an empty string is treated like a null
                            ' here.
                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) And Len(NZStr(.Item(dr("FieldOrder") - 1), "")) > 0 Then
                                intRole2Flds += 1
                                If IsNumeric(dr("Length")) Then
                                    strSet2 &= dr("FieldName") & " = " & SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                    strValues2 &= SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                Else
                                    strSet2 &= dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                    strValues2 &= SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                End If
                                If dr("IsKey") Then
                                    strKey2 &= IIf(strKey2 = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                End If
                            Else
                                ' Sets blnFname, which the default-role decision below reads. An
                                ' empty key uses IS NULL because "= NULL" never matches in SQL.
                                blnFname = True
                                strSet2 &= dr("FieldName") & " = NULL, "
                                strValues2 &= "NULL, "
                                If dr("IsKey") Then
                                    strKey2 &= IIf(strKey2 = "", "", " AND ") & dr("FieldName") & " IS NULL"
                                End If
                            End If
                        Case 63 To 90 'second role fields
                            If i = 0 Then
                                strInsert2 &= dr("FieldName") & ", "
                            End If

                            If Not IsDBNull(.Item(dr("FieldOrder") - 1)) Then
                                intRole2Flds += 1
                                If IsNumeric(dr("Length")) Then
                                    strSet2 &= dr("FieldName") & " = " & SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                    strValues2 &= SQLQuotes2(Left(NZStr(.Item(dr("FieldOrder") - 1), ""), dr("Length")), DBType.DBStringN) & ", "
                                Else
                                    strSet2 &= dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                    strValues2 &= SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN) & ", "
                                End If
                                If dr("IsKey") Then
                                    strKey2 &= IIf(strKey2 = "", "", " AND ") & dr("FieldName") & " = " & SQLQuotes2(NZStr(.Item(dr("FieldOrder") - 1), ""), DBType.DBStringN)
                                End If
                            Else
                                strSet2 &= dr("FieldName") & " = NULL, "
                                strValues2 &= "NULL, "
                            End If
                        Case 999 'AddTag
                            ' Only one tag value is kept; a later tag column in the same row
                            ' overwrites an earlier one.
                            strTags = Trim(NZStr(.Item(dr("FieldOrder") - 1), ""))
                    End Select
                Next
            End With

            If i = 0 Then
                ' Closes the column lists once. DisplayName is added when the map lacks it, and
                ' the role lists end with PersonID, matching the values appended at insert time.
                strInsert &= IIf(blnNameInc, "", "DisplayName, ") & "CreatedBy) VALUES ("
                strInsert1 &= "CreatedBy, PersonID) VALUES ("
                strInsert2 &= "CreatedBy, PersonID) VALUES ("
            End If

            If strKey1 <> "" And strRoleWhere1 = "" Then
                ' With no explicit RoleID, the first-role keys are looked up through the
                ' person–role join, and every GetNextNo2 result here has one subtracted before
                ' use. A positive count adopts the key as the role's WHERE clause and fetches its
                ' RoleID and PersonID. A count of 2 later blocks the update for this table.
                intRoleCnt = GetNextNo2("Count(RoleID)", strFrom, "WHERE " & strKey1) - 1
                If intRoleCnt > 0 Then
                    strRoleWhere1 = strKey1
                    intRoleID = GetNextNo2("RoleID", strFrom, "WHERE " & strKey1) - 1
                    intPersonID = GetNextNo2("PersonID", "tblCtcRoles", "WHERE RoleID = " & intRoleID) - 1
                End If
            End If

            If strKey2 <> "" And strRoleWhere2 = "" Then
                ' Same lookup for the second role; its PersonID replaces any found through the
                ' first role.
                intRole2Cnt = GetNextNo2("Count(RoleID)", strFrom, "WHERE " & strKey2) - 1
                If intRole2Cnt > 0 Then
                    strRoleWhere2 = strKey2
                    intRole2ID = GetNextNo2("RoleID", strFrom, "WHERE " & strKey2) - 1
                    intPersonID = GetNextNo2("PersonID", "tblCtcRoles", "WHERE RoleID = " & intRole2ID) - 1
                End If
            End If

            ' Person keys are tried only when no explicit ID or role match already identifies the
            ' row.
            If strKey <> "" And strPersonWhere = "" And strRoleWhere1 = "" And strRoleWhere2 = "" Then
                intPersonCnt = GetNextNo2("Count(PersonID)", "tblCtcPersons", "WHERE " & strKey) - 1
                If intPersonCnt > 0 Then
                    strPersonWhere = strKey
                    intPersonID = GetNextNo2("PersonID", "tblCtcPersons", "WHERE " & strKey) - 1
                End If
            End If

            If strPersonWhere = "" And strRoleWhere1 = "" And strRoleWhere2 = "" Then
                ' With nothing matched, a new person is inserted, SCOPE_IDENTITY returns the new
                ' PersonID, and security is created from the chosen template.
                intPersonID = NZInt(ExecSQLScalar(strInsert & strSQL1 & IIf(blnNameInc, "", SQLQuotes2(strName, DBType.DBStringN) & ", ") & GetCurrentLoginID() & ");SELECT SCOPE_IDENTITY() as PersonID;", 240, False, ""), 0)
                Call CreatePersonSecurity(intPersonID, ddlTemplateID.SelectedValue, lblError.Text)

                ' An empty role is created when the row has no first-role values, unless column 62
                ' was empty while second-role values exist.
                If intRoleFlds = 0 And (Not blnFname Or intRole2Flds = 0) Then
                    intRoleID = NZInt(ExecSQLScalar("INSERT INTO tblCtcRoles (CreatedBy,PersonID) VALUES(" & GetCurrentLoginID() & ", " & intPersonID & ");SELECT SCOPE_IDENTITY() as RoleID;", 240, False, ""), 0)
                    If intRoleID = 0 Then
                        lblError.Text &= "Error importing New Contact's Personal Role for row " & CStr(i + 1) & "<br>"
                    End If
                End If
            ElseIf strSQL <> "" And intPersonCnt <= 1 Then
                ' Only when at most one person matched. The WHERE clause joins whichever
                ' identifiers are set with AND; PersonID 5 and RoleID 9 give
                ' "tblCtcPersons.PersonID = 5 AND RoleID = 9".
                strFinal = strUpdate & strSQL & "ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() FROM " & strFrom & " WHERE " & strPersonWhere & IIf(strPersonWhere <> "" And strRoleWhere1 <> "", " AND ", "") & strRoleWhere1 & IIf((strPersonWhere <> "" Or strRoleWhere1 <> "") And strRoleWhere2 <> "", " AND ", "") & strRoleWhere2 & ";"
            End If

            If strRoleWhere1 = "" Then
                If intRoleFlds > 0 Then
                    ' An unmatched first role with values is inserted under intPersonID, whether
                    ' that ID is new or was found by lookup.
                    intRoleID = NZInt(ExecSQLScalar(strInsert1 & strValues1 & GetCurrentLoginID() & ", " & intPersonID & ");SELECT SCOPE_IDENTITY() as RoleID;", 240, False, ""), 0)
                    If intRoleID = 0 Then
                        lblError.Text &= "Error importing New Contact's Role for row " & CStr(i + 1) & "<br>"
                    End If
                End If
            ElseIf strSet1 <> "" And intRoleCnt <= 1 Then
                strFinal &= strUpdate1 & strSet1 & "ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() FROM " & strFrom & " WHERE " & strPersonWhere & IIf(strPersonWhere <> "" And strRoleWhere1 <> "", " AND ", "") & strRoleWhere1 & ";"
            End If

            If strRoleWhere2 = "" Then
                If intRole2Flds > 0 Then
                    ' Same for the second role; a returned 0 is reported as a failure for this
                    ' row.
                    intRole2ID = NZInt(ExecSQLScalar(strInsert2 & strValues2 & GetCurrentLoginID() & ", " & intPersonID & ");SELECT SCOPE_IDENTITY() as RoleID;", 240, False, ""), 0)
                    If intRole2ID = 0 Then
                        lblError.Text &= "Error importing New Contact's Role for row " & CStr(i + 1) & "<br>"
                    End If
                End If
            ElseIf strSet2 <> "" And intRole2Cnt <= 1 Then
                strFinal &= strUpdate2 & strSet2 & "ModifiedBy = " & GetCurrentLoginID() & ", ModifiedDate = GETDATE() FROM " & strFrom & " WHERE " & strPersonWhere & IIf(strPersonWhere <> "" And strRoleWhere2 <> "", " AND ", "") & strRoleWhere2 & ";"
            End If

            If strFinal <> "" Then
                ' The updates for person and both roles run as one batch; zero affected rows is
                ' reported as a failure for the row.
                If ExecSQLNonQuery(strFinal, 240, False, "") = 0 Then
                    lblError.Text &= "Error importing Existing Contact for row " & CStr(i + 1) & "<br>"
                End If
            End If
            'Task #: 132741
            If Len(strTags) > 0 Then
                Call AddNewTags2(strTags, 3, "Default", Nothing)
                ' The second role is preferred when both roles have IDs.
                If intRole2ID > 0 Then
                    ' An aggregate with no GROUP BY returns one row when no matching tag exists
                    ' and none otherwise, so the tag is inserted only once per role.
                    Call ExecSQLNonQuery("INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) SELECT " & intRole2ID & ", " & SQLQuotes2(strTags, DBType.DBStringN) & ", " & GetCurrentLoginID() & " FROM tblCtcRoleTags WHERE RoleID = " & intRole2ID & " AND TagName = " & SQLQuotes2(strTags, DBType.DBStringN) & " HAVING COUNT(RoleID) = 0", 240, False, "")
                ElseIf intRoleID > 0 Then
                    Call ExecSQLNonQuery("INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) SELECT " & intRoleID & ", " & SQLQuotes2(strTags, DBType.DBStringN) & ", " & GetCurrentLoginID() & " FROM tblCtcRoleTags WHERE RoleID = " & intRoleID & " AND TagName = " & SQLQuotes2(strTags, DBType.DBStringN) & " HAVING COUNT(RoleID) = 0", 240, False, "")
                End If
            End If

            ' The selected map's name is attached to the role as a tag in the same way.
            If intRole2ID > 0 Then
                Call ExecSQLNonQuery("INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) SELECT " & intRole2ID & ", " & SQLQuotes2(ddlMaps.SelectedItem.Text, DBType.DBStringN) & ", " & GetCurrentLoginID() & " FROM tblCtcRoleTags WHERE RoleID = " & intRole2ID & " AND TagName = " & SQLQuotes2(ddlMaps.SelectedItem.Text, DBType.DBStringN) & " HAVING COUNT(RoleID) = 0", 240, False, "")
            ElseIf intRoleID > 0 Then
                Call ExecSQLNonQuery("INSERT INTO tblCtcRoleTags (RoleID, TagName, CreatedBy) SELECT " & intRoleID & ", " & SQLQuotes2(ddlMaps.SelectedItem.Text, DBType.DBStringN) & ", " & GetCurrentLoginID() & " FROM tblCtcRoleTags WHERE RoleID = " & intRoleID & " AND TagName = " & SQLQuotes2(ddlMaps.SelectedItem.Text, DBType.DBStringN) & " HAVING COUNT(RoleID) = 0", 240, False, "")
            End If
        Next i

    End Sub
    Private Sub ClearImportFile() '132741
        ' Errors are ignored, so a file that cannot be deleted does not stop the caller.
        On Error Resume Next
        Dim strFilePath As String = ImptPath & "\import" & GetCurrentLoginID() & ".xls"
        If IO.File.Exists(strFilePath) Then
            IO.File.Delete(strFilePath)
        End If
    End Sub
    ''' <summary>
    ''' Returns False when no file was posted. On a save error it adds a message and ends with the
    ''' default False. The file is always saved under the .xls name that strConn expects.
    ''' </summary>
    Private Function DoUpload(Optional ByRef ResultMsg As String = "") As Boolean
        Dim strFullPath As String

        If CSVChooser.PostedFile.FileName = "" Then Return False

        Try
            strFullPath = ImptPath & "\import" & GetCurrentLoginID() & ".xls"
            CSVChooser.PostedFile.SaveAs(strFullPath)
            Return True
        Catch ex As Exception
            lblError.Text &= "Failed to upload file: " & ex.Message & "<br>"
        End Try
    End Function
    Private Sub btnImportNow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnImportNow.Click

        Dim strSQL As String
        Dim dtIE As DataTable
        Dim dtCtcFld As DataTable

        ' "-1" is the placeholder item added by PopulateMap.
        If ddlMaps.SelectedValue = "-1" Then
            lblError.Text &= "Please select an import map.<br>"
        Else
            ' No row limit given, so getCurImpDt uses "100 PERCENT" and reads the whole sheet.
            dtIE = getCurImpDt()
            ' The map's FieldCount, minus one like every GetNextNo2 result here, must equal the
            ' sheet's column count. Any mismatch, not only fewer columns, stops the import; an
            ' unreadable sheet has 0 columns and stops here too.
            If dtIE.Columns.Count <> GetNextNo2("FieldCount", "tblCtcIEMaps", "WHERE MapID = " & Val(ddlMaps.SelectedValue)) - 1 Then
                lblError.Text &= "Import file have lesser fields then the selected import map.<br>"
            Else
                ' Field definitions come from the map joined to the IEMaps lookup entries; Val
                ' turns the selected value into a number.
                strSQL = "SELECT TableName, FieldName, Length, FieldOrder, DispOrder, IsKey " &
                        "FROM tblCtcIEMapFields INNER JOIN tblCtcLookup ON tblCtcLookup.LookupKey = tblCtcIEMapFields.Alias AND tblCtcLookup.LookupCat = 'IEMaps' " &
                        "WHERE MapID = " & Val(ddlMaps.SelectedValue) & " ORDER BY DispOrder, FieldOrder"
                dtCtcFld = New DataTable
                ExecSQLDR(strSQL, dtCtcFld, 240, False, "")
                ' The map name is created as a tag before any row is imported, so rows can be
                ' tagged with it.
                AddNewTags2(Trim(ddlMaps.SelectedItem.Text), 3, "Default", lblError.Text) 'Task #: 132741
                ' The third argument is true only when exactly one mapped field has DispOrder 1.
                UpdateWithInsert(dtIE, dtCtcFld, dtCtcFld.Select("DispOrder = 1").Length = 1)
                If lblError.Text = "" Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "Success", "<script>alert('Contacts are Imported Successfully.');</script>")
                End If
            End If
        End If

    End Sub
    ''' <summary>
    ''' Both parts of the query are checked before use. strTop must be digits with an optional
    ''' PERCENT, and the sheet name may not hold square brackets, since it sits inside them. For
    ''' example, "50" and Sheet1$ give SELECT TOP 50 * FROM [Sheet1$].
    ''' </summary>
    Function getCurImpDt(Optional ByVal strTop As String = "100 PERCENT") As DataTable
        Dim strSQL As String
        Dim dt As New DataTable
        Dim strSheet As String = ddlSheetName.SelectedValue
        strTop = Trim(strTop)
        If strTop Is Nothing OrElse strSheet Is Nothing _
            OrElse Not Regex.IsMatch(strTop, "^\d+( PERCENT)?$", RegexOptions.IgnoreCase) _
            OrElse strSheet.IndexOfAny(New Char() {"]"c, "["c}) >= 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "err", "<script>alert('Invalid import file uploaded');</script>")
            Return dt
        End If
        strSQL = "SELECT TOP " & strTop & " * FROM [" & strSheet & "]"
        Dim da As New OleDb.OleDbDataAdapter(strSQL, strConn)
        Try
            ' On failure an alert is registered and the empty or partly filled table is still
            ' returned.
            da.Fill(dt)
        Catch ex As Exception
            ClientScript.RegisterClientScriptBlock(Me.GetType, "err", "<script>alert('Invalid import file uploaded');</script>")
        End Try
        Return dt
    End Function
    Private Sub ddlSheetName_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlSheetName.SelectedIndexChanged
        ' Reloads the preview for the newly chosen sheet.
        LoadImports()
    End Sub
    Private Sub btnClearImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClearImport.Click
        ' Deletes the uploaded file and returns to the upload panel.
        ClearImportFile() '132741
        pnImports.Visible = False
        pnUpload.Visible = True
    End Sub
    Private Sub ddlMaxRows_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlMaxRows.SelectedIndexChanged
        ' Reloads the preview with the new row limit.
        LoadImports()
    End Sub
End Class
#End Region

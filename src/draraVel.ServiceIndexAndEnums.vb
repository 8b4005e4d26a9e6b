' Writes communication records to tblCtcContact, including the SendViaSvcIndex column, and builds
' file-manager links for group and person folders; it also holds the module's permission and
' return-code enums. Inserts build one INSERT plus SELECT SCOPE_IDENTITY, then attach security
' from a template to the new ID. Updates go through UpdateContact2WSvcIndex, which checks edit
' rights on the contact and on any template before _UpdateContactWSvcIndex builds a partial
' UPDATE. GetFilePathForPersonID may seed missing config rows and refresh the module-level
' CtcEntityFileDir and CtcEntityFileRootID, which GetRelativeFilePathForPersonID needs before it
' will query anything.
Imports System.IO

Partial Public Module draraVel

  ''' <summary>
  ''' Inserts one row and returns its new ContactID, or 0 when nothing is created; errors are
  ''' appended to strError as an HTML list item rather than raised. String arguments left as Nothing
  ''' become NULL, and numeric arguments become NULL unless IsNumeric accepts them, e.g. InfoID "17"
  ''' gives 17 and "n/a" gives NULL.
  ''' </summary>
  Private Function _CreateContactWSvcIndex(ContactPersonLoginID As String, RoleTag As String, FilterCond As String, FilterRoleTag As String, _
                                   TargetDate As String, FromAddress As String, Subject As String, Message As String, Medium As String, URL As String, _
                                   Misc As String, Direction As String, BCCAddress As String, RecCount As Integer, Amount As String, _
                                   InfoID As String, FileID As String, OContactID As String, strProjectID As String, Status As String, TemplateID As String, _
                                   SvcIndex As String, ByRef strError As String) As Integer
    ' Preset so a failure before the scalar result is assigned returns 0.
    _CreateContactWSvcIndex = 0

    On Error GoTo ErrHandler

    Dim SQL As String
    ' RecCount is an Integer and is written as is, while the login ID is parsed: "42" is stored as
    ' 42 and a non-numeric value as NULL.
    SQL = "INSERT INTO tblCtcContact (RecCount, ContactPerson, RoleTag, FilterCond, FilterRoleTag, TargetDate, FromAddress, Subject, Message, " & _
                                      "Medium, URL, Misc, Direction, BCCAddress, Amount, InfoID, FileID, OContactID, ProjectID, OStatus, SendViaSvcIndex) " & _
                                          "VALUES(" & RecCount & ", " & IIf(IsNumeric(ContactPersonLoginID), NZInt(ContactPersonLoginID, 0), "NULL") & ", " & _
                                                                     IIf(RoleTag Is Nothing, "NULL", SQLQuotes2(RoleTag, DBType.DBStringN)) & ", " & _
                                                                     IIf(FilterCond Is Nothing, "NULL", SQLQuotes2(FilterCond, DBType.DBStringN)) & ", " & _
                                                                     IIf(FilterRoleTag Is Nothing, "NULL", SQLQuotes2(FilterRoleTag, DBType.DBStringN))

    ' An unparsable or missing TargetDate falls back to the server's current time rather than
    ' NULL.
    If IsDate(TargetDate) Then
      SQL &= ", " & SQLQuotes2(TargetDate, DBType.DBDateTime)
    Else
      SQL &= ", " & "GETDATE()"
    End If

    ' Only a FromAddress of Nothing picks up a default: for medium "email" in any letter case it
    ' uses the default SMTP sender, for other media NULL. Status keeps only its first character,
    ' so "Active" is stored as "A". The trailing SELECT SCOPE_IDENTITY makes the batch return the
    ' new row's ID as a scalar.
    SQL &= ", " & IIf(FromAddress Is Nothing, IIf(UCase(Medium) = "EMAIL", SQLQuotes2(DefaultEmailSettings.SMTPEmailAddr, DBType.DBStringN), "NULL"), SQLQuotes2(FromAddress, DBType.DBStringN)) & ", " & _
                          IIf(Subject Is Nothing, "NULL", SQLQuotes2(Subject, DBType.DBStringN)) & ", " & _
                          IIf(Message Is Nothing, "NULL", SQLQuotes2(Message, DBType.DBStringN)) & ", " & _
                          IIf(Medium Is Nothing, "NULL", SQLQuotes2(Medium, DBType.DBStringN)) & ", " & _
                          IIf(URL Is Nothing, "NULL", SQLQuotes2(URL, DBType.DBStringN)) & ", " & _
                          IIf(Misc Is Nothing, "NULL", SQLQuotes2(Misc, DBType.DBStringN)) & ", " & _
                          IIf(Direction Is Nothing, "NULL", SQLQuotes2(Direction, DBType.DBStringN)) & ", " & _
                          IIf(BCCAddress Is Nothing, "NULL", SQLQuotes2(BCCAddress, DBType.DBStringN)) & ", " & _
                          IIf(IsNumeric(Amount), NZDec(Amount, 0), "NULL") & ", " & _
                          IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL") & ", " & _
                          IIf(IsNumeric(FileID), NZInt(FileID, 0), "NULL") & ", " & _
                          IIf(IsNumeric(OContactID), NZInt(OContactID, 0), "NULL") & ", " & _
                          IIf(strProjectID Is Nothing, "NULL", SQLQuotes2(strProjectID, DBType.DBStringN)) & ", " & _
                          IIf(Status Is Nothing, "NULL", SQLQuotes2(Left(Status, 1), DBType.DBStringN)) & ", " & _
                          IIf(IsNumeric(SvcIndex), NZInt(SvcIndex, 0), "NULL") & "); SELECT SCOPE_IDENTITY() as ContactID;"


    ' NZInt turns a missing or null scalar into 0, which the next check treats as a failed insert.
    _CreateContactWSvcIndex = NZInt(ExecSQLScalar(SQL, 240, False, ""), 0)

    ' Security is applied only when a row exists to attach it to.
    If _CreateContactWSvcIndex > 0 Then
      Call CreateContactSecurity(_CreateContactWSvcIndex, TemplateID, strError)
    End If

    Exit Function

ErrHandler:
    strError = strError & "<li>draraVel._CreateContact Err " & Err.Number & "/" & Err.Description
  End Function

  ''' <summary>
  ''' Gatekeeper for updates: the caller needs Edit on the contact, and when TemplateID is given
  ''' also Edit on that template, or the function returns 0 with a message in strError. SvcIndex is
  ''' an Integer passed on as text, so it is never Nothing and each call writes SendViaSvcIndex,
  ''' which is 0 unless the caller passes an index.
  ''' </summary>
  Public Function UpdateContact2WSvcIndex(ContactID As Integer, ContactPersonLoginID As String, RoleTag As String, FilterCond As String, FilterRoleTag As String, _
                                 TargetDate As String, FromAddress As String, Subject As String, Message As String, Medium As String, URL As String, _
                                 Misc As String, Direction As String, BCCAddress As String, Optional ByVal RecCount As String = Nothing, _
                                 Optional ByVal Amount As String = Nothing,
                                 Optional ByVal InfoID As String = Nothing, Optional ByVal FileID As String = Nothing, Optional ByVal OContactID As String = Nothing, _
                                 Optional ByVal strProjectID As String = Nothing, Optional ByVal Status As String = Nothing, Optional ByVal TemplateID As String = Nothing, Optional ByVal SvcIndex As Integer = 0, _
                                 Optional ByRef strError As String = "") As Integer

    If HaveContactPermission(ContactID, Permission.Edit) Then

      If TemplateID IsNot Nothing AndAlso Not HaveTemplatePermission(TemplateID, Permission.Edit, PermissionType.Contact) Then
        ' Leaving here returns the default 0 and makes no change.
        strError &= "You do not have sufficient permissin to use that security template.<br>"
        Exit Function
      End If


      UpdateContact2WSvcIndex = _UpdateContactWSvcIndex(ContactID, ContactPersonLoginID, RoleTag, FilterCond, FilterRoleTag,
                                            TargetDate, FromAddress, Subject, Message, Medium, URL,
                                            Misc, Direction, BCCAddress, RecCount, Amount,
                                            InfoID, FileID, OContactID, strProjectID, Status, TemplateID, CStr(SvcIndex), strError)
    Else
      strError &= "You do not have sufficient permission to update this communication record.<br>"
    End If

  End Function

  ''' <summary>
  ''' Builds a partial UPDATE: an argument of Nothing leaves its column untouched, an empty string
  ''' sets text columns to NULL, and a non-numeric value sets numeric columns to NULL. RecCount
  ''' differs: it is written only when numeric and is otherwise skipped rather than nulled.
  ''' </summary>
  Private Function _UpdateContactWSvcIndex(ContactID As Integer, ContactPersonLoginID As String, RoleTag As String, FilterCond As String, FilterRoleTag As String, _
                              TargetDate As String, FromAddress As String, Subject As String, Message As String, Medium As String, URL As String, _
                              Misc As String, Direction As String, BCCAddress As String, RecCount As String, Amount As String, _
                              InfoID As String, FileID As String, OContactID As String, strProjectID As String, Status As String, TemplateID As String, _
                              SvcIndex As String, ByRef strError As String) As Integer
    _UpdateContactWSvcIndex = 0

    On Error GoTo ErrHandler

    Dim SQL As String
    ' Each fragment starts with ", " so they can be joined in any mix; e.g. Amount "12.5" alone
    ' yields ", Amount = 12.5", and dropping the first two characters leaves a valid SET list.
    SQL = IIf(IsNumeric(RecCount), ", RecCount = " & NZInt(RecCount, 0), "") & _
                      IIf(ContactPersonLoginID Is Nothing, "", ", ContactPerson = " & IIf(IsNumeric(ContactPersonLoginID), NZInt(ContactPersonLoginID, 0), "NULL")) & _
                      IIf(RoleTag Is Nothing, "", ", RoleTag = " & IIf(RoleTag = "", "NULL", SQLQuotes2(RoleTag, DBType.DBStringN))) & _
                      IIf(FilterCond Is Nothing, "", ", FilterCond = " & IIf(FilterCond = "", "NULL", SQLQuotes2(FilterCond, DBType.DBStringN))) & _
                      IIf(FilterRoleTag Is Nothing, "", ", FilterRoleTag = " & IIf(FilterRoleTag = "", "NULL", SQLQuotes2(FilterRoleTag, DBType.DBStringN))) & _
                      IIf(TargetDate Is Nothing, "", ", TargetDate = " & IIf(IsDate(TargetDate), SQLQuotes2(TargetDate, DBType.DBDateTime), "GETDATE()")) & _
                      IIf(FromAddress Is Nothing, "", ", FromAddress = " & IIf(FromAddress = "", "NULL", SQLQuotes2(FromAddress, DBType.DBStringN))) & _
                      IIf(Subject Is Nothing, "", ", Subject = " & IIf(Subject = "", "NULL", SQLQuotes2(Subject, DBType.DBStringN))) & _
                      IIf(Message Is Nothing, "", ", Message = " & IIf(Message = "", "NULL", SQLQuotes2(Message, DBType.DBStringN))) & _
                      IIf(Medium Is Nothing, "", ", Medium = " & IIf(Medium = "", "NULL", SQLQuotes2(Medium, DBType.DBStringN))) & _
                      IIf(URL Is Nothing, "", ", URL = " & IIf(URL = "", "NULL", SQLQuotes2(URL, DBType.DBStringN))) & _
                      IIf(Misc Is Nothing, "", ", Misc = " & IIf(Misc = "", "NULL", SQLQuotes2(Misc, DBType.DBStringN))) & _
                      IIf(Direction Is Nothing, "", ", Direction = " & IIf(Direction = "", "NULL", SQLQuotes2(Direction, DBType.DBStringN))) & _
                      IIf(BCCAddress Is Nothing, "", ", BCCAddress = " & IIf(BCCAddress = "", "NULL", SQLQuotes2(BCCAddress, DBType.DBStringN))) & _
                      IIf(Amount Is Nothing, "", ", Amount = " & IIf(IsNumeric(Amount), NZDec(Amount, 0), "NULL")) & _
                      IIf(InfoID Is Nothing, "", ", InfoID = " & IIf(IsNumeric(InfoID), NZInt(InfoID, 0), "NULL")) & _
                      IIf(FileID Is Nothing, "", ", FileID = " & IIf(IsNumeric(FileID), NZInt(FileID, 0), "NULL")) & _
                      IIf(OContactID Is Nothing, "", ", OContactID = " & IIf(IsNumeric(OContactID), NZInt(OContactID, 0), "NULL")) & _
                      IIf(strProjectID Is Nothing, "", ", ProjectID = " & IIf(strProjectID = "", "NULL", SQLQuotes2(strProjectID, DBType.DBStringN))) & _
                      IIf(Status Is Nothing, "", ", OStatus = " & IIf(Status = "", "NULL", SQLQuotes2(Left(Status, 1), DBType.DBStringN))) & _
                      IIf(SvcIndex Is Nothing, "", ", SendViaSvcIndex = " & IIf(IsNumeric(SvcIndex), NZInt(SvcIndex, 0), "NULL"))


    ' More than two characters means at least one fragment was added; with none, no UPDATE runs
    ' and the count stays 0.
    If Len(SQL) > 2 Then
      SQL = "UPDATE tblCtcContact SET " & Mid(SQL, 3) & " WHERE ContactID = " & ContactID
      _UpdateContactWSvcIndex = ExecSQLNonQuery(SQL, 240, False, "")
    End If

    ' The result adds the UPDATE's return value to that of the security update, so a caller cannot
    ' tell which part contributed.
    If TemplateID IsNot Nothing Then
      Return _UpdateContactWSvcIndex + UpdateContactSecurity(ContactID, TemplateID, strError)
    Else
      Return _UpdateContactWSvcIndex
    End If

    Exit Function

ErrHandler:
    ' The message names _UpdateContact, so log searches should use that label for this function.
    strError = strError & "<li>draraVel._UpdateContact Err " & Err.Number & "/" & Err.Description
  End Function

  ''' <summary>
  ''' Returns the SMTP service slots set up in tblCtcLookup, or Nothing when no row matches. The
  ''' index is the last character of the LookupKey, e.g. a key ending in "2" yields SvcIndex "2".
  ''' DISTINCT applies to the index and Description together, so one index with two descriptions
  ''' appears twice.
  ''' </summary>
  Friend Function GetSvcIndices() As DataTable
    Dim SQL As String : SQL = ""
    Dim dt As DataTable : dt = Nothing
    Dim dtResult As DataTable : dtResult = Nothing

    SQL = "SELECT DISTINCT(RIGHT(LookupKey, 1)) AS SvcIndex, Description FROM tblCtcLookup WHERE LookupCat = 'SvcConfig' AND LookupKey LIKE '%SMTPSvr%'"

    ' dt is handed back only when the reader reports rows.
    If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then dtResult = dt

    Return dtResult

  End Function

  ''' <summary>
  ''' Converts a group's stored ChildLabel into a backslash path below the group file root. If
  ''' CtcGrpFileDir were "Groups/", the label "Files/Groups/A/B" leaves "A/B", which is split on "/"
  ''' and rejoined as "\A\B". Labels that do not contain the root fall back to the CtcConfig
  ''' GeneralFile description.
  ''' </summary>
  Friend Function GetFilePath(GroupID As Integer) As String
    Dim SQL As String : SQL = "SELECT ChildLabel FROM tblCtcGroupHierarchy WHERE ChildGroupID = " & NZInt(GroupID, 0) & ""
    Dim pathArr() As String : pathArr = Nothing
    Dim path As String : path = String.Empty
    Dim FilePath As String : FilePath = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")

    If InStr(FilePath, CtcGrpFileDir) > 0 Then
      pathArr = Split(Mid(FilePath, InStr(FilePath, CtcGrpFileDir) + Len(CtcGrpFileDir), Len(FilePath)), "/")
      Dim i As Integer
      For i = 0 To pathArr.Length - 1
        path = path & "\" & pathArr(i)
      Next
    Else
      path = GetCtcLookupDesc("CtcConfig", "GeneralFile")
    End If

    Return path
  End Function


  ''' <summary>
  ''' The group path is URL-encoded so its backslashes and spaces survive as one query parameter;
  ''' RootID carries CtcGrpFileDir itself.
  ''' </summary>
  Public Function GetFilePathForGroupID(GroupID As Integer, Optional ByVal PrePendRelativeURL As String = "../") As String
    Return PrePendRelativeURL & "iFM/viewFolder.aspx?RootID=" & CtcGrpFileDir & "&Path=" & System.Web.HttpUtility.UrlEncode(GetFilePath(GroupID)) & "&Embed=1"
  End Function

  ''' <summary>
  ''' Returns an embeddable file-manager URL for a person, or "" when the entity root is not
  ''' configured or no path is found. When either module setting is empty or non-positive, a default
  ''' config row is inserted and the setting is read back before use.
  ''' </summary>
  Friend Function GetFilePathForPersonID(PersonID As Integer, Optional ByVal PrePendRelativeURL As String = "../", Optional ByVal Param2 As String = "") As String
    Dim FilePath As String
    If Len(CtcEntityFileDir) <= 0 Then
      ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat,LookupKey,Description) VALUES ('CtcConfig','CtcEntityDir','\Entities')", 240, False, "")
      CtcEntityFileDir = GetCtcLookupDesc("CtcConfig", "CtcEntityDir")
    End If
    If CtcEntityFileRootID <= 0 Then
      ExecSQLNonQuery("INSERT INTO tblCtcLookup (LookupCat,LookupKey,Description) VALUES ('CtcConfig','CtcEntityDirRootID','1')", 240, False, "")
      CtcEntityFileRootID = NZInt(GetCtcLookupDesc("CtcConfig", "CtcEntityDirRootID"), 0)
    End If

    ' Re-checked because the lookups above can still come back empty or non-numeric.
    If Not (Len(CtcEntityFileDir) > 0 And CtcEntityFileRootID > 0) Then Return ""

    FilePath = GetRelativeFilePathForPersonID(PersonID, Param2)
    If Len(FilePath) <= 0 Then Return ""

    Return PrePendRelativeURL & "iFM/file_manager_embed.htm?RootID=" & CtcEntityFileRootID & "&Path=" & System.Web.HttpUtility.UrlEncode(FilePath) & "&Embed=1&BuildPath=1"
  End Function

  ''' <summary>
  ''' Asks the database function fnCtc_GetEntityFilePath for the person's relative folder, passing
  ''' Param2 through quoted. It returns "" without a query until both entity settings are set, so
  ''' callers should go through GetFilePathForPersonID, which seeds them.
  ''' </summary>
  Friend Function GetRelativeFilePathForPersonID(PersonID As Integer, Optional ByVal Param2 As String = "") As String
    If Not (Len(CtcEntityFileDir) > 0 And CtcEntityFileRootID > 0) Then Return ""

    Dim SQL As String
    Dim dt As DataTable = Nothing
    Dim strError As String = ""

    SQL = "SELECT dbo.fnCtc_GetEntityFilePath(" & NZInt(PersonID, 0) & "," & SQLQuotes(Param2, DBType.DBStringN) & ");"

    Return CStr(ExecSQLScalar(SQL, 240, False, ""))
  End Function

  ''' <summary>
  ''' Levels passed to HaveContactPermission and HaveTemplatePermission, e.g. Permission.Edit for
  ''' updates above.
  ''' </summary>
  Public Enum Permission As Integer
    Security = 1
    Edit = 2
    ViewDetail = 3
    View = 4
    Allow = Edit 'the grant the add-organisation page lists tags and fields by (its twins use 2)
  End Enum

  ''' <summary>
  ''' Says what a permission check applies to; the template check for contacts uses Contact (0).
  ''' </summary>
  Public Enum PermissionType As Integer
    Contact = 0
    FieldName = 1
    Person = 2
    TagName = 3
    Tab = 4
  End Enum

  ''' <summary>
  ''' Picks the ID kind a lookup returns: 0 for the person, 1 for the role.
  ''' </summary>
  Public Enum PersonRoleContactReturn As Integer
    PersonID = 0
    RoleID = 1
  End Enum

  ''' <summary>
  ''' Four positions numbered 0 to 3, with Both as 0, the default for an unset value.
  ''' </summary>
  Public Enum SQLWildCardPos As Integer
    Both = 0
    Left = 1
    Right = 2
    None = 3
  End Enum

  Public Enum SingleContactReturn As Integer
    ContactID = 0
    ContactInfoID = 1
    ''' <summary>
    ''' Identity and CID_CIID both equal ContactInfoID (1), so all three names compare equal.
    ''' </summary>
    Identity = ContactInfoID : CID_CIID = ContactInfoID 'callers keep the result as the CIID
  End Enum

  ''' <summary>
  ''' Security and Edit share values 1 and 2 with Permission, but 3 means Send here and ViewDetail
  ''' there, so the two enums must not be cast into each other.
  ''' </summary>
  Public Enum SpecialEmailPermission As Integer
    Security = 1
    Edit = 2
    Send = 3
  End Enum

End Module

' Finds likely duplicate contacts for the current login by scoring every row of vwCtcPRoles
' against the entered person or organisation details inside one generated SQL statement. The
' scores are stored as percentages in tblCtcTempDup and read back ranked. The two scoring
' functions build a sum of CASE expressions from the string helpers CheckDupName, CheckDupDispName
' and CheckDupField. They then clear the login's earlier results with ClearDupRec and insert the
' rows scoring at least 10 percent, so _GetPotentialDup must run after one of them to see those
' rows. A separate helper builds an SQL "IN" filter listing the roles found for a login and caches
' it per login.
Option Explicit On
Imports IGWebAppSecure.Main
Imports iControls.Main
Imports System.Text.RegularExpressions
Imports System.Web
Imports draraVel.CtcData
Imports iProject.ClientData
Imports iKnowledgeBase.AccountData
Imports BizCubeMain.BizCubeData
Imports PetersDatePackage.Main
Imports RadTreeView.Net2
Imports Mediachase.FileUploader
Imports iProject

Partial Public Module draraVel
#Region "Functions and Procedures: Potential duplicates"
  ''' <summary>
  ''' Each non-blank input adds one CASE term to SQLComp and its top weight to Tot. A field that
  ''' matches on a row whose name also matches earns the full weight, and a field match alone earns
  ''' half. Weights differ by field: Mobile, PMobile and the P-prefixed email and website values are
  ''' worth 200, the other P-prefixed phone values 100, and the rest 40.
  ''' </summary>
  Private Function _IsPotentialDup(ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, _
                                  ByVal DisplayName As String, ByVal PTel1 As String, ByVal PTel2 As String, _
                                  ByVal PMobile As String, ByVal PFax As String, ByVal PEmail1 As String, _
                                  ByVal PEmail2 As String, ByVal PWebsite1 As String, ByVal PWebsite2 As String, _
                                  ByVal Organisation As String, ByVal Designation As String, _
                                  ByVal Department As String, ByVal Tel1 As String, _
                                  ByVal Tel2 As String, ByVal Mobile As String, _
                                  ByVal Fax As String, ByVal Email1 As String, _
                                  ByVal Email2 As String, ByVal Website1 As String, ByVal Website2 As String) As Boolean
    '=================================================================================================================================================
    'Purpose:   Computes weightage of potential duplicates by comparing personal info and update result in tblCtcTempDup
    '           Returns True if Weightage of exact match is 0
    'Parameter: a) Person data to compare against
    'Return:    True if Weightage of exact match is 0
    'Version:   Nov 18, 2011    Replace Display Name with FirstName, LastName, DisplayName 4x
    '           Mar 09, 2012    Optimised to reduce number of CheckDup and CheckDupField computation from 56 to 26
    '           Sep 17, 2012    Omit results of weightage < 10%
    '           Apr 05, 2013    Fix: Checks for Websites and Emails and Telephone fields in both columns instead of one column for both
    '=================================================================================================================================================
    Dim _GoodForInsert As Boolean = True
    Dim SQLStmt As String
    Dim SQLComp, SQLCheckDupPDN As String
    Dim SQLCheckDupField As String = ""
    Dim SQLCheckDupDispName As String = ""
    ' Tot is the sum of the top weights of the included terms, that is a perfect score. It is
    ' never 0 because the name term always adds 50.
    Dim Tot As Integer

    SQLComp = ""
    SQLCheckDupPDN = ""
    Tot = 0

    ' The strict name test is built once and reused inside every later CASE, so that any field
    ' match can be boosted when the name also matches. All inputs are trimmed before they reach
    ' the helpers.
    SQLCheckDupPDN = CheckDupName(Trim(FirstName), Trim(MiddleName), Trim(LastName))
    SQLCheckDupDispName = CheckDupDispName(Trim(FirstName), Trim(MiddleName), Trim(LastName), Trim(DisplayName))

    ' Name term: an exact or swapped first/last match, or a display name holding the full name,
    ' earns 50. Failing that, a display name containing any one name part earns 4. Example: with
    ' only names given, Tot is 50, and a row with only a loose display-name hit scores 4/50 = 8
    ' percent, below the 10 percent cut, so it is not stored.
    SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " THEN 50 WHEN " & SQLCheckDupDispName & " THEN 4 ELSE 0 END"
    Tot = Tot + 50

    '-----------------------------------------------------------------------------------------------------------
    If Trim(Organisation) <> "" Then
      SQLCheckDupField = CheckDupField("Organisation", Trim(Organisation))
      ' Organisation is worth 100 together with a name match and 50 alone. Designation and
      ' Department below follow the same pattern at 40 and 20.
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 100 WHEN " & SQLCheckDupField & " THEN 50 ELSE 0 END"
      Tot = Tot + 100
    End If

    '----------------------------------------------------------------------------------------------------------
    If Trim(Designation) <> "" Then
      SQLCheckDupField = CheckDupField("Designation", Trim(Designation))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    '-----------------------------------------------------------------------------------------------------------
    If Trim(Department) <> "" Then
      SQLCheckDupField = CheckDupField("Department", Trim(Department))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    '------------------------------------------------------------------------------------------------------------
    If Trim(Tel1) <> "" Then
      ' Each phone value is searched in all four phone columns, so a number entered as Tel1 still
      ' matches a row holding it as Mobile or Fax.
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(Tel1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PTel1) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(PTel1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 100 WHEN " & SQLCheckDupField & " THEN 50 ELSE 0 END"
      Tot = Tot + 100
    End If

    '-------------------------------------------------------------------------------------------------------------
    If Trim(Tel2) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(Tel2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PTel2) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(PTel2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 100 WHEN " & SQLCheckDupField & " THEN 50 ELSE 0 END"
      Tot = Tot + 100
    End If

    '--------------------------------------------------------------------------------------------------------------
    If Trim(Mobile) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(Mobile))
      ' Example: names plus a mobile number give Tot 250. A row with the same mobile but another
      ' name scores 100 of 250, or 40 percent; a row matching both scores 250, or 100 percent.
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    If Trim(PMobile) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(PMobile))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    '-------------------------------------------------------------------------------------------------------------
    If Trim(Fax) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(Fax))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PFax) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(PFax))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 100 WHEN " & SQLCheckDupField & " THEN 50 ELSE 0 END"
      Tot = Tot + 100
    End If

    '--------------------------------------------------------------------------------------------------------------
    If Trim(Email1) <> "" Then
      ' Email values, and website values further down, are likewise each searched in both columns
      ' of their kind.
      SQLCheckDupField = CheckDupField("Email1|Email2", Trim(Email1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PEmail1) <> "" Then
      SQLCheckDupField = CheckDupField("Email1|Email2", Trim(PEmail1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    '--------------------------------------------------------------------------------------------------------------
    If Trim(Email2) <> "" Then
      SQLCheckDupField = CheckDupField("Email1|Email2", Trim(Email2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PEmail2) <> "" Then
      SQLCheckDupField = CheckDupField("Email1|Email2", Trim(PEmail2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    '---------------------------------------------------------------------------------------------------------------
    If Trim(Website1) <> "" Then
      SQLCheckDupField = CheckDupField("Website1|Website2", Trim(Website1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PWebsite1) <> "" Then
      SQLCheckDupField = CheckDupField("Website1|Website2", Trim(PWebsite1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    '---------------------------------------------------------------------------------------------------------------
    If Trim(Website2) <> "" Then
      SQLCheckDupField = CheckDupField("Website1|Website2", Trim(Website2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(PWebsite2) <> "" Then
      SQLCheckDupField = CheckDupField("Website1|Website2", Trim(PWebsite2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    ' Drops the leading " + " that every term starts with, leaving a valid sum expression.
    SQLComp = Right(SQLComp, Len(SQLComp) - 3)
    If SQLComp <> "" Then
      ' This login's earlier results are deleted first, so the table holds only the rows scored by
      ' this call.
      ClearDupRec()
      ' The score expression appears twice, once as the stored DispOrder and once in the WHERE
      ' filter, so every vwCtcPRoles row is scored but only those at 10 percent or more are
      ' inserted. Appending ".0" to Tot makes the divisor a decimal literal, so the division keeps
      ' its fraction: 4 / 50.0 * 100 gives 8 rather than 0.
      SQLStmt = "INSERT INTO tblCtcTempDup (LoginID, RoleID, DispOrder) (SELECT " & GetCurrentLoginID() & ", RoleID, (" & SQLComp & ") / " & Tot & ".0 * 100 FROM vwCtcPRoles WHERE ((" & SQLComp & ") / " & Tot & ".0 * 100) >= 10)"
      ' The result is True only when ExecSQLNonQuery returns 0 for the insert.
      _GoodForInsert = (ExecSQLNonQuery(SQLStmt, 240, False, "") = 0)
    End If
    Return _GoodForInsert
  End Function

  ''' <summary>
  ''' Scores rows against an organisation the same way as _IsPotentialDup, with the same 10 percent
  ''' cut. The organisation name stands in for every name part, and only the organisation, phone,
  ''' email and website values take part.
  ''' </summary>
  Private Function _IsPotentialDup2(ByVal Organisation As String, ByVal MHouseNo As String, ByVal MUnitNo As String, _
                                 ByVal MStreet As String, ByVal MBuilding As String, ByVal MTel1 As String, _
                                 ByVal MTel2 As String, ByVal MFax As String, ByVal MMobile As String, _
                                 ByVal MEmail As String, ByVal MWebsite As String) As Boolean
    '=================================================================================================================================================
    'Purpose:   Computes weightage of potential duplicates by comparing corporate info and update result in tblCtcTempDup
    '           Returns True if Weightage of exact match is 0
    'Parameter: a) Corporate to compare against
    'Return:    True if Weightage of exact match is 0
    'Called by: ctlcontact.aspx
    'Version:   Sep 13, 2010    Add 1 column for display name and compares display name 3x with Organisation
    '           Nov 18, 2011    Compares Display Name 4x instead of 3x
    '           Mar 15, 2012    Changed mobile weightage from 40 to 200
    '           Jan 02, 2013    (MMobile, 40/20) changed to (MMobile, 200/100)
    '=================================================================================================================================================
    Dim GoodForInsert As Boolean = True
    Dim SQLStmt As String
    Dim SQLComp, SQLCheckDupPDN As String
    Dim SQLCheckDupField As String = ""
    Dim SQLCheckDupDispName As String = ""
    Dim Tot As Integer

    SQLComp = ""
    SQLCheckDupPDN = ""
    Tot = 0

    '-- compare Pname (DisplayName) with Organisation ------------------------------------------------------------------------------------------
    SQLCheckDupPDN = CheckDupName(Trim(Organisation), Trim(Organisation), Trim(Organisation))
    ' With Organisation passed as all three parts, CheckDupName asks whether FirstName, MiddleName
    ' and LastName all equal it, or whether DisplayName contains it three times with spaces
    ' between. CheckDupDispName reduces to DisplayName containing it once, repeated four times. A
    ' blank Organisation makes both return "(1 = 2)", which never holds, so the name term then
    ' scores 0 for every row.
    SQLCheckDupDispName = CheckDupDispName(Trim(Organisation), Trim(Organisation), Trim(Organisation), Trim(Organisation))

    SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " THEN 50 WHEN " & SQLCheckDupDispName & " THEN 4 ELSE 0 END"
    Tot = Tot + 50

    '-- compare DisplayName with Organisation --------------------------------------------------------------------------------------------------
    If Trim(Organisation) <> "" Then
      ' The organisation is also tested as a substring of DisplayName, worth 100 together with the
      ' name test and 50 alone.
      SQLCheckDupField = CheckDupField("DisplayName", Trim(Organisation))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 100 WHEN " & SQLCheckDupField & " THEN 50 ELSE 0 END"
      Tot = Tot + 100
    End If

    '------------------------------------------------------------------------------------------------------------
    '-- compare Tel1, Tel2, Mob, Fax with Organisation -----------------------------------------------------------
    If Trim(MTel1) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(MTel1))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(MTel2) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(MTel2))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    If Trim(MMobile) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(MMobile))
      ' Only the mobile value weighs 200/100 here; the other phone values and the email and
      ' website values weigh 40/20.
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 200 WHEN " & SQLCheckDupField & " THEN 100 ELSE 0 END"
      Tot = Tot + 200
    End If

    If Trim(MFax) <> "" Then
      SQLCheckDupField = CheckDupField("Tel1|Tel2|Mobile|Fax", Trim(MFax))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    '--------------------------------------------------------------------------------------------------------------
    If Trim(MEmail) <> "" Then
      SQLCheckDupField = CheckDupField("Email1|Email2", Trim(MEmail))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    '---------------------------------------------------------------------------------------------------------------
    If Trim(MWebsite) <> "" Then
      SQLCheckDupField = CheckDupField("Website1|Website2", Trim(MWebsite))
      SQLComp = SQLComp + " + CASE WHEN " & SQLCheckDupPDN & " AND " & SQLCheckDupField & " THEN 40 WHEN " & SQLCheckDupField & " THEN 20 ELSE 0 END"
      Tot = Tot + 40
    End If

    SQLComp = Right(SQLComp, Len(SQLComp) - 3)
    If SQLComp <> "" Then
      ' Same clear-then-insert step as in _IsPotentialDup, keyed by the login from
      ' GetCurrentLoginID.
      ClearDupRec()
      SQLStmt = "INSERT INTO tblCtcTempDup (LoginID, RoleID, DispOrder) (SELECT " & GetCurrentLoginID() & ", RoleID, (" & SQLComp & ") / " & Tot & ".0 * 100 FROM vwCtcPRoles WHERE ((" & SQLComp & ") / " & Tot & ".0 * 100) >= 10)"
      GoodForInsert = (ExecSQLNonQuery(SQLStmt, 240, False, "") = 0)
    End If
    Return GoodForInsert
  End Function

  ''' <summary>
  ''' Builds an OR of LIKE tests, one for each column in the pipe-separated FieldNames, each looking
  ''' for CheckValue anywhere in that column. Column names go into the SQL text as given, so callers
  ''' must pass real column names of vwCtcPRoles; only the value passes through SQLQuotes2.
  ''' </summary>
  Private Function CheckDupField(ByVal FieldNames As String, ByVal CheckValue As String) As String
    '=================================================================================================================================================
    'Purpose:   Checks FieldName with CheckValue
    'Parameter: a) FieldNames - Field name(s) to check
    '           b) CheckValue - value to check the field name(s)
    'Return:	Returns " (f1 LIKE v OR f2 LIKE v OR f3 LIKE v...)
    'Called by: IsPotentialDup()
    'Version:	Dec 21, 2005    Lookup tbllookup for number, website and email lookup
    '            Feb 13, 2008    Pass Encrypted value for SQLQuotes2 
    '=================================================================================================================================================
    Dim SQLStr As String = ""
    Dim FieldName As String
    ' The pipe is escaped so that Regex.Split matches it literally, turning "Email1|Email2" into
    ' Email1 and Email2.
    For Each FieldName In Regex.Split(FieldNames, "\|")
      ' Wrapping the value in % makes each test a substring test, so a short value matches any
      ' column that merely contains it.
      SQLStr = SQLStr & " OR " & FieldName & " LIKE " & SQLQuotes2("%" & CheckValue & "%", DBType.DBStringN)
    Next
    ' Removing the first four characters drops the leading " OR ". "Email1|Email2" with value x
    ' gives "(Email1 LIKE x OR Email2 LIKE x)", where x is the quoted pattern.
    CheckDupField = "(" & Right(SQLStr, Len(SQLStr) - 4) & ")"
  End Function

  ''' <summary>
  ''' Returns an SQL condition that is true when a row's name parts match exactly, in order or with
  ''' first and last swapped, or when its DisplayName contains the full name forwards or backwards.
  ''' Blank parts are left out of every test rather than compared as empty.
  ''' </summary>
  Private Function CheckDupName(ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String) As String
    '================================================================================================================================================================================================================
    'Purpose:		  Checks FirstName, MiddleName and LastName with DisplayName
    'Parameter:    a) FirstName - first name to check
    '              b) MiddleName - middle name to check
    '              c) LastName - last name to check
    'Return:	    Returns comparison between fields and DisplayName
    'Called by:    IsPotentialDup
    'Version:      Nov 18, 2011    Create with 3x compare but avoiding duplicate combinations
    '              Mar 09, 2012    Split 3x compare to Name and based on display name into CheckDupName
    '================================================================================================================================================================================================================
    Dim SQLStr1 As String = ""
    Dim SQLStr2 As String = ""
    Dim SQLStr3 As String = ""
    Dim SQLStr4 As String = ""
    If FirstName <> "" Or MiddleName <> "" Or LastName <> "" Then
      ' Nested Trim keeps single spaces when a part is blank: "Ann", "", "Lee" gives "Ann Lee"
      ' and, reversed, "Lee Ann".
      SQLStr3 = " OR (DisplayName LIKE " & SQLQuotes2("%" & Trim(Trim(FirstName & " " & MiddleName) & " " & LastName) & "%", DBType.DBStringN) & ")"
      SQLStr4 = " OR (DisplayName LIKE " & SQLQuotes2("%" & Trim(Trim(LastName & " " & MiddleName) & " " & FirstName) & "%", DBType.DBStringN) & ")"
    End If
    If FirstName <> "" Then
      SQLStr1 = SQLStr1 & " AND FirstName = " & SQLQuotes2(FirstName, DBType.DBStringN)
      ' SQLStr2 is the swapped form: the given first name is tested against LastName and the given
      ' last name against FirstName, while MiddleName stays in place.
      SQLStr2 = SQLStr2 & " AND LastName = " & SQLQuotes2(FirstName, DBType.DBStringN)
    End If

    If MiddleName <> "" Then
      SQLStr1 = SQLStr1 & " AND MiddleName = " & SQLQuotes2(MiddleName, DBType.DBStringN)
      SQLStr2 = SQLStr2 & " AND MiddleName = " & SQLQuotes2(MiddleName, DBType.DBStringN)
    End If

    If LastName <> "" Then
      SQLStr1 = SQLStr1 & " AND LastName = " & SQLQuotes2(LastName, DBType.DBStringN)
      SQLStr2 = SQLStr2 & " AND FirstName = " & SQLQuotes2(LastName, DBType.DBStringN)
    End If

    ' Five characters strip the leading " AND " before each conjunction is wrapped as one OR
    ' alternative.
    If SQLStr1 <> "" Then SQLStr1 = " OR (" & Right(SQLStr1, Len(SQLStr1) - 5) & ")"
    If SQLStr2 <> "" Then SQLStr2 = " OR (" & Right(SQLStr2, Len(SQLStr2) - 5) & ")"
    ' With a single name part, or a name whose forward and reversed forms agree, both LIKE terms
    ' are identical and the second is dropped.
    If SQLStr3 = SQLStr4 Then SQLStr4 = ""
    ' For "Ann", "", "Lee" this yields four alternatives: FirstName Ann with LastName Lee,
    ' LastName Ann with FirstName Lee, DisplayName containing "Ann Lee", and DisplayName
    ' containing "Lee Ann".
    CheckDupName = SQLStr1 & SQLStr2 & SQLStr3 & SQLStr4

    ' Four characters strip the leading " OR ". With every part blank the condition is "(1 = 2)",
    ' which is always false, so the caller's CASE stays valid SQL and falls through to its next
    ' branch.
    If CheckDupName <> "" Then
      CheckDupName = "(" & Right(CheckDupName, Len(CheckDupName) - 4) & ")"
    Else
      CheckDupName = "(1 = 2)"
    End If
  End Function

  ''' <summary>
  ''' Looser than CheckDupName: true when DisplayName contains any single non-blank part, so a row
  ''' sharing just one word with the input matches. The callers give this only 4 points.
  ''' </summary>
  Private Function CheckDupDispName(ByVal FirstName As String, ByVal MiddleName As String, ByVal LastName As String, ByVal DisplayName As String) As String
    '================================================================================================================================================================================================================
    'Purpose:		  Checks FirstName, MiddleName, LastName and DisplayName with DisplayName
    'Parameter:    a) FirstName - first name to check
    '              b) MiddleName - middle name to check
    '              c) LastName - last name to check
    'Return:	    Returns comparison between fields and DisplayName
    'Called by:    IsPotentialDup
    'Version:      Nov 18, 2011    Create with 4x compare instead of 3x with duplicate combinations
    '              Mar 09, 2012    Compare fields to display name for 4x instead of 3x
    '================================================================================================================================================================================================================
    Dim SQLStr As String = ""
    If FirstName <> "" Then
      SQLStr = SQLStr & " OR (DisplayName LIKE " & SQLQuotes2("%" & FirstName & "%", DBType.DBStringN) & ")"
    End If

    If MiddleName <> "" Then
      SQLStr = SQLStr & " OR (DisplayName LIKE " & SQLQuotes2("%" & MiddleName & "%", DBType.DBStringN) & ")"
    End If

    If LastName <> "" Then
      SQLStr = SQLStr & " OR (DisplayName LIKE " & SQLQuotes2("%" & LastName & "%", DBType.DBStringN) & ")"
    End If

    If DisplayName <> "" Then
      SQLStr = SQLStr & " OR (DisplayName LIKE " & SQLQuotes2("%" & DisplayName & "%", DBType.DBStringN) & ")"
    End If

    ' Strips the leading " OR ". When all parts are blank, the always-false "(1 = 2)" keeps the
    ' caller's SQL valid.
    If SQLStr <> "" Then
      CheckDupDispName = "(" & Right(SQLStr, Len(SQLStr) - 4) & ")"
    Else
      CheckDupDispName = "(1 = 2)"
    End If
  End Function

  ''' <summary>
  ''' Reads back the current login's rows stored by the scoring functions, joined to vwCtcPRoles for
  ''' display, highest DispOrder first. A null Organisation shows as 'Personal'. Designation with
  ''' Department, the phones, and the emails are each joined with separators, right-trimmed, and the
  ''' separators turned into &lt;br&gt;: Designation 'Manager' and Department 'Sales' become
  ''' 'Manager&lt;br&gt;Sales'. A null part drops out because appending a separator to NULL yields
  ''' NULL, which ISNULL turns into an empty string. CanView is PersonID, or 0 when that is null.
  ''' </summary>
  Private Function _GetPotentialDup(ByRef dt As DataTable) As Integer
    '=================================================================================================================================================
    'Purpose:		Gets potential duplicates from tblCtcTempDup
    'Parameter:    a) Target data table
    'Return:	Returns number of records obtained
    'Called by:	  ctlContact.aspx
    'Version:	Nov 13, 2008    
    '          Dec 21, 2015    Include web access rights
    '=================================================================================================================================================
    Dim SQLstmt As String = "SELECT OA.*, ISNULL(PersonID,0) AS CanView FROM " & _
                            "(SELECT PersonID, DisplayName, ISNULL(Organisation,'Personal') as Organisation, " & _
                            "REPLACE(RTRIM(ISNULL(Designation + '  ','') + ISNULL(Department + '  ','')),'  ','<br>') as DND, " & _
                            "REPLACE(RTRIM(ISNULL(Tel1 + ' ','') + ISNULL(Tel2 + ' ','') + ISNULL(Mobile + ' ','') + ISNULL(Fax + ' ','')),' ','<br>') as Contact, " & _
                            "REPLACE(RTRIM(ISNULL(Email1 + ' ','') + ISNULL(Email2 + ' ','')),' ','<br>') as Email, " & _
                            "DispOrder, vwCtcPRoles.RoleID, vwCtcPRoles.LoginID " & _
                            "FROM tblCtcTempDup INNER JOIN vwCtcPRoles ON vwCtcPRoles.RoleID = tblCtcTempDup.RoleID " & _
                            "WHERE tblCtcTempDup.LoginID = " & GetCurrentLoginID() & ") OA " & _
                            "ORDER BY OA.DispOrder DESC"
    ' A new DataTable is created when none is given; because dt is ByRef, the caller receives it.
    If dt Is Nothing Then dt = New DataTable
    ' Returns whatever ExecSQLDR reports for the filled table, which the header treats as the
    ' number of records.
    Return ExecSQLDR(SQLstmt, dt, 240, False, "")
  End Function

  ''' <summary>
  ''' Deletes only the current login's scored rows, leaving other logins' results in the shared
  ''' table untouched. Both scoring functions call it before inserting, so results never mix across
  ''' searches.
  ''' </summary>
  Public Sub ClearDupRec()
    '=================================================================================================================================================
    'Purpose:    Clear potential duplicates
    'Called by:  draraVel.aspx
    'Version:	Oct 26, 2006
    '=================================================================================================================================================
    Dim SQLstmt As String
    SQLstmt = "DELETE FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID()
    ExecSQLNonQuery(SQLstmt, 240, False, "")
  End Sub
#End Region
  
#Region "Functions and Procedures: Commonly used SQL statements as custom recipient string"
  ''' <summary>
  ''' Builds a WHERE fragment such as "RoleID IN (5, 9)" listing every RoleID that vwCtcPRoles holds
  ''' for LoginID. The fragment is kept in the application cache under a key that includes LoginID,
  ''' so each login gets its own entry; nothing here removes or expires that entry.
  ''' </summary>
  Private Function _GenerateRolecipientString2(ByVal LoginID As Integer, ByVal FieldName As String, ByVal DefaultRoleID As Integer) As String
    '=================================================================================================================================================
    'Purpose: To generate a string using for "IN" command of SQL about the roles in its "span of control"
    'Parameters:  a) LoginID 
    '             b) Field Name
    '             c) Default RoleID (i.e. LoginID if no span of control)
    'Return:	  Returns callstring
    'Version:	Oct 04,2010    Add LoginID as a parameter
    '          Oct 31, 2010   Change cache key to include LoginID so that the cache is unique per login
    '=================================================================================================================================================
    Dim CallString As String
    If HttpContext.Current.Cache("RolecipientString" & LoginID) Is Nothing Then
      Dim RoleCriteria, RoleIDList As String
      Dim dtLevel As DataTable
      Dim Rowx As DataRow
      RoleCriteria = "SELECT RoleID FROM vwCtcPRoles WHERE LoginID = " & LoginID
      dtLevel = New DataTable
      CallString = "RoleID IN ("
      ' When the login has no roles, the list falls back to DefaultRoleID alone.
      If ExecSQLDR(RoleCriteria, dtLevel, 240, False, "") > 0 Then
        RoleIDList = ""
        For Each Rowx In dtLevel.Rows
          RoleIDList = RoleIDList & (", " & Rowx("RoleID"))
        Next
        ' Mid from position 3 drops the leading ", ": rows 5 and 9 give ", 5, 9" and then "5, 9".
        CallString = CallString & Mid(RoleIDList, 3)
      Else
        CallString = CallString & CStr(DefaultRoleID)
      End If
      CallString = CallString & ")"
      ' Only a list built from real rows is cached. The DefaultRoleID fallback is rebuilt on every
      ' call, so a login that later gains roles is picked up.
      If dtLevel.Rows.Count > 0 Then HttpContext.Current.Cache("RolecipientString" & LoginID) = CallString
    Else
      CallString = CStr(HttpContext.Current.Cache("RolecipientString" & LoginID))
    End If

    ' The cached text always names RoleID, so one cache entry serves any column, with the name
    ' swapped per call through MakeFieldNameSafe. Replace changes every occurrence of "RoleID",
    ' which here is only the column name, since the rest of the text is digits and separators.
    If FieldName <> "RoleID" Then
      CallString = Replace(CallString, "RoleID", MakeFieldNameSafe(FieldName))
    End If
    _GenerateRolecipientString2 = CallString
  End Function
#End Region

End Module

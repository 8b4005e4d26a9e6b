' Lets the user pick an export map, a tag list and a file format, then turns the map into one SQL
' query over persons and roles. btnExport_Click reads the map's field rows, builds the select list
' and a join chosen by which column ranges the map uses, and restricts the rows to the user's
' shortlist or to roles carrying the chosen tag. The query is left in Session("SQL") and the
' browser is redirected to download.aspx, which reads and removes it, runs it and writes the file
' in the format named by "t".
Imports IGWebAppSecure

Public Class ExportContacts
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Cleared on every request so an old message does not carry over into a postback.
        lblError.Text = ""

        If Not IsPostBack Then
            ddlMaps.ConnectionString = ConnStr
            ddlMaps.Populate(True, "Select an export map", "-1")

            ddlTagNames.ConnectionString = ConnStr
            ' Only tags granted Update permission are offered; the session's recipient string is
            ' spliced in as an extra join condition.
            ddlTagNames.SQLString = "SELECT TN.TagName FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & CInt(PermEnum.Update) & " AND " & Session("recipientstring") & " ORDER BY TN.DispOrder"
            ddlTagNames.Populate(True, "Shortlist", "-1")

            ' The enum names (XML, XLS, HTM, CSV, TSV) become the option values, which
            ' download.aspx turns back into ExportFormat with Enum.Parse.
            ddlExportType.DataSource = [Enum].GetNames(GetType(download.ExportFormat))
            ddlExportType.DataBind()
        End If
    End Sub

    Private Sub btnExport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExport.Click
        ' "-1" is the value given to the map list's prompt entry, so nothing is exported until a
        ' real map is chosen.
        If ddlMaps.SelectedValue = "-1" Then Exit Sub

        Dim strSQL As String
        Dim tblMapDetails As DataTable
        Dim drMapField As DataRow
        Dim strSelectList, strSelectGrpList, strElecColumn As String
        Dim intFieldOrder As Integer
        Dim blnStdCols, blnTagCols, blnRoleCols, blnSingleCol As Boolean
        Dim lngMapID As Long = CLng(Val(ddlMaps.SelectedValue))

        ' One row per serial number up to the map's FieldCount, so unmapped positions still yield
        ' a column; the header falls back from Header to Alias to "Field" plus the number.
        strSQL = "SELECT ISNULL(Header,ISNULL(Alias,'Field' + CAST(SNO AS NVARCHAR))) AS Alias, TableName, FieldName, Length, SNO, DispOrder FROM tblCtcSerialNo LEFT OUTER JOIN tblCtcIEMapFields ON tblCtcSerialNo.SNO = tblCtcIEMapFields.FieldOrder AND tblCtcIEMapFields.MapID = " & lngMapID & " LEFT OUTER JOIN tblCtcLookup ON tblCtcLookup.LookupKey = tblCtcIEMapFields.Alias AND tblCtcLookup.LookupCat = 'IEMaps' WHERE (MapID = " & lngMapID & " OR MapID IS NULL) AND SNO <= (SELECT FieldCount FROM tblCtcIEMaps WHERE MapID = " & lngMapID & ") ORDER BY SNO"
        tblMapDetails = New DataTable
        Call ExecSQLDR(strSQL, tblMapDetails, 240, False, "")

        strSelectList = "SELECT "
        strSelectGrpList = ""
        ' DispOrder ranges pick the table alias: 1-30 person (p), 31-60 the person's first role
        ' (pr), 61-90 the tagged role (r).
        blnStdCols = (tblMapDetails.Select("DispOrder >= 1 AND DispOrder <= 30").Length > 0)
        blnTagCols = (tblMapDetails.Select("DispOrder >= 31 AND DispOrder <= 60").Length > 0)
        blnRoleCols = (tblMapDetails.Select("DispOrder >= 61 AND DispOrder <= 90").Length > 0)
        blnSingleCol = (tblMapDetails.Select("DispOrder = 1").Length = 1)
        strElecColumn = ""
        For Each drMapField In tblMapDetails.Rows
            intFieldOrder = NZInt(drMapField("DispOrder"), 0)
            If intFieldOrder >= 1 AndAlso intFieldOrder <= 30 Then
                ' With FieldCount 3, Surname at DispOrder 5, Title at 40 and position 3 unmapped,
                ' the list becomes "SELECT p.Surname AS [Surname], pr.Title AS [Title], NULL AS
                ' [Field3], ".
                strSelectList = strSelectList & "p." & drMapField("FieldName") & " AS [" & drMapField("Alias") & "], "
                strSelectGrpList = strSelectGrpList & "p." & drMapField("FieldName") & ", "
                If strElecColumn = "" Then strElecColumn = "p." & drMapField("FieldName")
            ElseIf intFieldOrder >= 31 AndAlso intFieldOrder <= 60 Then
                strSelectList = strSelectList & "pr." & drMapField("FieldName") & " AS [" & drMapField("Alias") & "], "
            ElseIf intFieldOrder >= 61 AndAlso intFieldOrder <= 90 Then
                strSelectList = strSelectList & "r." & drMapField("FieldName") & " AS [" & drMapField("Alias") & "], "
            Else
                strSelectList = strSelectList & "NULL AS [" & drMapField("Alias") & "], "
            End If
        Next

        ' Drops the trailing ", " left by the loop.
        strSelectList = Left(strSelectList, Len(strSelectList) - 2) & " FROM "

        Dim strRestrictTable, strRestrictJoin As String

        Select Case ddlTagNames.SelectedValue
            Case "-1"
                strRestrictTable = "tblCtcShortlist ft"
                ' Shortlist rows belong to the current login and have SearchID 0.
                strRestrictJoin = "ft.SearchID = 0 AND ft.LoginID = " & GetCurrentLoginID()
            Case Else
                strRestrictTable = "tblCtcRoleTags ft"
                strRestrictJoin = "ft.TagName = " & draraVel.SQLQuotes2(ddlTagNames.SelectedValue, DBType.DBStringN)
        End Select

        If blnTagCols And blnRoleCols Then
            ' The first half gives persons whose lowest RoleID is tagged and who have no later
            ' tagged role, with r columns NULL through the never-true join; the second half pairs
            ' each person's lowest role with every later tagged role.
            strSelectList = strSelectList & "tblCtcPersons p INNER JOIN tblCtcRoles pr on p.PersonID = pr.PersonID" _
            & " INNER JOIN " & strRestrictTable & " ON ft.RoleID = pr.RoleID AND " & strRestrictJoin _
            & " LEFT OUTER JOIN tblCtcRoles r on 1 <> 1" _
            & " WHERE pr.RoleID NOT IN (SELECT pr.RoleID FROM tblCtcPersons p INNER JOIN tblCtcRoles pr on p.PersonID = pr.PersonID INNER JOIN tblCtcRoles r on pr.PersonID = r.PersonID AND pr.RoleID in (SELECT MIN(RoleID) FROM tblCtcRoles GROUP BY PersonID) AND r.RoleID > pr.RoleID where r.Roleid in (SELECT ft.RoleID FROM " & strRestrictTable & " where " & strRestrictJoin & ")) AND pr.RoleID IN (SELECT MIN(pr.RoleID) FROM tblCtcRoles pr GROUP BY PersonID)" _
            & " UNION ALL " & strSelectList & "tblCtcPersons p INNER JOIN tblCtcRoles pr on p.PersonID = pr.PersonID" _
            & " INNER JOIN tblCtcRoles r on pr.PersonID = r.PersonID AND pr.RoleID in (SELECT MIN(RoleID) FROM tblCtcRoles GROUP BY PersonID) AND r.RoleID > pr.RoleID" _
            & " where r.Roleid in (SELECT ft.RoleID FROM " & strRestrictTable & " where " & strRestrictJoin & ")"
        ElseIf blnTagCols Then
            ' One row per person, from their lowest RoleID, and only when that role is tagged.
            strSelectList = strSelectList & "tblCtcPersons p INNER JOIN tblCtcRoles pr ON pr.PersonID = p.PersonID" _
            & " INNER JOIN " & strRestrictTable & " ON ft.RoleID = pr.RoleID AND " & strRestrictJoin _
            & " WHERE pr.RoleID IN (SELECT MIN(pr.RoleID) FROM tblCtcRoles pr GROUP BY PersonID)"
        ElseIf blnRoleCols Then
            strSelectList = strSelectList & "tblCtcPersons p INNER JOIN tblCtcRoles r ON r.PersonID = p.PersonID" _
            & " INNER JOIN " & strRestrictTable & " ON ft.RoleID = r.RoleID AND " & strRestrictJoin
        Else
            ' Only person columns are mapped, so GROUP BY collapses the several tagged roles of
            ' one person into a single row.
            strSelectList = strSelectList & "tblCtcPersons p INNER JOIN tblCtcRoles r ON r.PersonID = p.PersonID" _
            & " INNER JOIN " & strRestrictTable & " ON ft.RoleID = r.RoleID AND " & strRestrictJoin
            If strSelectGrpList <> "" Then strSelectList = strSelectList & " GROUP BY " & Left(strSelectGrpList, Len(strSelectGrpList) - 2)
        End If

        ' Orders by PersonID when exactly one row has DispOrder 1, otherwise by the first person
        ' column in the map.
        If blnStdCols Then strSelectList = strSelectList & " ORDER BY " & IIf(blnSingleCol, "p.PersonID", strElecColumn)

        Session("SQL") = strSelectList
        Response.Redirect("download.aspx?FName=" & Server.UrlEncode(Trim(ddlMaps.SelectedItem.Text)) & "&t=" & ddlExportType.SelectedValue)
    End Sub

End Class

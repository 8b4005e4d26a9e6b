Imports System.Text.RegularExpressions
Imports iControls
Imports draraVel.modData
Imports IGWebAppSecure.Main
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for a pop-up page that builds and edits import/export field maps, pairing a list of
''' available fields with the ordered list of fields in the chosen map. Page_Load fills the controls
''' once and wires client-side scripts that move, reorder and skip list items; those scripts are
''' expected to post the result back in the hidden fields hNewMapsValue and hMapName. On save, the
''' header row in tblCtcIEMaps is inserted or updated first, then one tblCtcIEMapFields row per list
''' position is written. If the page was opened with a DID query value, saving hands the map ID back
''' to the opener window and closes this one; otherwise the lists reload.
''' </summary>
Public Class IEMaps
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents ListBox4 As System.Web.UI.WebControls.ListBox
    Protected WithEvents ListBox1 As System.Web.UI.WebControls.ListBox

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Setup runs only on the first request; later postbacks rely on view state to keep list
    ''' contents and selections.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            imgUP.ImageUrl = Session("SkinPath") & "/images/draraVel/up.gif"
            imgDown.ImageUrl = Session("SkinPath") & "/images/draraVel/down.gif"

            'Determine where to return the value when finished
            ViewState("DID") = Request.QueryString("DID")
            lbxIEMaps.Attributes.Add("onChange", "checkButton();")
            ' Right arrow (39) moves the selected field into the new map and "/" (191) adds a Skip
            ' placeholder; the client IDs are passed so the scripts can find both lists.
            lbxIEMaps.Attributes.Add("onKeyDown", "if (event.keyCode == 39) {atob(" & lbxIEMaps.ClientID & "," & lbxNewMaps.ClientID & ");}if (event.keyCode == 191) {addSkip(" & lbxNewMaps.ClientID & ");}")
            lbxNewMaps.Attributes.Add("onChange", "checkButton();")
            ' Left arrow (37) moves a field back out, while "," (188) and "." (190) shift the
            ' selected entry up or down, the same as the arrow images.
            lbxNewMaps.Attributes.Add("onKeyDown", "if (event.keyCode == 37) {btoa(" & lbxIEMaps.ClientID & "," & lbxNewMaps.ClientID & ");}if (event.keyCode == 188) {shiftup(" & lbxNewMaps.ClientID & ");}if (event.keyCode == 190) {shiftdown(" & lbxNewMaps.ClientID & ");}")
            imgUP.Attributes.Add("onClick", "shiftup(" & lbxNewMaps.ClientID & ");return false;")
            imgDown.Attributes.Add("onClick", "shiftdown(" & lbxNewMaps.ClientID & ");return false;")
            btnSave.Attributes.Add("onClick", "return getName()")
            lbxIEMaps.ConnectionString = ConnStr
            lbxIEMaps.Populate(False, "", "")
            ' With a T value, both the map list and the type list are narrowed to type B plus that
            ' one type; without it, their SQL is left as the controls already have it.
            If Request.QueryString("T") <> "" Then
                ddlMaps.SQLString = "SELECT MapID, MapName FROM tblCtcIEMaps WHERE Type = 'B' OR Type = '" & Replace(Request.QueryString("T"), "'", "''") & "'"
                ddlMapTypes.SQLString = "SELECT Description, LookupKey FROM tblCtcLookup WHERE LookupCat = 'IEType' AND (LookupKey = 'B' OR LookupKey = '" & Replace(Request.QueryString("T"), "'", "''") & "') ORDER BY DispOrder"
            End If
            ddlMaps.ConnectionString = ConnStr
            ' The "<New>" entry has value -1, which LoadData, btnSave_Click and ReturnCreatedMap
            ' all treat as "no saved map yet".
            ddlMaps.Populate(True, "<New>", "-1")
            If Request.QueryString("DVAL") <> "" Then
                ' This handler stays active for the rest of Page_Load, so a DVAL that is not in
                ' the list, or any later error here, is passed over instead of failing the page.
                On Error Resume Next
                ddlMaps.SelectedValue = Request.QueryString("DVAL")
            End If
            ddlMapTypes.ConnectionString = ConnStr
            ddlMapTypes.Populate(False, "", "")
            LoadData()
        End If
        ' Runs on every request before any click handler, so lblError shows only messages added
        ' during this postback.
        lblError.Text = ""
    End Sub

    ''' <summary>
    ''' Refreshes the right-hand list from the database for the selected map and enables the
    ''' settings button only for a saved map.
    ''' </summary>
    Private Sub LoadData()
        btnRealias.Enabled = (ddlMaps.SelectedValue <> "-1")
        If CDbl(ddlMaps.SelectedValue) <> -1 Then
            ddlMapTypes.SelectedValue = NZStr(ExecSQLScalar("SELECT Type FROM tblCtcIEMaps WHERE MapID = " & ddlMaps.SelectedValue, 240, False, ""), "")
            ' Display text is the alias, or "Skip" for a field with no alias. It ends in "*" for
            ' key fields other than positions 1, 31 and 61, which are keys by position, and adds "
            ' » header" when a header exists. The value is DispOrder zero-padded to the widest
            ' DispOrder plus "|", followed by the description. For example, DispOrder 5 with
            ' widest 2 gives "05|".
            lbxNewMaps.SQLString = "SELECT ISNULL(Alias,'Skip') + CASE WHEN IsKey = 1 AND DispOrder <> 1 AND DispOrder <> 31 AND DispOrder <> 61 THEN '*' ELSE '' END + ISNULL(' » ' + Header,'') AS dtf, RIGHT('000000' + CAST(DispOrder AS NVARCHAR) + '|', (SELECT MAX(LEN(DispOrder))+1 FROM tblCtcLookup WHERE LookupCat = 'IEMaps')) + Description AS dvf FROM tblCtcIEMapFields LEFT OUTER JOIN tblCtcLookup ON tblCtcIEMapFields.Alias = tblCtcLookup.LookupKey AND tblCtcLookup.LookupCat = 'IEMaps' WHERE MapID = " & ddlMaps.SelectedValue & " ORDER BY FieldOrder"
            lbxNewMaps.ConnectionString = ConnStr
            lbxNewMaps.Populate(False, "", "")
        Else
            lbxNewMaps.Items.Clear()
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' A new map has no stored name, so the name typed into hMapName is required. An existing
        ' map may keep its current name.
        If ddlMaps.SelectedValue = "-1" And hMapName.Value = "" Then
            lblError.Text &= "Map name required.<br>"
            Exit Sub
        End If
        If CDbl(ddlMaps.SelectedValue) = -1 Then
            doInsert()
        Else
            doUpdate()
        End If
        ' A DID value means another window asked for a map, so the result goes back there instead
        ' of reloading this page.
        If ViewState("DID") <> "" Then
            ReturnCreatedMap()
        Else
            LoadData()
        End If
    End Sub

    Private Sub doInsert()
        Dim strSQL As String
        ' The SELECT ... HAVING COUNT(MapID) = 0 returns one row only when no map has this name
        ' yet, so a duplicate name inserts nothing and reports 0 rows. FieldCount is the number of
        ' "&"-separated items.
        strSQL = "INSERT INTO tblCtcIEMaps (MapName, Type, FieldCount, CreatedBy) SELECT " & _
                  SQLQuotes2(hMapName.Value, DBType.DBStringN) & ", " & _
                  SQLQuotes2(ddlMapTypes.SelectedValue, DBType.DBStringN) & ", " & _
                  Regex.Split(hNewMapsValue.Value, "&").Length & "," & _
                  GetCurrentLoginID() & " FROM tblCtcIEMaps WHERE MapName = " & SQLQuotes2(hMapName.Value, DBType.DBStringN) & " Having COUNT(MapID) = 0"
        If ExecSQLNonQuery(strSQL, 240, False, "") = 0 Then
            lblError.Text &= "Map name already existed."
        Else
            ' Fields are linked by map name because the new MapID is not read back here.
            doInsertFields(hMapName.Value)
        End If
        ddlMaps.ConnectionString = ConnStr
        ddlMaps.Populate(True, "<New>", "-1")
        ' The reloaded list is reselected by name so the new map becomes the current one.
        ddlMaps.SelectedValue = ddlMaps.Items.FindByText(hMapName.Value).Value
    End Sub

    Private Sub doUpdate()
        Dim strSQL As String
        strSQL = "UPDATE tblCtcIEMaps SET "
        ' An empty hMapName leaves the stored name unchanged.
        strSQL &= IIf(hMapName.Value = "", "", "MapName = " & SQLQuotes2(hMapName.Value, DBType.DBStringN) & ", ")
        strSQL &= "Type = " & SQLQuotes2(ddlMapTypes.SelectedValue, DBType.DBStringN) & ", "
        strSQL &= "FieldCount = " & Regex.Split(hNewMapsValue.Value, "&").Length & ", "
        strSQL &= "ModifiedDate = GETDATE(), "
        strSQL &= "ModifiedBy = " & GetCurrentLoginID()
        ' A rename adds a condition that the new name is unused, so a clash updates 0 rows and the
        ' field rows are left as they were.
        strSQL &= " WHERE MapID = " & ddlMaps.SelectedValue & IIf(hMapName.Value = "" Or hMapName.Value = ddlMaps.SelectedItem.Text, "", " AND " & SQLQuotes2(hMapName.Value, DBType.DBStringN) & " NOT IN (SELECT MapName FROM tblCtcIEMaps)")
        If ExecSQLNonQuery(strSQL, 240, False, "") = 0 Then
            lblError.Text &= "Error updating tblCtcIEMaps.<br>"
        Else
            ' Trims rows beyond the new field count, then adds empty rows for any missing position
            ' from 1 to the count, with tblCtcSerialNo as the number source. This way
            ' doUpdateFields finds exactly one row per position.
            strSQL = "DELETE FROM tblCtcIEMapFields WHERE MapID = " & ddlMaps.SelectedValue & " AND FieldOrder > " & Regex.Split(hNewMapsValue.Value, "&").Length & ";" _
            & "INSERT INTO tblCtcIEMapFields (MapID, FieldOrder) SELECT " & ddlMaps.SelectedValue & ", SNO FROM tblCtcSerialNo WHERE SNO <= " & Regex.Split(hNewMapsValue.Value, "&").Length & " AND SNO NOT IN (SELECT FieldOrder FROM tblCtcIEMapFields WHERE MapID = " & ddlMaps.SelectedValue & ")"
            ExecSQLNonQuery(strSQL, 240, False, "")
            doUpdateFields()
        End If
    End Sub

    ''' <summary>
    ''' Each item in hNewMapsValue has the form text=value, and the value splits on "|" into
    ''' position, table, field and, optionally, length. A list index i is stored as FieldOrder i +
    ''' 1.
    ''' </summary>
    Private Sub doInsertFields(ByVal strMapName As String)
        Dim strSQL As String = ""
        Dim i, intResult As Integer
        Dim aryNew, aryParts As String()
        Dim blnIsKey As Boolean
        aryNew = Regex.Split(hNewMapsValue.Value, "&")
        For i = 0 To aryNew.Length - 1
            aryParts = Regex.Split(aryNew(i), "=")
            If aryParts(0) = "Skip" Then
                strSQL &= "INSERT INTO tblCtcIEMapFields (MapID, FieldOrder) SELECT MapID, " & i + 1 & " FROM tblCtcIEMaps WHERE MapName = " & SQLQuotes2(strMapName, DBType.DBStringN) & ";"
            Else
                Dim pathParts() As String = Regex.Split(aryParts(1), "\|")
                ' Positions 1, 31 and 61 are always flagged as keys. The string is compared with
                ' numbers, so VB converts it.
                blnIsKey = (pathParts(0) = 1 Or pathParts(0) = 31 Or pathParts(0) = 61)
                ' Only 3-part and 4-part values produce a statement. The fourth part fills Length.
                Select Case pathParts.Length
                    Case 3
                        strSQL &= "INSERT INTO tblCtcIEMapFields (MapID, Alias, TableName, FieldName, FieldOrder, IsKey) SELECT MapID, " & SQLQuotes2(aryParts(0), DBType.DBStringN) & ", " & SQLQuotes2(pathParts(1), DBType.DBStringN) & ", " & SQLQuotes2(pathParts(2), DBType.DBStringN) & ", " & i + 1 & ", " & IIf(blnIsKey, 1, 0) & " FROM tblCtcIEMaps WHERE MapName = " & SQLQuotes2(strMapName, DBType.DBStringN) & ";"
                    Case 4
                        strSQL &= "INSERT INTO tblCtcIEMapFields (MapID, Alias, TableName, FieldName, Length, FieldOrder, IsKey) SELECT MapID, " & SQLQuotes2(aryParts(0), DBType.DBStringN) & ", " & SQLQuotes2(pathParts(1), DBType.DBStringN) & ", " & SQLQuotes2(pathParts(2), DBType.DBStringN) & ", " & SQLQuotes2(pathParts(3), DBType.DBStringN) & ", " & i + 1 & ", " & IIf(blnIsKey, 1, 0) & " FROM tblCtcIEMaps WHERE MapName = " & SQLQuotes2(strMapName, DBType.DBStringN) & ";"
                End Select
            End If
        Next
        intResult = ExecSQLNonQuery(strSQL, 240, False, "")
        ' After the loop, i equals the item count, so fewer affected rows than items is reported
        ' as a failure.
        If intResult < i Then
            lblError.Text &= "Error inserting map fields.<br>"
        End If
    End Sub

    ''' <summary>
    ''' Rewrites every existing field row in place by FieldOrder, decoding the display text built in
    ''' LoadData back into alias, key flag and header.
    ''' </summary>
    Private Sub doUpdateFields()
        Dim strSQL As String = ""
        Dim i, intPos, intResult As Integer
        Dim blnIsKey As Boolean
        Dim strAlias As String
        Dim aryNew, aryNewParts, aryParts As String()
        aryNew = Regex.Split(hNewMapsValue.Value, "&")
        For i = 0 To aryNew.Length - 1
            strSQL &= "UPDATE tblCtcIEMapFields SET "
            aryParts = Regex.Split(aryNew(i), "=")
            intPos = InStr(aryParts(0), " » ")
            If intPos > 0 Then
                strAlias = Left(aryParts(0), intPos - 1)
            Else
                strAlias = aryParts(0)
            End If
            ' A Skip entry clears all field columns but still keeps its position and any header.
            If strAlias = "Skip" Then
                strSQL &= "Alias = NULL, TableName = NULL, FieldName = NULL, Length = NULL, IsKey = 0, Header = "
            Else
                aryNewParts = Regex.Split(aryParts(1), "\|")
                blnIsKey = (aryNewParts(0) = 1 Or aryNewParts(0) = 31 Or aryNewParts(0) = 61)
                ' Outside the fixed key positions, a trailing "*" marks a key and is stripped from
                ' the stored alias. This mirrors how LoadData adds it.
                If Not blnIsKey Then
                    blnIsKey = (Right(strAlias, 1) = "*")
                    If blnIsKey Then
                        strAlias = Left(strAlias, Len(strAlias) - 1)
                    End If
                End If
                Select Case aryNewParts.Length
                    Case 3
                        strSQL &= "Alias = " & SQLQuotes2(strAlias, DBType.DBStringN) & ", TableName = " & SQLQuotes2(aryNewParts(1), DBType.DBStringN) & ", FieldName = " & SQLQuotes2(aryNewParts(2), DBType.DBStringN) & ", Length = NULL, IsKey = " & IIf(blnIsKey, 1, 0) & ", Header = "
                    Case 4
                        strSQL &= "Alias = " & SQLQuotes2(strAlias, DBType.DBStringN) & ", TableName = " & SQLQuotes2(aryNewParts(1), DBType.DBStringN) & ", FieldName = " & SQLQuotes2(aryNewParts(2), DBType.DBStringN) & ", Length = " & SQLQuotes2(aryNewParts(3), DBType.DBStringN) & ", IsKey = " & IIf(blnIsKey, 1, 0) & ", Header = "
                End Select
            End If
            If intPos > 0 Then
                strSQL &= SQLQuotes2(Right(aryParts(0), Len(aryParts(0)) - 3 - (intPos - 1)), DBType.DBStringN)
            Else
                strSQL &= "NULL"
            End If
            strSQL &= " WHERE MapID = " & ddlMaps.SelectedValue & " AND FieldOrder = " & i + 1 & ";"
        Next
        intResult = ExecSQLNonQuery(strSQL, 240, False, "")
        ' As on insert, fewer affected rows than list items is treated as failure.
        If intResult < i Then
            lblError.Text &= "Error updating map fields.<br>"
        End If
    End Sub

    Private Sub ddlMaps_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlMaps.SelectedIndexChanged
        LoadData()
    End Sub

    ''' <summary>
    ''' Writes script that sets the opener's hRefresh field to the map ID and posts the opener back
    ''' with it. For a saved map it also opens MapSettings.aspx, then closes this window.
    ''' </summary>
    Private Sub ReturnCreatedMap()
        Dim strScript As String
        strScript = "<script>"
        strScript &= "if (window.opener && !window.opener.closed) {if (window.opener.document.forms[0].hRefresh != null) {window.opener.document.forms[0].hRefresh.value=" & ddlMaps.SelectedValue & ";window.opener.__doPostBack('hRefresh','" & ddlMaps.SelectedValue & "');}}"
        If CDbl(ddlMaps.SelectedValue) <> -1 Then
            strScript &= JSPopupWindowCall("MapSettings.aspx?MapID=" & Server.UrlEncode(ddlMaps.SelectedValue), "Advance" & ddlMaps.SelectedValue, 450, 450, True, True, True, True)
        End If
        strScript &= "self.close();"
        strScript &= "</script>"
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", strScript)
    End Sub

    Private Sub btnRealias_Click(sender As Object, e As EventArgs) Handles btnRealias.Click
        ' Opens the settings pop-up for the selected map. The window name includes the MapID, so
        ' each map gets its own window.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "AdvanceOpt", "<script>" & JSPopupWindowCall("MapSettings.aspx?MapID=" & Server.UrlEncode(ddlMaps.SelectedValue), "Advance" & ddlMaps.SelectedValue, 450, 450, True, True, True, True) & "</script>")
    End Sub

End Class

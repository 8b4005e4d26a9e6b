' Edits the field settings of one map. The dropdown picks the map, and LoadData reads that map's
' fields, ordered by FieldOrder, into the grid. Update writes each row's header and key flag back
' to the database. The first load takes the map from the MapID query string. Revert and changing
' the map both reload from the database, which discards unsaved grid edits.
Imports System.Web.UI.WebControls

Public Class MapSettings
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


    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not (IsPostBack) Then
            ddlMaps.ConnectionString = ConnStr
            ddlMaps.Populate(False, "", "")
            Try
                ' A MapID not in the list throws here, and a non-numeric value throws in
                ' LoadData's Long.Parse; either way the Catch alerts and closes the window.
                ddlMaps.SelectedValue = Request.QueryString("MapID")
                LoadData()
            Catch ex As Exception
                ClientScript.RegisterClientScriptBlock(Me.GetType, "loadfail", "<script>alert('Error Loading Map Settings\nClosing now.');self.close();</script>")
            End Try
        End If

    End Sub

    Private Sub LoadData()
        lblError.Text = ""
        ' Parsing to Long before concatenating means only an integer reaches the SQL text.
        Dim lngMapID As Long = Long.Parse(ddlMaps.SelectedValue, System.Globalization.NumberStyles.Integer, System.Globalization.CultureInfo.InvariantCulture)
        ' A null alias comes back as 'Skip', which ItemDataBound uses to lock the key checkbox.
        Dim strSQL As String = "SELECT ISNULL(Alias,'Skip') AS Alias, MapFieldID, FieldOrder, Header, Length, IsKey FROM tblCtcIEMapFields WHERE MapID = " & lngMapID.ToString(System.Globalization.CultureInfo.InvariantCulture) & " ORDER BY FieldOrder"
        Dim dt As New DataTable
        ExecSQLDR(strSQL, dt, 240, False, "")
        dgMapFields.DataSource = dt
        dgMapFields.DataBind()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim bKey As Boolean
        Dim strHeader As String

        Dim strSQL As String = ""
        'Build it
        strHeader = ""
        For Each di As DataGridItem In dgMapFields.Items
            strHeader = Trim(CType(di.FindControl("txtHeader"), TextBox).Text)
            bKey = CType(di.FindControl("cbxIsKey"), CheckBox).Checked
            ' Appends one UPDATE per grid row, keyed by DataKeys. A blank header is stored as
            ' NULL, so "  " trims to "" and writes Header = NULL.
            strSQL &= "UPDATE tblCtcIEMapFields SET Header = " & IIf(strHeader = "", "NULL", SQLQuotes2(strHeader, DBType.DBStringN)) & ", IsKey = " & IIf(bKey, 1, 0) & " WHERE MapFieldID = " & dgMapFields.DataKeys(di.ItemIndex) & ";"
        Next
        ' The batch counts as failed unless the returned total matches the row count, so 5 grid
        ' rows need 5. On success the grid reloads.
        If ExecSQLNonQuery(strSQL, 240, False, "") <> dgMapFields.Items.Count Then
            lblError.Text = "Error updating map fields."
        Else
            LoadData()
        End If

    End Sub

    Private Sub btnRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRevert.Click
        LoadData()
    End Sub

    Private Sub ddlMaps_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlMaps.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub dgMapFields_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgMapFields.ItemDataBound
        ' Header and footer rows have no DataItem, so only data rows are checked.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            'Skip does not say * don't disable
            If e.Item.DataItem("Alias") = "Skip" Or Right(e.Item.DataItem("Alias"), 1) = "*" Then
                CType(e.Item.FindControl("cbxIsKey"), CheckBox).Enabled = False
            End If
        End If
    End Sub
End Class

' Drives a label-printing settings page whose named layouts are saved as one pipe-delimited string
' per name in tblCtcLookup. On the first request, Page_Load wires the client-side scripts, fills
' the tag and settings lists, and then restores the user's default layout from a per-login cookie.
' Saving builds the string from the form and inserts or updates the row. The list is then reloaded
' and the saved entry reselected. Setting a default may save pending changes first, and then
' writes the chosen layout name to the cookie.
Imports System.Web
Imports iControls
Imports IGWebAppSecure
Public Class LabelsPrinting
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If IsPostBack = False Then
            ' The save button posts back only when checkDefault() returns true, and the
            ' set-default link only when checkChanged() does.
            btnSaveSettings.Attributes.Add("onClick", "return checkDefault();")
            lbnSetDefault.Attributes.Add("onClick", "return checkChanged();")

            ' Refresh always returns false, so PDF generation stays in the browser and causes no
            ' postback.
            btnRefresh.Attributes.Add("onClick", "generatePDF();return false;")
            ddlSettings.Attributes.Add("onChange", "doInit();")

            ddlTagNames.ConnectionString = ConnStr
            ' Options are filtered by the current login ID and sorted by DispOrder, then by
            ' description.
            ddlTagNames.SQLString = "SELECT OptionKey, OptionDescription FROM dbo.tfCtc_GetAddressLabelOptions(" & GetCurrentLoginID() & ") ORDER BY DispOrder, OptionDescription"
            ddlTagNames.Populate(False, "", "")

            PopulateSettings()

            ' This must run after PopulateSettings, because the cookie's layout name is matched
            ' against the items just loaded.
            UserSettings(False)
        End If
    End Sub

    Private Sub lbnSetDefault_Click(sender As Object, e As System.EventArgs) Handles lbnSetDefault.Click
        ' A non-empty hFileName means a named layout is pending; it is saved before it becomes the
        ' default.
        If hFileName.Value <> "" Then
            SaveCurrentSettings()
        End If

        UserSettings(True)
    End Sub

    Private Sub PopulateSettings()
        ddlSettings.ConnectionString = ConnStr
        ddlSettings.Populate(False, "", "")

        ' The list never stays empty, so the cookie save always has an item to read.
        If ddlSettings.Items.Count = 0 Then
            ddlSettings.Items.Add("New")
        End If
    End Sub

    Private Sub SaveCurrentSettings()
        ' This makes 16 fields, in this order: name, page size, orientation, grid flag, top and
        ' left margins, width, height, font size, horizontal and vertical padding, border flag,
        ' rows, columns, and horizontal and vertical spacing.
        Dim sSetting As String = hFileName.Value & "|" & _
                                 ddlPageSize.SelectedValue & "|" & ddlOrientation.SelectedValue & "|" & NZInt(cbxGrid.Checked, 0) & "|" & _
                                 txtMTop.Text & "|" & txtMLeft.Text & "|" & txtWidth.Text & "|" & txtHeight.Text & "|" & _
                                 txtFontSize.Text & "|" & txtHPad.Text & "|" & txtVPad.Text & "|" & NZInt(cbxBorder.Checked, 0) & "|" & _
                                 txtRows.Text & "|" & txtCols.Text & "|" & txtHSpace.Text & "|" & txtVSpace.Text

        ' An INSERT is used when no list item has this name as its text; otherwise the row with
        ' the same LookupCat and LookupKey is updated.
        Dim sSQL As String = IIf(ddlSettings.Items.FindByText(hFileName.Value) Is Nothing, _
                                 "INSERT INTO tblCtcLookup (LookupCat, LookupKey, Description) VALUES(" & SQLQuotes2("LabelsSettings", DBType.DBStringN) & ", " & SQLQuotes2(hFileName.Value, DBType.DBStringN) & ", " & SQLQuotes2(sSetting, DBType.DBStringN) & ")", _
                                 "UPDATE tblCtcLookup SET Description = " & SQLQuotes2(sSetting, DBType.DBStringN) _
                                 & " WHERE LookupCat = " & SQLQuotes2("LabelsSettings", DBType.DBStringN) _
                                 & " AND LookupKey = " & SQLQuotes2(hFileName.Value, DBType.DBStringN))

        If ExecSQLNonQuery(sSQL, 240, False, "") = 0 Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "SaveFailed", "<script>alert('Error saving current setting');</script>")

        PopulateSettings()
        ' This selects the item whose value equals the string just saved, so the new or changed
        ' layout is shown.
        ddlSettings.SelectedValue = sSetting
        ' Clearing the name stops a later set-default click from saving it again.
        hFileName.Value = ""
    End Sub

    Private Sub UserSettings(ByVal Save As Boolean)
        ' Any failure is skipped, such as a cookie name with no matching list item, which leaves
        ' the current selection unchanged.
        On Error Resume Next

        Dim objCookie As HttpCookie

        If Save = True Then
            objCookie = Request.Cookies("draraVel" & GetCurrentLoginID())
            If objCookie Is Nothing Then objCookie = New HttpCookie("draraVel" & GetCurrentLoginID())

            ' The layout is stored by its display text under the key "PLS", not by its value.
            objCookie.Values("PLS") = ddlSettings.SelectedItem.Text
            objCookie.Expires = DateTime.Now.AddYears(50)
            Response.Cookies.Add(objCookie)
        Else
            objCookie = Request.Cookies("draraVel" & GetCurrentLoginID())
            If objCookie Is Nothing = False Then
                ddlSettings.SelectedValue = ddlSettings.Items.FindByText(objCookie.Values("PLS")).Value
            End If
        End If

        objCookie = Nothing
    End Sub

    Private Sub btnSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSettings.Click
        SaveCurrentSettings()
    End Sub

End Class

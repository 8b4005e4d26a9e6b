' Edits permission templates stored in tblCtcTemplateSecurity, where each row ties a template ID,
' a security type and a permission to a target. On first load the type list is filled, then the
' template list for that type, then the permission grid for the selected template, in that order.
' Each step reads the selection made by the step before it. Changing the type reloads both lists,
' while changing the template reloads only the grid. Save and Save As write each grid row back as
' an update or insert. Delete removes every row for the template under the current type.
Imports System.Web.UI.WebControls
Imports IGWebAppSecure

Public Class TemplateSecurity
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

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents ddlSecType As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlSecTemplate As iControls.iDropDownList
    Protected WithEvents btnSaveTemplate As iControls.SingleClickButton
    Protected WithEvents btnSaveAsTemplate As iControls.SingleClickButton
    Protected WithEvents btnDeleteTemplate As iControls.SingleClickConfirmationButton
    Protected WithEvents dgPermission As System.Web.UI.WebControls.DataGrid
    Protected WithEvents hNewTemplateName As System.Web.UI.HtmlControls.HtmlInputHidden

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If IsPostBack = False Then
            ' Enum names serve as both text and value, and SelectedItem.Text is later stored in
            ' the Type column.
            ddlSecType.DataSource = System.Enum.GetNames(GetType(PermissionType))
            ddlSecType.DataBind()
            LoadSecTemplateID()
            LoadData()
        Else
            HighlightRowOnHover(Me.Page, Nothing)
        End If

    End Sub

    Private Sub LoadData()
        ' The comparison ignores case, so a template named "default" also cannot be deleted here.
        btnDeleteTemplate.Visible = Not UCase(ddlSecTemplate.SelectedValue) = "DEFAULT"
        ' The lookup join supplies each permission's Description, so the grid shows only
        ' permissions that already have a row for this template and type.
        Dim strSQLQuery As String = "SELECT Description, Permission, Target FROM tblCtcTemplateSecurity TS INNER JOIN tblCtcLookup L ON TS.Permission = L.LookupKey AND L.LookupCat = 'Permission' WHERE TemplateID = " & _
            SQLQuotes2(ddlSecTemplate.SelectedValue, DBType.DBStringN) & " AND Type = " & SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN)
        Dim dtPermission As New DataTable
        ExecSQLDR(strSQLQuery, dtPermission, 240, False, "")
        dgPermission.DataSource = dtPermission
        dgPermission.DataBind()
        HighlightRowOnHover(Me.Page, dgPermission)
    End Sub

    Private Sub LoadSecTemplateID()
        ' Grouping collapses the one-row-per-permission data to one entry per template, and the
        ' CASE puts 'Default' first, with the other templates in no set order.
        ddlSecTemplate.SQLString = "SELECT TemplateID FROM tblCtcTemplateSecurity WHERE Type = " & SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN) & " Group BY " &
                                    "TemplateID ORDER BY CASE WHEN TemplateID = 'Default' THEN 0 ELSE 1 END"
        ddlSecTemplate.ConnectionString = ConnStr
        ddlSecTemplate.Populate(False, "", "")
    End Sub

    Private Sub btnSaveAsTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveAsTemplate.Click
        ' With no name in hNewTemplateName, Save As returns without writing anything.
        If hNewTemplateName.Value = "" Then
            Return
        End If

        TemplateInsertUpdate()
    End Sub


    Private Sub btnSaveTemplate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSaveTemplate.Click
        TemplateInsertUpdate()
    End Sub

    Private Sub TemplateInsertUpdate()
        Dim ExecQuery As Boolean = True
        Dim intPermission, intUpdated As Integer
        Dim prevTarget As String = ""
        Dim curTarget As String = ""
        ' Because hNewTemplateName is cleared only after a fully successful save, a plain Save
        ' also writes under that name while the field still holds a value.
        Dim SecTemplateID As String = IIf(hNewTemplateName.Value = "", ddlSecTemplate.SelectedValue, hNewTemplateName.Value)
        For Each dgItem As DataGridItem In dgPermission.Items
            'Appended Targets
            CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).AppendTarget(prevTarget)

            ' prevTarget holds the previous row's target text, so the first row is given an empty
            ' string.
            curTarget = CType(dgItem.FindControl("txtTarget"), TargetPickerTextBox).Text
            ' The row's data key is used as the permission number and is joined unquoted into the
            ' SQL.
            intPermission = dgPermission.DataKeys.Item(dgItem.ItemIndex)
            ' This is an upsert for one permission: update the Target if the template, type and
            ' permission row exists, otherwise insert it. For Save As this copies the grid's
            ' permissions into the new template.
            Dim strSQLInsertUpdate As String = "IF EXISTS (SELECT TOP 1 TemplateID FROM tblCtcTemplateSecurity WHERE Permission = " & intPermission & " AND TemplateID = " &
                                       SQLQuotes2(SecTemplateID, DBType.DBStringN) & " AND Type = " &
                                       SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN) & ")" &
                                       " UPDATE tblCtcTemplateSecurity SET Target = " & SQLQuotes2(curTarget, DBType.DBStringN) &
                                       " WHERE Permission = " & intPermission & " AND TemplateID = " &
                                       SQLQuotes2(SecTemplateID, DBType.DBStringN) & " AND Type = " &
                                       SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN) &
                                    " ELSE" &
                                       " INSERT INTO tblCtcTemplateSecurity (TemplateID, Permission, Target, Type) VALUES (" &
                                       SQLQuotes2(SecTemplateID, DBType.DBStringN) & "," & intPermission & "," & SQLQuotes2(curTarget, DBType.DBStringN) & "," &
                                       SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN) & ");"

            intUpdated = ExecSQLNonQuery(strSQLInsertUpdate, 240, False, "")

            ' A statement affecting zero rows marks the whole save as failed, but the loop goes
            ' on, and rows already written stay written.
            If intUpdated = 0 Then
                ExecQuery = False
            End If

            prevTarget = curTarget
        Next

        If ExecQuery = True Then
            ' After Save As, the template list is reloaded so the new name exists before it is
            ' selected. The hidden field is then cleared so later saves target the dropdown.
            If hNewTemplateName.Value <> "" Then
                LoadSecTemplateID()
                ddlSecTemplate.SelectedValue = SecTemplateID
                hNewTemplateName.Value = ""
            End If

            LoadData()
            ' The template name is passed through ScriptQuotes before being placed inside the
            ' quoted alert text.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Success", "<script>alert('" & ScriptQuotes(SecTemplateID) & " Saved Successfully');</script>")
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Failed", "<script>alert('Error saving " & ScriptQuotes(SecTemplateID) & ", Please contact system administrator for assistance.');</script>")
        End If
    End Sub

    Private Sub ddlSecTemplate_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlSecTemplate.SelectedIndexChanged
        LoadData()
    End Sub

    Private Sub ddlSecType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlSecType.SelectedIndexChanged
        ' Templates are filtered by type, so the list must be rebuilt before the grid reads the
        ' selected template.
        LoadSecTemplateID()
        LoadData()
    End Sub

    Private Sub btnDeleteTemplate_Click(sender As Object, e As EventArgs) Handles btnDeleteTemplate.Click
        ' Only rows for the current type are removed, and the same template ID under other types
        ' is left in place.
        Dim strSQLStmt As String = "DELETE FROM tblCtcTemplateSecurity WHERE TemplateID = " & SQLQuotes2(ddlSecTemplate.SelectedValue, DBType.DBStringN) & " AND Type = " & SQLQuotes2(ddlSecType.SelectedItem.Text, DBType.DBStringN)
        Dim rtn As Integer = ExecSQLNonQuery(strSQLStmt, 240, False, "")

        ' Zero affected rows is reported as a failure, and the lists are not reloaded.
        If rtn = 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "deletefailed", "<script>alert('Error deleting \'" & ScriptQuotes(ddlSecTemplate.SelectedValue) & "\'');</script>")
            Return
        End If

        ClientScript.RegisterClientScriptBlock(Me.GetType(), "deletesuccess", "<script>alert('\'" & ScriptQuotes(ddlSecTemplate.SelectedValue) & "\' is deleted successfully');</script>")

        LoadSecTemplateID()
        LoadData()
    End Sub
End Class

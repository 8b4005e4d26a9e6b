''' <summary>
''' Type-ahead role chooser: typing in txtRole shows ddlRole filled with matching roles, and
''' choosing one copies its name to txtRole and its RoleID to hRoleID, then hides the list.
''' </summary>
Public Class test
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Private Sub ddlRole_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlRole.SelectedIndexChanged
        txtRole.Text = ddlRole.SelectedItem.Text
        hRoleID.Value = ddlRole.SelectedValue
        ddlRole.Visible = False
    End Sub

    Private Sub txtRole_TextChanged(sender As Object, e As EventArgs) Handles txtRole.TextChanged
        ddlRole.Visible = True
        ' Matches the typed text anywhere in DisplayName; the list shows the plain DisplayName
        ' because option text is encoded.
        Dim strSQL = "SELECT DisplayName, RoleID FROM vwCtcPRolesOrganisation WHERE DisplayName LIKE " & SQLQuotes2("%" & txtRole.Text & "%", modData.DBType.DBStringN) & " ORDER BY DisplayName"
        Dim dt As New DataTable
        ' Rebinds only when ExecSQLDR returns a positive count; otherwise the list just made
        ' visible keeps whatever items it held before.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            ddlRole.DataSource = dt
            ddlRole.DataBind()
        End If
    End Sub
End Class

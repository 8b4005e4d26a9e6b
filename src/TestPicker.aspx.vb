''' <summary>
''' Sets the picker control's query string to GroupID=25 on every load, and on Button1 passes its
''' RoleID, as text, to JSAlert.
''' </summary>
Public Class TestPicker
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        draraVelPickerFBTB1.QueryString = "GroupID=25"
    End Sub

    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        JSAlert(Page, CStr(draraVelPickerFBTB1.RoleID))
    End Sub
End Class

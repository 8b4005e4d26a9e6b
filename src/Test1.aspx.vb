''' <summary>
''' Blank page: its load handler does nothing beyond the base Page.
''' </summary>
Public Class Test1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

End Class

Imports System.Web.UI
Imports Telerik.Web.UI
Imports iControls
Imports IGWebAppSecure.Main

Public Class PortalLogin
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Only a return value of 1 from LoginUser counts as success and leads to MedicHome.aspx; any
    ''' other value leaves the user on this page.
    ''' </summary>
    Private Sub btnLogin_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLogin.Click
        Dim retStatus As Integer = LoginUser(txtID.Text, txtPwd.Text, lblStatus.Text, "", False)
        If retStatus = 1 Then
            Response.Redirect("MedicHome.aspx")
        End If

    End Sub

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        If Not IsPostBack Then
            ' On a first visit while a login is already active, the prelogin session value is
            ' copied into ViewState before LogoutUser runs, and then the page redirects.
            If GetCurrentLoginID() > 0 Then
                ViewState("prelogin") = Session("prelogin")
                LogoutUser()
                RedirectToURL("")
            End If
        End If
    End Sub

End Class

''' <summary>
''' Shows the post-signup notice and lets the user resend the verification email for the reserved
''' login; with no reserved login it sends the user back to the signup page.
''' </summary>
Public Class SignupVerificationNotice
    Inherits System.Web.UI.Page
    Private ReservedLoginID As Integer
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        ' The session ID is copied into view state only once, so later postbacks keep the same
        ' login.
        If NZInt(ViewState("VerifyLoginID"), 0) <= 0 Then
            ViewState("VerifyLoginID") = NZInt(Session("VerifyLoginID"), 0)
        End If
        ReservedLoginID = NZInt(ViewState("VerifyLoginID"), 0)
        lblResend.Text = ""
        If ReservedLoginID <= 0 Then
            Response.Redirect("Signup2.aspx")
        End If
    End Sub

    Protected Sub btnResend_Click(sender As Object, e As EventArgs) Handles btnResend.Click
        Dim EmailUsed As String = ""
        If ReservedLoginID > 0 Then
            If SendVerificationEmail(ReservedLoginID, EmailUsed, lblResend.Text) Then
                lblResend.Text = "<br />Verification resent to " & EmailUsed
            End If
        Else
            lblResend.Text = "<br />Error retrieving verification record."
        End If
    End Sub
End Class

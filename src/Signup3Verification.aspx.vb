Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Target of the links in the sign-up verification mail (PortalMain.GetVerificationMessage): v is the LoginID
''' encrypted by EncryptAES. Verifying turns the pending sign-up (tblSecTmpSignup) into the person's contact and role,
''' activates the login reserved with status V, runs spCtc_SignupSuccess and sends the welcome mail
''' (SendSignupSuccessEmail). With Cancel=1 the pending sign-up is cancelled instead.
''' </summary>
Public Class Signup3Verification
    Inherits System.Web.UI.Page

    Protected WithEvents lblMessage As System.Web.UI.WebControls.Label

    Private Function Run(ByVal SQL As String, ByVal ID As Integer) As DataTable
        Dim dt As New DataTable
        Using cn As New SqlConnection(ConnStr), cmd As New SqlCommand(SQL, cn)
            cmd.Parameters.AddWithValue("@ID", ID)
            cn.Open()
            dt.Load(cmd.ExecuteReader())
        End Using
        Return dt
    End Function

    Private Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' The verification runs only on the first GET of the link, never on a postback.
        If IsPostBack Then Exit Sub
        ' A missing or undecryptable v becomes LoginID 0, which the check below rejects.
        Dim LoginID As Integer = NZInt(DecryptAES(NZStr(Request.QueryString("v"), "")), 0)
        Dim dt As DataTable = Run("SELECT Title, FirstName, LastName, NameUsed, EmailUsed, BirthdayDD, BirthdayMM, BirthdayYY FROM tblSecTmpSignup WHERE Status='Pending' AND ExpiryDate>=GETDATE() AND LoginID=@ID", LoginID)
        ' A bad link, an expired sign-up and one that is no longer Pending (already used or
        ' cancelled) all get the same message.
        If LoginID <= 0 OrElse dt.Rows.Count = 0 Then
            lblMessage.Text = "This verification link is not valid or has expired."
            Exit Sub
        End If
        If Request.QueryString("Cancel") = "1" Then
            ' Only a sign-up still Pending is cancelled.
            Run("UPDATE tblSecTmpSignup SET Status='Cancelled' WHERE Status='Pending' AND LoginID=@ID", LoginID)
            lblMessage.Text = "Your sign-up has been cancelled."
            Exit Sub
        End If

        Dim r As DataRow = dt.Rows(0), ErrMsg As String = "", EmailSentTo As String = ""
        ' The person, role and contact are created from the stored sign-up. The returned RoleID
        ' must be above 0 before the login is touched.
        Dim RoleID As Integer = CreatePersonRoleContact2(Title:=NZStr(r("Title"), ""), FirstName:=NZStr(r("FirstName"), ""), LastName:=NZStr(r("LastName"), ""), DisplayName:=NZStr(r("NameUsed"), ""),
                                                         BirthdayDD:=NZStr(r("BirthdayDD"), ""), BirthdayMM:=NZStr(r("BirthdayMM"), ""), BirthdayYY:=NZStr(r("BirthdayYY"), ""),
                                                         LoginID:=CStr(LoginID), Email1:=NZStr(r("EmailUsed"), ""), strError:=ErrMsg, prcr:=PersonRoleContactReturn.RoleID)
        ' OrElse makes sure the login is set to A only after the role was created. The user sees a
        ' generic message while ErrMsg goes to the log.
        If RoleID <= 0 OrElse Not IGWebAppSecure.Main.UpdateUser(LoginID, Nothing, "A") Then
            lblMessage.Text = UnknownError
            ModuleLog("Signup3Verification LoginID " & LoginID & " failed: " & ErrMsg, SeverityLvl.ErrorLogOnly)
            Exit Sub
        End If
        ' The success procedure is given the new RoleID, not the LoginID.
        Run("EXEC dbo.spCtc_SignupSuccess @ID", RoleID)
        SendSignupSuccessEmail(LoginID, EmailSentTo, ErrMsg)
        ' The address is HTML-encoded because the label text carries markup, the login link.
        lblMessage.Text = "Thank you, your account is verified. A welcome message has been sent to " & Server.HtmlEncode(EmailSentTo) & ". You can now <a href='PortalLogin.aspx'>log in</a>."
    End Sub

End Class

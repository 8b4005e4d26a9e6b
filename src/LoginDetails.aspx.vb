' Creates or updates the login account of the person given by the PID query string. The same check
' allows access to either that person or a user with Security permission over them, both on first
' load and again on save. LoadData reads the person's login ID into the hidden hLID field, and
' that value switches the page between update mode and create mode. Save threads one error message
' through each call in lblError.Text, and later steps run only while it stays empty.
Imports IGWebAppSecure
Public Class LoginDetails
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
        If IsPostBack = False Then
            ' A failed check shows an alert and closes the window before any data is loaded.
            If CanAccessPerson(NZInt(Request.QueryString("PID"), 0)) = False Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            cbxUsername.Attributes.Add("onclick", "SetUsernameReadonly(this.checked);")

            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' hLID keeps the login ID across postbacks; DataOk reads it back for the username check.
        hLID.Value = GetLoginID(NZInt(Request.QueryString("PID"), 0))
        EnableControls(NZInt(hLID.Value, 0) > 0)

        If NZInt(hLID.Value, 0) > 0 Then
            txtUsername2.Text = GetUsername(CInt(hLID.Value))

            btnSave.Text = "Update"

            'USER STATUS
            AssignDDLValue(GetUserStatus(CInt(hLID.Value)), ddlStatus, True, "", 0, True)

            ' On first load, clicking the checkbox toggles it and runs its onclick handler. On a
            ' postback, only the readonly state is reapplied, so the user's choice is kept.
            If IsPostBack Then
                ClientScript.RegisterStartupScript(Page.GetType, "lockUN", "SetUsernameReadonly(document.getElementById('cbxUsername').checked);", True)
            Else
                ClientScript.RegisterStartupScript(Page.GetType, "lockUN", "document.getElementById('cbxUsername').click();", True)
            End If
        Else
            btnSave.Text = "Create"
        End If
    End Sub

    Private Sub EnableControls(ByVal bEnable As Boolean)
        cbxUsername.Visible = bEnable
    End Sub

    Private Function CanAccessPerson(ByVal iPersonID As Integer) As Boolean
        ' Access is allowed if the person is the current user, or if the user has Security
        ' permission over them.
        Return iPersonID = GetCurrentPersonID() OrElse HavePersonPermission(iPersonID, Permission.Security) = True
    End Function

    Private Function DataOk() As Boolean
        Dim bOk As Boolean = True

        ' The current login ID is passed, or 0 when the person has none.
        If IsValidUsername(txtUsername2.Text, NZInt(hLID.Value, 0)) = False Then
            bOk = False : lblError.Text = "Username already in use."
        End If

        Return bOk
    End Function

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        ' The check is repeated here because a save postback does not pass through the first-load
        ' check.
        If CanAccessPerson(NZInt(Request.QueryString("PID"), 0)) = False Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
            Exit Sub
        End If

        ' The validation summary is shown only when validation fails.
        Validate() : vsThisPage.ShowSummary = Not IsValid
        If IsValid = False Then Exit Sub

        If DataOk() = True Then
            Dim iPersonID As Integer = NZInt(Request.QueryString("PID"), 0), iLoginID As Integer = GetLoginID(iPersonID), sUsername As String = ""

            'GET LOGIN DETAILS
            GetPersonDetails(iPersonID, Nothing, Nothing, Nothing, Nothing, Nothing, sUsername, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text)

            If iLoginID > 0 Then
                Dim sNewUN As String = ""
                ' A new username is sent only when the checkbox is ticked; otherwise an empty
                ' string is passed.
                If cbxUsername.Checked = True Then
                    sNewUN = txtUsername2.Text
                Else
                    sNewUN = ""
                End If

                ' Any message left by GetPersonDetails is cleared, so only this change's errors
                ' count.
                lblError.Text = ""
                If ChangeUsernamePassword(iLoginID, txtPwd2.Text, sNewUN, lblError.Text) = False AndAlso Len(lblError.Text) = 0 Then lblError.Text = "Error modifying login account."
                ' This runs whether or not the username or password change succeeded.
                UpdateUser(iLoginID, sUsername, ddlStatus.SelectedValue, "")
            Else
                iLoginID = AddNewUser(txtUsername2.Text, sUsername, ddlStatus.SelectedValue, txtPwd2.Text, "", lblError.Text)

                ' AddNewUser returns the new login ID; a positive ID is linked to the person
                ' record.
                If iLoginID > 0 Then
                    UpdatePersonContact2(iPersonID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, iLoginID, Nothing, lblError.Text)
                Else
                    If Len(lblError.Text) = 0 Then lblError.Text = "Error creating new login account."
                End If
            End If

            If Len(lblError.Text) = 0 Then RegenUserAll(iPersonID, lblError.Text)
            ' Both statements after Then depend on the check. The lower-cased button text makes,
            ' for example, "Login account update successfully." LoadData then refreshes the page,
            ' which switches a newly created account to update mode.
            If Len(lblError.Text) = 0 Then ClientScript.RegisterStartupScript(Me.GetType(), "success", "<script>alert('Login account " & LCase(btnSave.Text) & " successfully.');</script>") : LoadData()
        End If
    End Sub
End Class

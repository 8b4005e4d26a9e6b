' Code-behind for a page where a signed-in user edits their own profile. On first load it checks
' for a login, fetches rows joining the role view and the login table for the current login ID,
' and data-binds the page. On submit it validates, saves the person fields through
' UpdatePersonEntity, then the address and contact fields through UpdateRoleEntity, and changes
' the password only if one was typed.
Imports System.Data.SqlClient
Imports Telerik.Web.UI
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iControls

Partial Public Class Profile1
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Filled only on the first, non-postback load; on postbacks it stays an empty table.
    ''' </summary>
    Public Tbl As New DataTable
    ''' <summary>
    ''' Set on every load, postbacks included, so the submit handler, which runs after Load, has it.
    ''' </summary>
    Dim PID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        PID = draraVel.GetCurrentPersonID
        If Not Page.IsPostBack Then
            If IGWebAppSecure.Main.GetCurrentLoginID() <= 0 Then
                Response.Redirect("PortalLogin.aspx")
            Else
                ' The filter uses the current login ID, passed through NZInt with 0 as its
                ' fallback.
                Tbl = PG_GetSelectDataTable(Me.Controls, "", "vwCtcPRoles INNER JOIN tblSecLogins ON vwCtcPRoles.LoginID=tblSecLogins.LoginID", "vwCtcPRoles.LoginID=" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0), "")

                ' With no match, a blank row is added so binding still has one row and shows empty
                ' fields.
                If Tbl.Rows.Count = 0 Then
                    Dim row As DataRow = Tbl.NewRow()
                    Tbl.Rows.Add(row)
                End If

                Page.DataBind()

                PG_TryAssignListItems(Me.Controls)
            End If
        End If
    End Sub

    Private Sub btnSubmit_Click(sender As Object, e As EventArgs) Handles btnSubmit.Click
        If IGWebAppSecure.Main.GetCurrentLoginID() <= 0 Then
            Response.Redirect("PortalLogin.aspx")
            Exit Sub
        End If
        Page.Validate()
        ' The summary shows only when validation fails.
        vsThisPage.ShowSummary = Not Page.IsValid
        If Not Page.IsValid Then Exit Sub

        ' This role ID becomes the record ID for the role update below.
        Dim lngRoleID = GetRoleID(IGWebAppSecure.Main.GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)
        Dim lngPersonID = PID
        Dim strNRIC = txtIC.Text
        Dim strPassportID = ""
        Dim strTitle = ddlTitle.SelectedValue
        Dim strFirstName = txtFirstName.Text
        Dim strLastName = txtLastName.Text
        Dim strDOBDD = ddlBirthdayDD.SelectedValue
        Dim strDOBMM = ddlBirthdayMM.SelectedValue
        Dim strDOBYY = txtBirthdayYY.Text
        Dim LoginID As String = IGWebAppSecure.Main.GetCurrentLoginID()
        Dim sMsg As String = String.Empty
        UpdatePersonEntity(lngPersonID, strNRIC, strPassportID, strTitle, strFirstName, Nothing, strLastName, Nothing, Nothing, Nothing, Nothing, strDOBDD, strDOBMM, strDOBYY, Nothing, LoginID, False, sMsg)
        ' A non-empty sMsg means the person update failed. A failed validator carries sMsg into
        ' the summary, and the role and password updates are skipped.
        If Not String.IsNullOrEmpty(sMsg) Then
            Dim cvPerson As New CustomValidator()
            cvPerson.IsValid = False
            cvPerson.ErrorMessage = sMsg
            Page.Validators.Add(cvPerson)
            vsThisPage.ShowSummary = True
            Exit Sub
        End If

        Dim lngRecordID = lngRoleID
        Dim strAddrpart2 = txtAddrP2.Text
        Dim strAddrpart3 = txtAddrP3.Text
        Dim strAddrpart4 = txtAddrP4.Text
        Dim strCity = txtCity.Text
        Dim strCountry = txtCountry.Text
        Dim strPostalCode = txtPostalCode.Text
        Dim strTel1 = txtTel1.Text
        Dim strTel2 = txtTel2.Text
        Dim strFax = txtFax.Text
        Dim strMobile = txtMobile.Text
        Dim strEmail = txtEmail.Text

        ' Nothing is passed for every field this page does not edit.
        UpdateRoleEntity(lngRecordID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, strAddrpart2, strAddrpart3, strAddrpart4, Nothing, strCity, Nothing, strCountry, strPostalCode, strTel1, strTel2, strFax, strMobile, strEmail, Nothing, Nothing, Nothing, Nothing, False, sMsg)

        If Len(txtPassword.Text) > 0 Then
            IGWebAppSecure.Main.ChangeUsernamePassword(IGWebAppSecure.Main.GetCurrentLoginID(), txtPassword.Text, txtEmail.Text, "")
        End If

    End Sub

End Class

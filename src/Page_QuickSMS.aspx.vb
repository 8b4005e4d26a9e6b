' Sends a one-off SMS to a mobile number, and can also save that number back onto a contact role.
' On first load the number box is filled from the role named by the RID query value, or from a
' Mobile query value, which wins when both are given. Sending queues the message against the role
' from RID. Without RID it uses the first role whose stored mobile contains the typed number. The
' window then alerts and closes itself. The update link saves the typed number to the RID role and
' makes the opener window resubmit.
Imports Microsoft.VisualBasic
Imports IGWebAppSecure

Public Class QuickSMS
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Not IsPostBack Then
            ' Runs client validation when the validator script is on the page, stops on failure,
            ' then disables the button to block a second click. A disabled button does not submit
            ' itself, so the postback is fired by hand.
            btnSend.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {" & _
                "if (Page_ClientValidate() == false) { return false; }} " & _
                "this.value = 'Please wait...';this.disabled = true;" & _
                Page.ClientScript.GetPostBackEventReference(btnSend, btnSend.ID.ToString) & ";")
            ' Blocks the postback in the browser while the number box is empty; lbnUpdate_Click
            ' repeats the check on the server.
            lbnUpdate.Attributes.Add("onclick", "if (document.getElementById('txtMobile').value.length == 0) {return false;}")

            Dim strMobile As String, strMsg As String
            If NZInt(Request.QueryString("RID"), 0) > 0 Then
                strMobile = ""
                ' Only the mobile-number slot gets a variable; every other argument is Nothing,
                ' and strMobile is read after the call.
                GetRoleDetails(NZInt(Request.QueryString("RID"), 0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                    Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                    Nothing, Nothing, Nothing, strMobile, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
                ' Keeps digits only and restores a leading plus, e.g. "+1 (23) 45-6" becomes
                ' "+123456".
                txtMobile.Text = Text.RegularExpressions.Regex.Replace(strMobile, "[^0-9]", "")
                If Left(strMobile, 1) = "+" Then
                    txtMobile.Text = "+" & txtMobile.Text
                End If
                ' The update link only appears when a role is known, because lbnUpdate_Click
                ' writes to the RID role.
                lbnUpdate.Visible = True
            End If

            ' Runs after the role lookup, so a Mobile query value replaces a number taken from the
            ' role.
            If Len(NZStr(Request.QueryString("Mobile"), "")) > 0 Then
                strMsg = NZStr(Request.QueryString("Mobile"), "")
                txtMobile.Text = Text.RegularExpressions.Regex.Replace(strMsg, "[^0-9]", "")
                If Left(strMsg, 1) = "+" Then
                    txtMobile.Text = "+" & txtMobile.Text
                End If
            End If

        End If
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        ' Validates again on the server, because the client check only runs when its script is
        ' present.
        Validate()
        If Not IsValid Then
            Exit Sub
        End If

        Dim iRoleID As Integer
        Dim strRoleID As String = Nothing

        ' An explicit RID wins; otherwise the role is found from the typed number.
        If NZInt(Request.QueryString("RID"), 0) > 0 Then
            strRoleID = NZInt(Request.QueryString("RID"), 0)

        Else
            ' Both sides go through fnCtc_GetMobileNoOnly and are matched with a
            ' surrounding-wildcard LIKE, so a stored number that contains the typed digits
            ' matches. TOP 1 with no ORDER BY picks any one of several matches.
            iRoleID = NZInt(ExecSQLScalar("SELECT TOP 1 RoleID " & _
                "FROM tblCtcRoles " & _
                "WHERE [dbo].[fnCtc_GetMobileNoOnly](Mobile) LIKE N'%' + [dbo].[fnCtc_GetMobileNoOnly](" & _
                SQLQuotes(txtMobile.Text, DBType.DBStringN) & ") + N'%';", 240, False, ""), 0)
            ' With no match, strRoleID stays Nothing and the message is created without a role.
            If iRoleID > 0 Then
                strRoleID = CStr(iRoleID)
            End If
        End If

        Dim lngMessageID As Integer = CreateSingleContact2(NZStr(GetCurrentLoginID(), ""), Nothing, Nothing, Nothing, Nothing, Nothing, "Quick Send SMS", _
            txtMsg.Text, "SMS", Nothing, Nothing, "O", Nothing, strRoleID, Nothing, "P", Nothing, txtMobile.Text, SingleContactReturn.ContactID, _
            Nothing, Nothing, Nothing, Nothing, Nothing, "Default", lblError.Text)
        ' Only a positive returned ID counts as success; otherwise the page stays open.
        If lngMessageID > 0 Then
            DefaultServiceSMS_Wake()

            Response.Clear()
            ' Alerts the user and closes the popup window once the message is queued.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseMe", "<script>alert('Message is queued for sending.');self.close();</script>")
        End If

    End Sub

    Private Sub lbnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnUpdate.Click
        ' Server-side repeat of the client empty-number check.
        If Len(txtMobile.Text) > 0 Then
            Dim lngRoleID As Integer

            lngRoleID = UpdateRoleContact2(NZInt(Request.QueryString("RID"), 0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, _
                Nothing, Nothing, txtMobile.Text, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text)
            If lngRoleID > 0 Then
                ' Sets the opener's hRefresh field to 3 and submits its first form, so the parent
                ' page reloads. It does nothing when the opener is gone or has no hRefresh field.
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "refreshparent", "<script>if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value = 3;window.opener.document.forms[0].submit();}}</script>")
            End If
        End If
    End Sub
End Class

Imports Microsoft.VisualBasic

Public Class RedirectMe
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
        Dim lngCtrlMsgID As Integer, lngRoleID As Integer, strRedirectURL As String

        ' The click is counted only when SC yields a positive message ID and that message has a
        ' redirect URL; otherwise the page renders without redirecting.
        If Request.QueryString("SC") <> "" Then
            GetURLID(Request.QueryString("SC"), lngCtrlMsgID, lngRoleID)

            If lngCtrlMsgID > 0 Then
                strRedirectURL = GetRedirectURL(lngCtrlMsgID)

                If Len(strRedirectURL) > 0 Then
                    ' Counting comes before Response.Redirect because the redirect ends the
                    ' response, so code after it does not run.
                    CreateURLCountRoles(lngCtrlMsgID, lngRoleID)

                    Response.Redirect(strRedirectURL)
                End If
            End If
        End If
    End Sub

End Class

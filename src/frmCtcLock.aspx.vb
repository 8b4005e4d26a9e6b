' On page load, takes the contact id from the CID query-string value through NZInt with 0 as the
' fallback, then clears and re-sets its accessed flag, in that order.
Imports System.Web.UI.WebControls
Public Class CtcLock
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles Me.Init
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        CtcComms.UnflagAsAccessed(NZInt(Request.QueryString("CID"), 0))
        CtcComms.FlagAsAccessed(NZInt(Request.QueryString("CID"), 0))
    End Sub
End Class

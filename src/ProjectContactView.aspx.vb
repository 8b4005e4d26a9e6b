Imports System.Web
Imports iKnowledgeBase
Imports BizCubeMain

Public Class ProjectContactView
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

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
        If Not Me.IsPostBack Then
            ViewState("PJID") = Request.QueryString("PJID")
            ViewState("CID") = Request.QueryString("CID")
            ViewState("iid") = Request.QueryString("iid")
            ViewState("fn") = Request.QueryString("fn")
            ViewState("M") = Request.QueryString("M")
            'check permission
            If Not iProject.iProject.HavePermission(CStr(ViewState("PJID")), "draraVel", iProject.iProject.Permission.[ReadOnly]) Then
                Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "NoAccess", "<script>alert('You do not have sufficient permission to view this page');self.close();</script>" & vbCrLf)
                Exit Sub
            End If
            Call LoadData()
        End If
    End Sub

    Private Sub LoadData()
        Dim htmlContent As String, keywordParseSQL As String
        Dim errMsg As String
        Dim errDetail As String
        htmlContent = ""
        errMsg = ""
        If KBAPI.GetFileHTML(NZStr(ViewState("fn"), ""), NZInt(ViewState("iid"), 0), htmlContent, errMsg) Then
            keywordParseSQL = draraVel.getKeywordParseSQL(CStr(ViewState("M")))
            errMsg = ""
            errDetail = ""
            litPreview.Text = PrintMain.TransmorgifyText(keywordParseSQL & htmlContent, ConnStr, CStr(ViewState("PJID")), CStr(ViewState("CID")), "", True, True, True, errMsg, False, errDetail)
        End If
    End Sub

End Class

' Sets the add-person and duplicate-check page URLs on the Mytest control on the first request
' only. Postbacks run an empty branch and change nothing.
Partial Public Class AddMain
    Inherits System.Web.UI.Page

    Protected PostBackStr As String
    Private AddPage As String = String.Empty, DupCheckPage As String = String.Empty, NextPage As String = String.Empty
    Private isDuplicate As Integer, TempPersonID As Integer, TempRoleID As Integer, Stage As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Mytest.AddURL = "BasicAddPerson.aspx"
            Mytest.CheckDuplicateURL = "BasicDuplicateCheck.aspx"
        End If
        If Page.IsPostBack Then

        End If
    End Sub

End Class

' Declares a page class whose load handler is empty, so the page adds no server-side behaviour of
' its own.
Imports System.Web.UI.WebControls
Imports ZenmeRiaMain.modTabs
Imports iControls.iMLTabs
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports iControls.iMLTabItem

Public Class GroupTabs1
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    End Sub

End Class

' Builds the page at load time from two user controls, which are added to Panel1.
Imports System.Web.UI

Public Class WPSearch
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim myControl = Page.LoadControl("HelloWorld.ascx")
        ' Fixed IDs keep the controls' names stable, since they are recreated on every load.
        myControl.ID = "myControl"
        Dim myControl2 = Page.LoadControl("GeneralSearch.ascx")
        myControl2.ID = "myControl2"
        Panel1.Controls.Add(myControl)
        Panel1.Controls.Add(myControl2)

    End Sub

End Class

Imports System.Web
Imports System.Web.Security
Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Telerik.Web.UI

Public Class TestBuildRGDA
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub

    Protected Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        ' Runs the full group data rebuild in iCtcGroups on the click. It then appends a done
        ' message to the label, so repeated clicks add more messages.
        iCtcGroups.RebuildAllGroupData()
        Label1.Text &= "<BR><BR>Process Done"
    End Sub
End Class

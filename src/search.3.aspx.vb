' Loads the user controls listed in a database table into a panel in display order, then sets the
' page titles on first load.
Imports System.Data
Imports System.Web.UI

Public Class SearchContact
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim strSQL As String = "SELECT * FROM tblCtcSearchControl ORDER BY DispOrder"
        Dim dtControls As New DataTable

        Dim ctl(10) As Control
        Dim strError As String = ""
        ExecSQLDR(strSQL, dtControls, 240, False, strError)
        ' Runs on every request, postbacks included, so the dynamic controls exist again before
        ' their posted values are restored.
        For i = 0 To dtControls.Rows.Count - 1
            ctl(i) = Page.LoadControl(NZStr(dtControls.Rows(i)("URL"), ""))
            ctl(i).ID = NZStr(dtControls.Rows(i)("Name"), "")
            pnDynamicSearch.Controls.Add(ctl(i))
        Next


        ' Titles are set once, and label view state keeps them across postbacks.
        If Not Page.IsPostBack Then
            lblPageTitle.Text = IIf(ViewState("Admin"), "Contact Administration", "Search Contact Database")
            lblPageTitleCaption.Text = IIf(ViewState("Admin"), "Manage your contacts here", "Search through your contacts")
        End If


    End Sub


End Class

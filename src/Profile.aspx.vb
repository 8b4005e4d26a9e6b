Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class Profile
    Inherits System.Web.UI.Page

    Private GroupID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clearing the label first keeps an error from an earlier request from showing again; the
        ' data calls below receive lblError.Text and so can write a new message into it.
        lblError.Text = ""
        ' GroupID is read from the query string on every request, postbacks included, so
        ' lbnUpdate_Click saves to the same group the page was opened for; a missing or
        ' non-numeric value gives 0.
        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        ' Loading and the permission check run only on the first request; on a postback the text
        ' boxes keep their posted values, which lbnUpdate_Click then saves.
        If Not IsPostBack Then
            If GroupID > 0 AndAlso iCtcGroups.CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID(), GroupID, Permission.View) Then
                LoadData()
            Else
                ' With a GroupID of 0 or without View permission, the form stays empty and the
                ' browser shows an alert, then closes the top window.
                ClientScript.RegisterClientScriptBlock(Page.GetType(), "1", "alert('You do not have permission to view this page!');top.close();", True)
            End If
        End If
    End Sub

    Private Sub LoadData()
        Dim iRes As Integer
        Dim dt As DataTable
        Dim dr As DataRow

        dt = New DataTable
        ' Only a positive result from GetGroupDetails fills the form, and only the first returned
        ' row is used.
        iRes = GetGroupDetails(dt, GroupID, lblError.Text)
        If iRes > 0 Then
            dr = dt.Rows(0) 'Details
            txtName.Text = NZStr(dr("GroupName"), "")
            txtType.Text = NZStr(dr("GroupType"), "")

            ' The custom profile frame shows only when the group's type is listed in the lookup
            ' table (see ShowCustomProfile).
            ifProfile.Visible = ShowCustomProfile(NZStr(dr("GroupType"), ""))
            lblLeaders.Text = txtType.Text
            lblName.Text = txtType.Text

            txtDescription.Text = NZStr(dr("GroupDescription"), "")
            dr = Nothing
            dt = Nothing
            dt = New DataTable
            ' A new table is made so the leader rows are not mixed with the detail columns.
            iRes = GetGroupLeaders(dt, GroupID, lblError.Text)
            If iRes > 0 Then
                For Each dr In dt.Rows
                    ' Each name is followed by "; ", so leaders A and B give "A; B; ", ending with
                    ' a separator.
                    txtLeaders.Text = txtLeaders.Text & NZStr(dr("DisplayName"), "") & "; "
                Next
            End If
        End If
    End Sub

    Private Sub lbnUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnUpdate.Click
        Dim iRes As Integer
        iRes = UpdateGroup(GroupID, txtName.Text, txtDescription.Text, Nothing, txtType.Text, Nothing, 0, lblError.Text)
        If iRes > 0 Then
            ' The type text goes through ScriptQuotes before it is placed inside the quoted alert
            ' string.
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "1", "alert('" & ScriptQuotes(txtType.Text) & " Profile updated')", True)
        End If
    End Sub

    Private Function ShowCustomProfile(ByVal GroupType As String) As Boolean
        ' This counts lookup rows in category ShowCustomProfile whose key equals the group type.
        Dim SQL As String = "SELECT Count(LookupKey) FROM tblCtcLookup WHERe LookupCat='ShowCustomProfile' AND LookupKey=" & SQLQuotes(GroupType, modData.DBType.DBStringN)
        ' Any count other than zero shows the profile; a null result counts as 0.
        Return NZInt([modData].ExecSQLScalar(SQL, 240, False, ""), 0) <> 0
    End Function
End Class

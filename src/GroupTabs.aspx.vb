' On first load, shows the group's name and fills the tab strip when the user may see the group;
' otherwise it hides the body and viewer and shows only the group's description and leader. The
' group comes from the GroupID query value, and LoadData reads its type to fetch the tabs.
Imports System.Data
Imports System.Web.UI.WebControls
Imports ZenmeRiaMain.modTabs
Imports iControls.iMLTabs
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports iControls.iMLTabItem

Public Class GroupTabs
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        If IsPostBack = False Then
            lblDescription.Text = Nothing

            ' Access is granted if the user is in the group or the group has a role row with
            ' RoleID -1; a missing or non-numeric GroupID becomes 0.
            If iCtcGroups.IsInGroup2(NZInt(Request.QueryString("GroupID"), 0), True) Or NZBool(ExecSQLScalar("SELECT Top 1 1 FROM tblCtcRoleGDA WHERE RoleID=-1 AND GROUPID=" & NZInt(Request.QueryString("GroupID"), 0), 240, False, ""), False) Then
                lblName.Text = iCtcGroups.GetGroupName(Request.QueryString("GroupID"))
                LoadData()
            Else
                lblName.Text = iCtcGroups.GetGroupName(Request.QueryString("GroupID"))
                pnBody.Attributes("style") = "DISPLAY: none;"
                ifrViewer.Attributes("style") = "DISPLAY: none;"
                lblDescription.Text = IIf(Len(iCtcGroupRoles.getGroupDescription(Request.QueryString("GroupID"))) > 0, "<BR><b>Description:</b> " & iCtcGroupRoles.getGroupDescription(Request.QueryString("GroupID")) & "<BR>", "")
                ' Appended after the description and labelled with the hdICName hidden field's
                ' value; each part is left out when empty.
                lblDescription.Text &= IIf(Len(iCtcGroupRoles.getGroupLeader(Request.QueryString("GroupID"))) > 0, "<BR><b>" & hdICName.Value & ":</b> " & iCtcGroupRoles.getGroupLeader(Request.QueryString("GroupID")), "")
            End If
        End If
    End Sub

    Private Sub LoadData()
        'Load Group Option
        Dim GroupType As String = ExecSQLScalar("SELECT GroupType FROM tblCtcGroups WHERE GroupID=" & NZInt(Request.QueryString("GroupID"), 0))

        'Pull for choices
        Dim oDT As New DataTable()
        GetTabs(oDT, "Group", GroupType, Request.QueryString("GroupID"))
        Dim nStart As Integer = InStr(Request.RawUrl, "?")
        If nStart > 0 Then
            ' For the raw URL "/GroupTabs.aspx?GroupID=5&Key=A", InStr returns 16, so the tabs
            ' carry "GroupID=5&Key=A".
            pnTabs.AdditionalQueryString = Mid(Request.RawUrl, nStart + 1)
        End If
        pnTabs.DataBind(oDT, Request.QueryString("Key"))
    End Sub

End Class

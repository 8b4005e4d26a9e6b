' Shows an embedded frame whose source address is built from the GroupID query-string value.
' GroupID is read on every request through NZInt with a fallback of 0, but the frame's src is set
' only on the first request. Postbacks keep the attribute from that first load.
Option Strict Off
Option Explicit On
Public Class CtcEditFiles
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents sr1 As iControls.SkinResource
    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
#Region "Private variables"
    Private GroupID As String
#End Region
    Protected WithEvents ifrmViewFolders As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        GroupID = NZInt(Request.QueryString("GroupID"), 0)

        If Not IsPostBack Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        ' GetFilePathForGroupID receives the "../" prefix along with the group, and its result
        ' becomes the frame's src.
        ifrmViewFolders.Attributes.Add("src", GetFilePathForGroupID(GroupID, "../"))
    End Sub
End Class

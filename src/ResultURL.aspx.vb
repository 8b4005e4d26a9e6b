' Lists the rows held in tblCtcTempDup for the current login, joined to vwCtcPRoles, with the
' first four characters of the phone numbers masked. The chosen row's key is passed to the master
' page's SelectRole. Page_Load clears the master message, then LoadData either binds the grid or
' reports that no records were found.
Imports System.Data.SqlClient

''' <summary>
''' Display a selection screen to choose another role for the particular
''' </summary>
''' <remarks>
''' </remarks>
Public Class ResultURL
    Inherits System.Web.UI.Page

#Region "Local Variable"""
    ''' <summary>
    ''' This field is set from Master on every load, before LoadData or the grid command use it.
    ''' </summary>
    Private MP As FBResult
#End Region

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        MP = Master
        MP.lblMasterMsg.Text = ""

        LoadData()

    End Sub
#Region "Local Functions"
    Private Sub LoadData()
        ' load particulars 
        Dim strSQL As String
        Dim dt As DataTable
        ' Get the roles
        strSQL = "SELECT DisplayName, REPLACE(Mobile,LEFT(Mobile,4),'****') AS Mobile, REPLACE(Tel1,LEFT(Tel1,4),'****') AS Tel1, REPLACE(Tel2,LEFT(Tel2,4),'****') AS Tel2, ISNULL(Email1,Email2) AS Email, PR.RoleID FROM tblCtcTempDup TD INNER JOIN vwCtcPRoles PR ON TD.RoleID = PR.RoleID AND TD.LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " ORDER BY DispOrder DESC"
        ' REPLACE masks every occurrence of the first four characters, e.g. "1234 5678" becomes
        ' "**** 5678". Email shows Email1, or Email2 when Email1 is null.
        dt = New DataTable
        If ExecSQLDR(strSQL, dt) > 0 Then
            dgResult.Visible = True
            dgResult.DataSource = dt
            dgResult.DataBind()
        Else
            dgResult.Visible = False
            MP.lblMasterMsg.Text = "No records found."
        End If
    End Sub
#End Region

#Region "Event Handlers"

    Private Sub dgResult_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgResult.ItemCommand
        ' Only data rows react; header and footer items are ignored.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' The command name is compared case-insensitively, and the row's DataKey falls back to
            ' 0.
            If UCase(e.CommandName) = "SELECT" Then
                ' Execute procedure to do searches
                MP.SelectRole(NZInt(dgResult.DataKeys(e.Item.ItemIndex), 0))
            End If
        End If
    End Sub

#End Region

End Class

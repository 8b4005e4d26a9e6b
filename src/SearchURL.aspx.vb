''' <summary>
''' On each load this page ties the master page's search, add and update buttons to its own
''' handlers. Each handler passes only the name and email text boxes to draraVel routines, with
''' every other argument left as Nothing. Add and update select the resulting role on the master
''' page when the call reports success; otherwise they show dupMsg as a script alert.
''' </summary>
Public Class SearchURL
    Inherits System.Web.UI.Page
    Dim MP As FBSearch1
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MP = CType(Master, FBSearch1)
        ' Handlers added with AddHandler do not persist between requests, so they are attached on
        ' every load. Page_Load runs before postback click events, so the click still reaches
        ' these handlers.
        AddHandler MP.btnMasterSearch.Click, AddressOf btnSearch_Click
        AddHandler MP.btnMasterAdd.Click, AddressOf btnAdd_Click
        AddHandler MP.btnMasterUpdate.Click, AddressOf btnUpdate_Click
    End Sub

    Protected Sub btnSearch_Click(sender As Object, e As EventArgs)
        ' The email text is given in two argument positions. The call's return value is not read,
        ' and the master shows its result with Nothing.
        draraVel.IsPotentialDup(Nothing, Nothing, Nothing, txtName.Text, Nothing, Nothing, Nothing, Nothing, txtEmail.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtEmail.Text, Nothing, Nothing, Nothing)
        MP.ShowResult(Nothing)
    End Sub
    Protected Sub btnAdd_Click(sender As Object, e As EventArgs)
        Dim dupMsg As String = ""
        ' dupMsg is handed to the call and becomes the alert text when the returned ID is not
        ' positive.
        Dim newRID As Integer = draraVel.CreatePersonRoleContact2(Nothing, Nothing, Nothing, Nothing, Nothing, txtName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, "Default", Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtEmail.Text, Nothing, Nothing, Nothing, Nothing, dupMsg, draraVel.PersonRoleContactReturn.RoleID)
        If newRID > 0 Then
            MP.SelectRole(newRID)
        Else
            draraVel.JSAlert(Page, dupMsg)
        End If
    End Sub
    Protected Sub btnUpdate_Click(sender As Object, e As EventArgs)
        ' A hidden value that NZInt turns into 0 or less skips the update without any message.
        Dim RID As Integer = NZInt(MP.hMasterRID.Value, 0)
        If RID > 0 Then
            Dim dupMsg As String = ""
            Dim cnt As Integer = draraVel.UpdatePersonRoleContact2(RID, Nothing, Nothing, Nothing, Nothing, Nothing, txtName.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtEmail.Text, Nothing, Nothing, Nothing, Nothing, dupMsg)
            ' cnt is compared with zero, so any positive count counts as success.
            If cnt > 0 Then
                MP.SelectRole(RID)
            Else
                draraVel.JSAlert(Page, dupMsg)
            End If
        End If
    End Sub
End Class

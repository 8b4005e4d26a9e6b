' Stand-in for the maker's iProject library, written for draraVel to run here.
' Projects are rows of tblPJTProjects (ProjectID, Title, Status, CRoleID); the contacts on a project are
' rows of tblPJTProjectRoles (ProjectID, RoleID, RoleType, PrdraraVel); who may see a project is in
' tblPJTProjectSecurity (ProjectID, LoginID, Permission).
Imports System.Configuration
Imports System.Data.SqlClient

Namespace iProject

    Public NotInheritable Class iProject

        Private Sub New()
        End Sub

        ''' <summary>Rights on a project; a higher value includes the lower ones.</summary>
        Public Enum Permission
            [ReadOnly] = 1
            ViewData = 2
        End Enum

        ''' <summary>
        ''' The contact roles on the project: RoleID, DisplayName, Organisation, RoleType and PrdraraVel
        ''' (1 marks the project's primary contact). AppName names the calling application.
        ''' </summary>
        Public Shared Function GetProjectRoles2(ByVal ProjectID As String, ByVal AppName As String, Optional ByRef ErrMsg As String = "") As DataTable
            Try
                Return PjtData.Table("SELECT PR.RoleID, R.DisplayName, R.Organisation, PR.RoleType, PR.PrdraraVel FROM tblPJTProjectRoles PR" &
                                     " LEFT OUTER JOIN vwCtcPRoles R ON R.RoleID=PR.RoleID WHERE PR.ProjectID=@ProjectID ORDER BY PR.PrdraraVel DESC, R.DisplayName",
                                     "@ProjectID", If(ProjectID, ""))
            Catch ex As Exception
                ErrMsg &= "Project roles error: " & ex.Message & "<br>"
                Return New DataTable
            End Try
        End Function

        ''' <summary>The role type of RoleID on the project ("" when the role is not on it).</summary>
        Public Shared Function GetProjectRolesRoleType(ByVal ProjectID As String, ByVal AppName As String, ByVal RoleID As Integer, Optional ByRef ErrMsg As String = "") As String
            Try
                Return PjtData.ToStr(PjtData.Scalar("SELECT TOP 1 RoleType FROM tblPJTProjectRoles WHERE ProjectID=@ProjectID AND RoleID=@RoleID",
                                                    "@ProjectID", If(ProjectID, ""), "@RoleID", RoleID))
            Catch ex As Exception
                ErrMsg &= "Project role type error: " & ex.Message & "<br>"
                Return ""
            End Try
        End Function

        ''' <summary>True when the signed-in login holds at least Level on the project.</summary>
        Public Shared Function HavePermission(ByVal ProjectID As String, ByVal AppName As String, ByVal Level As Permission) As Boolean
            Dim login As Object = PjtData.CurrentLoginID()
            If login Is Nothing OrElse Len(ProjectID) = 0 Then Return False
            Return PjtData.ToInt(PjtData.Scalar("SELECT COUNT(*) FROM tblPJTProjectSecurity WHERE ProjectID=@ProjectID AND LoginID=@LoginID AND Permission>=@Level",
                                                "@ProjectID", ProjectID, "@LoginID", login, "@Level", CInt(Level))) > 0
        End Function

    End Class

    Friend Module PjtData

        Private Function NewCommand(ByVal Conn As SqlConnection, ByVal SQL As String, ByVal Params() As Object) As SqlCommand
            Dim cmd As New SqlCommand(SQL, Conn)
            For i As Integer = 0 To UBound(Params) - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(Params(i)), If(Params(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        Private Function Conn() As SqlConnection
            Dim c As New SqlConnection(ConfigurationManager.ConnectionStrings("BizSense").ConnectionString)
            c.Open()
            Return c
        End Function

        Friend Function Scalar(ByVal SQL As String, ParamArray Params() As Object) As Object
            Using c As SqlConnection = Conn()
                Return NewCommand(c, SQL, Params).ExecuteScalar()
            End Using
        End Function

        Friend Function Table(ByVal SQL As String, ParamArray Params() As Object) As DataTable
            Dim dt As New DataTable
            Using c As SqlConnection = Conn()
                Using da As New SqlDataAdapter(NewCommand(c, SQL, Params))
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

        Friend Function ToInt(ByVal o As Object) As Integer
            If o Is Nothing OrElse o Is DBNull.Value OrElse Not IsNumeric(o) Then Return 0
            Return CInt(o)
        End Function

        Friend Function ToStr(ByVal o As Object) As String
            If o Is Nothing OrElse o Is DBNull.Value Then Return ""
            Return CStr(o)
        End Function

        ''' <summary>The signed-in login as the sign-in library (IGWebAppSecure) answers it, or Nothing.</summary>
        Friend Function CurrentLoginID() As Object
            Dim t As Type = Type.GetType("IGWebAppSecure.Main, IGWebAppSecure")
            If t Is Nothing Then Return Nothing
            Dim m As Reflection.MethodInfo = t.GetMethod("GetCurrentLoginID", Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
            If m Is Nothing Then Return Nothing
            Dim args(m.GetParameters().Length - 1) As Object
            For i As Integer = 0 To args.Length - 1
                args(i) = Type.Missing
            Next
            Dim v As Object = m.Invoke(Nothing, Reflection.BindingFlags.OptionalParamBinding Or Reflection.BindingFlags.InvokeMethod, Nothing, args, Nothing)
            If v Is Nothing OrElse Not IsNumeric(v) OrElse CInt(v) <= 0 Then Return Nothing
            Return CInt(v)
        End Function

    End Module

End Namespace

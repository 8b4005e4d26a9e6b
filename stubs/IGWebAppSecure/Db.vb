' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' Database access of the sign-in service: the program's database (connection string "BizSense" in
' web.config), every value passed as a SqlParameter (@p0, @p1, ...).
Imports System.Configuration
Imports System.Data.SqlClient

Namespace IGWebAppSecure

    Friend Module Db

        Friend Function AppConnStr() As String
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
        End Function

        Private Function NewCommand(ByVal Conn As SqlConnection, ByVal Sql As String, ByVal Args() As Object) As SqlCommand
            Dim Cmd As New SqlCommand(Sql, Conn)
            For i As Integer = 0 To Args.Length - 1
                Cmd.Parameters.AddWithValue("@p" & i, If(Args(i), DBNull.Value))
            Next
            Return Cmd
        End Function

        Friend Function TableOn(ByVal ConnStr As String, ByVal Sql As String, ByVal ParamArray Args() As Object) As DataTable
            Dim Tbl As New DataTable()
            Using Conn As New SqlConnection(ConnStr)
                Conn.Open()
                Using Cmd As SqlCommand = NewCommand(Conn, Sql, Args), Rdr As SqlDataReader = Cmd.ExecuteReader()
                    Tbl.Load(Rdr)
                End Using
            End Using
            Return Tbl
        End Function

        Friend Function Table(ByVal Sql As String, ByVal ParamArray Args() As Object) As DataTable
            Return TableOn(AppConnStr(), Sql, Args)
        End Function

        Friend Function Scalar(ByVal Sql As String, ByVal ParamArray Args() As Object) As Object
            Using Conn As New SqlConnection(AppConnStr())
                Conn.Open()
                Using Cmd As SqlCommand = NewCommand(Conn, Sql, Args)
                    Return Cmd.ExecuteScalar()
                End Using
            End Using
        End Function

        Friend Function NonQuery(ByVal Sql As String, ByVal ParamArray Args() As Object) As Integer
            Using Conn As New SqlConnection(AppConnStr())
                Conn.Open()
                Using Cmd As SqlCommand = NewCommand(Conn, Sql, Args)
                    Return Cmd.ExecuteNonQuery()
                End Using
            End Using
        End Function

        ''' <summary>"~/x.aspx?a=1" becomes "/app/x.aspx?a=1"; other URLs pass unchanged.</summary>
        Friend Function ResolveAppUrl(ByVal URL As String) As String
            If URL Is Nothing OrElse Not URL.StartsWith("~") Then Return URL
            Dim Q As Integer = URL.IndexOf("?"c)
            If Q < 0 Then Return VirtualPathUtility.ToAbsolute(URL)
            Return VirtualPathUtility.ToAbsolute(URL.Substring(0, Q)) & URL.Substring(Q)
        End Function

    End Module

End Namespace

' Stand-in for the maker's BizCubeMain library, written for draraVel to run here.
' Database helper used by the other parts of this stand-in (connection "BizSense" from web.config).
Imports System.Configuration
Imports System.Data.SqlClient

Namespace BizCubeMain

    Friend Module BCData

        Friend Function ConnStr() As String
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
        End Function

        Friend Function NewCommand(ByVal Conn As SqlConnection, ByVal SQL As String, ByVal Params() As Object) As SqlCommand
            Dim cmd As New SqlCommand(SQL, Conn)
            ' Params come in name/value pairs: "@Name", value, ...
            For i As Integer = 0 To UBound(Params) - 1 Step 2
                cmd.Parameters.AddWithValue(CStr(Params(i)), If(Params(i + 1), DBNull.Value))
            Next
            Return cmd
        End Function

        Friend Function Scalar(ByVal SQL As String, ParamArray Params() As Object) As Object
            Using c As New SqlConnection(ConnStr())
                c.Open()
                Dim o As Object = NewCommand(c, SQL, Params).ExecuteScalar()
                Return If(o Is DBNull.Value, Nothing, o)
            End Using
        End Function

        Friend Function NonQuery(ByVal SQL As String, ParamArray Params() As Object) As Integer
            Using c As New SqlConnection(ConnStr())
                c.Open()
                Return NewCommand(c, SQL, Params).ExecuteNonQuery()
            End Using
        End Function

        Friend Function Table(ByVal SQL As String, ParamArray Params() As Object) As DataTable
            Return TableOn(ConnStr(), SQL, Params)
        End Function

        Friend Function TableOn(ByVal ConnectionString As String, ByVal SQL As String, ByVal Params() As Object) As DataTable
            Dim dt As New DataTable
            Using c As New SqlConnection(ConnectionString)
                c.Open()
                Using da As New SqlDataAdapter(NewCommand(c, SQL, Params))
                    da.Fill(dt)
                End Using
            End Using
            Return dt
        End Function

    End Module

End Namespace

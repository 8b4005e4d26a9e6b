' Stand-in for the maker's GlobalSearch library, written for draraVel to run here.
' GSSearch: free-text search over a table or view. A search is a row of tblGlobalSearch (SearchID, SearchString,
' SearchDate); its hits are rows of tblGlobalSearchResult (SearchID, Key1, Key2, Key3, PercentMatch). The searchable
' fields of a search category are tblMainLookup rows (LookupCat = the category, LookupKey "n|Label",
' Description = the column name).
Imports System.Data.SqlClient
Imports System.Text.RegularExpressions

Namespace GlobalSearch

    Public NotInheritable Class GSSearch

        Private Sub New()
        End Sub

        ''' <summary>How a search word must match a field.</summary>
        Public Enum MatchType
            ''' <summary>The field contains the word.</summary>
            Matches = 0
        End Enum

        Private Shared ReadOnly NameRx As New Regex("^[A-Za-z_][A-Za-z0-9_\.]*$")

        Private Shared Function SafeName(ByVal Name As String) As String
            If Not NameRx.IsMatch(If(Name, "")) Then Throw New ArgumentException("Invalid table or column name: " & Name)
            Return Name
        End Function

        ''' <summary>The search text reduced to its words, one space apart; "" and a message when there is none.</summary>
        Public Shared Function GenerateSearchString(ByVal SearchText As String, Optional ByRef ErrMsg As String = "") As String
            Dim s As String = Regex.Replace(Trim(If(SearchText, "")), "\s+", " ")
            If Len(s) = 0 Then ErrMsg &= "Please enter the text to search for.<br>"
            Return s
        End Function

        ''' <summary>Records a search in SearchTable; returns its SearchID (0 on failure).</summary>
        Public Shared Function GenerateSearchID(ByVal SearchString As String, ByVal SearchTable As String, Optional ByRef ErrMsg As String = "") As Integer
            Try
                Using c As New SqlConnection(Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString)
                    c.Open()
                    Dim cmd As New SqlCommand("INSERT INTO " & SafeName(SearchTable) & " (SearchString, SearchDate) VALUES (@S, GETDATE()); SELECT SCOPE_IDENTITY()", c)
                    cmd.Parameters.AddWithValue("@S", SearchString)
                    Dim o As Object = cmd.ExecuteScalar()
                    Return If(IsNumeric(o), CInt(o), 0)
                End Using
            Catch ex As Exception
                ErrMsg &= "Search error: " & ex.Message & "<br>"
                Return 0
            End Try
        End Function

        ''' <summary>
        ''' Finds the rows of SearchView whose searchable fields (those of SearchCat, limited to the numbers in Scope
        ''' separated by "|" when it is given) contain the words of SearchString, and records each row's Key1..Key3 in
        ''' ResultTable under SearchID with the share of words found as PercentMatch. When SecTable is given it is joined
        ''' with SecOn. Returns the number of hits.
        ''' </summary>
        Public Shared Function GenerateResult(ByVal SearchID As Integer, ByVal SearchString As String, ByVal ResultTable As String, ByVal SearchView As String,
                                              ByVal SearchCat As String, ByVal ModName As String, ByVal Key1 As String, ByVal Key2 As String, ByVal Key3 As String,
                                              ByVal SecTable As String, ByVal SecOn As String, ByVal FKey1 As String, ByVal FKey2 As String, ByVal FKey3 As String,
                                              ByVal TargetName As String, ByVal ConnStr As String, Optional ByRef ErrMsg As String = "",
                                              Optional ByVal Matching As MatchType = MatchType.Matches, Optional ByVal Scope As String = Nothing) As Integer
            Dim words() As String = Split(If(SearchString, ""), " ")
            If Len(SearchString) = 0 Then Return 0
            Try
                Using c As New SqlConnection(ConnStr)
                    c.Open()
                    ' the searchable fields
                    Dim fields As New List(Of String)
                    Dim scopes As New List(Of String)(Split(If(Scope, ""), "|"))
                    Dim fc As New SqlCommand("SELECT LookupKey, Description FROM tblMainLookup WHERE LookupCat=@Cat", c)
                    fc.Parameters.AddWithValue("@Cat", If(SearchCat, ""))
                    Using rd As SqlDataReader = fc.ExecuteReader()
                        While rd.Read()
                            Dim n As String = Split(CStr(rd(0)), "|")(0)
                            If (Len(Scope) = 0 OrElse scopes.Contains(n)) AndAlso Not rd.IsDBNull(1) Then fields.Add(SafeName(CStr(rd(1))))
                        End While
                    End Using
                    If fields.Count = 0 Then
                        ErrMsg &= "No fields to search in.<br>"
                        Return 0
                    End If

                    ' candidate rows: any field contains any word
                    Dim keyCols As New List(Of String)
                    For Each k As String In {Key1, Key2, Key3}
                        keyCols.Add(If(Len(k) > 0, "S." & SafeName(k), "NULL"))
                    Next
                    Dim fieldCols As New List(Of String)
                    Dim conds As New List(Of String)
                    Dim sel As New SqlCommand() With {.Connection = c}
                    For i As Integer = 0 To fields.Count - 1
                        fieldCols.Add("S." & fields(i) & " AS F" & i)
                    Next
                    For w As Integer = 0 To words.Length - 1
                        sel.Parameters.AddWithValue("@W" & w, "%" & words(w) & "%")
                        For Each f As String In fields
                            conds.Add("CAST(S." & f & " AS NVARCHAR(4000)) LIKE @W" & w)
                        Next
                    Next
                    sel.CommandText = "SELECT DISTINCT " & String.Join(", ", keyCols.Select(Function(k, i) k & " AS K" & (i + 1))) & ", " & String.Join(", ", fieldCols) &
                                      " FROM " & SafeName(SearchView) & " S" &
                                      If(Len(SecTable) > 0, " INNER JOIN " & SafeName(SecTable) & " ON " & SecOn, "") &
                                      " WHERE " & String.Join(" OR ", conds)
                    Dim dt As New DataTable
                    Using da As New SqlDataAdapter(sel)
                        da.Fill(dt)
                    End Using

                    ' score and record each distinct key
                    Dim seen As New HashSet(Of String)
                    Dim count As Integer = 0
                    For Each r As DataRow In dt.Rows
                        Dim key As String = r("K1").ToString() & "|" & r("K2").ToString() & "|" & r("K3").ToString()
                        If Not seen.Add(key) Then Continue For
                        Dim found As Integer = 0
                        For Each w As String In words
                            For i As Integer = 0 To fields.Count - 1
                                If r("F" & i).ToString().IndexOf(w, StringComparison.OrdinalIgnoreCase) >= 0 Then
                                    found += 1
                                    Exit For
                                End If
                            Next
                        Next
                        Dim ins As New SqlCommand("INSERT INTO " & SafeName(ResultTable) & " (SearchID, Key1, Key2, Key3, PercentMatch) VALUES (@ID, @K1, @K2, @K3, @Pct)", c)
                        ins.Parameters.AddWithValue("@ID", SearchID)
                        ins.Parameters.AddWithValue("@K1", r("K1"))
                        ins.Parameters.AddWithValue("@K2", r("K2"))
                        ins.Parameters.AddWithValue("@K3", r("K3"))
                        ins.Parameters.AddWithValue("@Pct", CInt(found * 100 \ words.Length))
                        ins.ExecuteNonQuery()
                        count += 1
                    Next
                    Return count
                End Using
            Catch ex As Exception
                ErrMsg &= "Search error: " & ex.Message & "<br>"
                Return 0
            End Try
        End Function

    End Class

End Namespace

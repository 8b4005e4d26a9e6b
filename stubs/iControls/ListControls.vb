' Stand-in for the maker's iControls library, written for draraVel to run here.
' List controls that fill themselves from a query: set ConnectionString (default: "BizSense" from
' web.config) and SQLString, then call Populate. The item text comes from DataTextField, else a
' column named "dtf", else the second column (the first when there is one); the value from
' DataValueField, else a column named "dvf", else the first column. A column named "Selected" that is
' non-zero selects the item (multi-select lists only).
' ConnectionString is kept for the request only, not in ViewState, so it never reaches the browser.
Imports System.Configuration
Imports System.Data.SqlClient

Namespace iControls

    Friend Module ListFill

        Friend Function AppConnStr() As String
            Return ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
        End Function

        Friend Sub Fill(ByVal Items As ListItemCollection, ByVal ConnStr As String, ByVal Sql As String, ByVal TextField As String, ByVal ValueField As String,
                        ByVal AddBlank As Boolean, ByVal BlankText As String, ByVal BlankValue As String, ByVal MultiSelect As Boolean)
            Items.Clear()
            If AddBlank Then Items.Add(New ListItem(If(BlankText, ""), If(BlankValue, "")))
            If Len(Sql) = 0 Then Exit Sub
            Using Conn As New SqlConnection(If(Len(ConnStr) > 0, ConnStr, AppConnStr())), Cmd As New SqlCommand(Sql, Conn)
                Conn.Open()
                Using Rdr As SqlDataReader = Cmd.ExecuteReader()
                    Dim TextCol As Integer = Column(Rdr, TextField, "dtf", If(Rdr.FieldCount > 1, 1, 0))
                    Dim ValueCol As Integer = Column(Rdr, ValueField, "dvf", 0)
                    Dim SelCol As Integer = If(MultiSelect, Column(Rdr, "Selected", "", -1), -1)
                    While Rdr.Read()
                        Dim Item As New ListItem(AsText(Rdr(TextCol)), AsText(Rdr(ValueCol)))
                        If SelCol >= 0 AndAlso Not TypeOf Rdr(SelCol) Is DBNull AndAlso Val(AsText(Rdr(SelCol))) <> 0 Then Item.Selected = True
                        Items.Add(Item)
                    End While
                End Using
            End Using
        End Sub

        Private Function Column(ByVal Rdr As SqlDataReader, ByVal Name As String, ByVal AltName As String, ByVal Def As Integer) As Integer
            For Each N As String In New String() {Name, AltName}
                If Len(N) > 0 Then
                    For i As Integer = 0 To Rdr.FieldCount - 1
                        If String.Equals(Rdr.GetName(i), N, StringComparison.OrdinalIgnoreCase) Then Return i
                    Next
                End If
            Next
            Return Def
        End Function

        Private Function AsText(ByVal V As Object) As String
            If V Is Nothing OrElse TypeOf V Is DBNull Then Return ""
            Return Convert.ToString(V)
        End Function

        Friend Function GetStr(ByVal VS As StateBag, ByVal Key As String) As String
            Return If(CStr(VS(Key)), "")
        End Function

    End Module

    Public Class iDropDownList
        Inherits DropDownList

        Private _ConnStr As String
        Public Property ConnectionString() As String
            Get
                Return If(_ConnStr, "")
            End Get
            Set(ByVal Value As String)
                _ConnStr = Value
            End Set
        End Property
        Public Property SQLString() As String
            Get
                Return GetStr(ViewState, "SQL")
            End Get
            Set(ByVal Value As String)
                ViewState("SQL") = Value
            End Set
        End Property

        ''' <summary>Runs SQLString and lists its rows, after a first item (BlankText, BlankValue) when AddBlank.</summary>
        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            ClearSelection()
            Fill(Items, ConnectionString, SQLString, DataTextField, DataValueField, AddBlank, BlankText, BlankValue, False)
        End Sub
    End Class

    Public Class iListBox
        Inherits ListBox

        Private _ConnStr As String
        Public Property ConnectionString() As String
            Get
                Return If(_ConnStr, "")
            End Get
            Set(ByVal Value As String)
                _ConnStr = Value
            End Set
        End Property
        Public Property SQLString() As String
            Get
                Return GetStr(ViewState, "SQL")
            End Get
            Set(ByVal Value As String)
                ViewState("SQL") = Value
            End Set
        End Property

        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            ClearSelection()
            Fill(Items, ConnectionString, SQLString, DataTextField, DataValueField, AddBlank, BlankText, BlankValue, SelectionMode = ListSelectionMode.Multiple)
        End Sub
    End Class

    Public Class iRadioButtonList
        Inherits RadioButtonList

        Private _ConnStr As String
        Public Property ConnectionString() As String
            Get
                Return If(_ConnStr, "")
            End Get
            Set(ByVal Value As String)
                _ConnStr = Value
            End Set
        End Property
        Public Property SQLString() As String
            Get
                Return GetStr(ViewState, "SQL")
            End Get
            Set(ByVal Value As String)
                ViewState("SQL") = Value
            End Set
        End Property

        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            ClearSelection()
            Fill(Items, ConnectionString, SQLString, DataTextField, DataValueField, AddBlank, BlankText, BlankValue, False)
        End Sub
    End Class

    Public Class iCheckBoxList
        Inherits CheckBoxList

        Private _ConnStr As String
        Public Property ConnectionString() As String
            Get
                Return If(_ConnStr, "")
            End Get
            Set(ByVal Value As String)
                _ConnStr = Value
            End Set
        End Property
        Public Property SQLString() As String
            Get
                Return GetStr(ViewState, "SQL")
            End Get
            Set(ByVal Value As String)
                ViewState("SQL") = Value
            End Set
        End Property

        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            Fill(Items, ConnectionString, SQLString, DataTextField, DataValueField, AddBlank, BlankText, BlankValue, True)
        End Sub

        ''' <summary>The values of the ticked items joined by Separator.</summary>
        Public Function SelectedValues(ByVal Separator As String) As String
            Return String.Join(Separator, (From Item As ListItem In Items Where Item.Selected Select Item.Value).ToArray())
        End Function

        ''' <summary>The indexes of the ticked items joined by Separator.</summary>
        Public Function SelectedIndexes(ByVal Separator As String) As String
            Dim Idx As New List(Of String)
            For i As Integer = 0 To Items.Count - 1
                If Items(i).Selected Then Idx.Add(CStr(i))
            Next
            Return String.Join(Separator, Idx)
        End Function

        Public ReadOnly Property SelectedCount() As Integer
            Get
                Return (From Item As ListItem In Items Where Item.Selected).Count()
            End Get
        End Property

        Public Sub SelectAll()
            For Each Item As ListItem In Items
                Item.Selected = True
            Next
        End Sub
    End Class

End Namespace

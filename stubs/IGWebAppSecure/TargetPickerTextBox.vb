' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' A text box holding a security target list: entries such as "*", "u{username}" or "c{username}"
' (see Main.GenerateRecipientQueryStringForLoginID), kept as one ";"-separated list without repeats.

Namespace IGWebAppSecure

    Public Class TargetPickerTextBox
        Inherits TextBox

        ''' <summary>The target list; typed entries may be separated by ";" or ",".</summary>
        Public Overrides Property Text() As String
            Get
                Return Normalise(MyBase.Text)
            End Get
            Set(ByVal Value As String)
                MyBase.Text = Normalise(Value)
            End Set
        End Property

        ''' <summary>Adds the entries of Targets that the list does not hold yet.</summary>
        Public Sub AppendTarget(ByVal Targets As String)
            Text = Text & ";" & Targets
        End Sub

        Private Shared Function Normalise(ByVal Targets As String) As String
            Dim Kept As New List(Of String)
            For Each Entry As String In Split(If(Targets, "").Replace(","c, ";"c), ";")
                Entry = Trim(Entry)
                If Len(Entry) > 0 AndAlso Not Kept.Contains(Entry, StringComparer.OrdinalIgnoreCase) Then Kept.Add(Entry)
            Next
            Return String.Join(";", Kept)
        End Function

    End Class

End Namespace

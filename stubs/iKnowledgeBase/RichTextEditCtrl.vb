' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' RichTextEditCtrl: a multi-line text editor whose text is a file of a knowledge-base nugget.

Namespace iKnowledgeBase

    Public Class RichTextEditCtrl
        Inherits TextBox

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
            Rows = 12
        End Sub

        Public Property InfoID() As Integer
            Get
                Return If(ViewState("InfoID") Is Nothing, -1, CInt(ViewState("InfoID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("InfoID") = value
            End Set
        End Property

        ''' <summary>Key of the nugget template (tblKBLookup NuggetTemplate) a new nugget is copied from.</summary>
        Public Property TemplateID() As String
            Get
                Return CStr(ViewState("TemplateID"))
            End Get
            Set(ByVal value As String)
                ViewState("TemplateID") = value
            End Set
        End Property

        ''' <summary>Name of the file last loaded or saved.</summary>
        Private Property CurrentFile() As String
            Get
                Return CStr(ViewState("CurrentFile"))
            End Get
            Set(ByVal value As String)
                ViewState("CurrentFile") = value
            End Set
        End Property

        ''' <summary>Creates the editor's nugget (a copy of the template when TemplateID names one); returns its InfoID or 0.</summary>
        Public Function NewNugget(Optional ByRef ErrMsg As String = "") As Integer
            Try
                Dim tmpl As Integer = TemplateInfoID(TemplateID)
                Dim id As Integer = If(tmpl > 0, CopyNugget(tmpl), CreateNugget("Notes", CurrentLoginID()))
                If id <= 0 Then
                    ErrMsg &= "The knowledge-base item could not be created.<br>"
                    Return 0
                End If
                InfoID = id
                CurrentFile = Nothing
                Text = ""
                Return id
            Catch ex As Exception
                ErrMsg &= "KB NewNugget error: " & ex.Message & "<br>"
                Return 0
            End Try
        End Function

        ''' <summary>Makes the editor work on an existing nugget.</summary>
        Public Function LoadNugget(ByVal NuggetID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                If ToInt(Scalar("SELECT COUNT(*) FROM tblKBNuggets WHERE InfoID=@InfoID", "@InfoID", NuggetID)) = 0 Then
                    ErrMsg &= "Knowledge-base item " & NuggetID & " not found.<br>"
                    Return False
                End If
                InfoID = NuggetID
                CurrentFile = Nothing
                Return True
            Catch ex As Exception
                ErrMsg &= "KB LoadNugget error: " & ex.Message & "<br>"
                Return False
            End Try
        End Function

        ''' <summary>Loads the nugget's file FileName into the editor (appended to the text when Append).</summary>
        Public Function LoadFile(ByVal FileName As String, Optional ByRef ErrMsg As String = "", Optional ByVal Append As Boolean = False) As Boolean
            Try
                Dim id As Integer = FindByName(InfoID, FileName)
                Dim s As String = If(id > 0, ReadText(id), Nothing)
                If s Is Nothing Then
                    ErrMsg &= "File " & FileName & " not found.<br>"
                    Return False
                End If
                Text = If(Append, Text & s, s)
                CurrentFile = FileName
                Return True
            Catch ex As Exception
                ErrMsg &= "KB LoadFile error: " & ex.Message & "<br>"
                Return False
            End Try
        End Function

        ''' <summary>Saves the editor's text as a new file FileName of the nugget.</summary>
        Public Function SaveFileAsNew(ByVal FileName As String, Optional ByRef ErrMsg As String = "") As Boolean
            Try
                If InfoID <= 0 Then
                    ErrMsg &= "No knowledge-base item to save into.<br>"
                    Return False
                End If
                If AddText(InfoID, FileName, Text, CurrentLoginID()) <= 0 Then Return False
                CurrentFile = FileName
                Return True
            Catch ex As Exception
                ErrMsg &= "KB SaveFileAsNew error: " & ex.Message & "<br>"
                Return False
            End Try
        End Function

        ''' <summary>Saves the editor's text over file FileName (the current file when Nothing); adds it when missing.</summary>
        Public Function SaveFileOverwrite(ByVal FileName As String, Optional ByRef ErrMsg As String = "") As Boolean
            If FileName Is Nothing Then FileName = CurrentFile
            If Len(FileName) = 0 OrElse InfoID <= 0 Then Return False
            Try
                Dim id As Integer = FindByName(InfoID, FileName)
                If id > 0 Then
                    If SaveText(InfoID, id, Text, CurrentLoginID()) <= 0 Then Return False
                Else
                    If AddText(InfoID, FileName, Text, CurrentLoginID()) <= 0 Then Return False
                End If
                CurrentFile = FileName
                Return True
            Catch ex As Exception
                ErrMsg &= "KB SaveFileOverwrite error: " & ex.Message & "<br>"
                Return False
            End Try
        End Function

        ''' <summary>Names of the nugget's files whose extension is in ExtFilter (comma separated; all when empty).</summary>
        Public Function GetAttachedFiles(Optional ByRef ErrMsg As String = "", Optional ByVal ExtFilter As String = "") As String()
            Dim dt As DataTable = Nothing
            KBAPI.GetNuggetFilesDT(InfoID, dt, False, ExtFilter, ErrMsg)
            Dim names As New List(Of String)
            If dt IsNot Nothing Then
                For Each r As DataRow In dt.Rows
                    names.Add(ToStr(r("FileName")))
                Next
            End If
            Return names.ToArray()
        End Function

    End Class

End Namespace

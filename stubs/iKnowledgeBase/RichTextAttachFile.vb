' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' RichTextAttachFile: a message editor saved as an HTML file of a knowledge-base nugget, with a file
' input to attach further files to the same nugget.
Imports System.IO
Imports System.Web.UI.HtmlControls

Namespace iKnowledgeBase

    Public Class RichTextAttachFile
        Inherits CompositeControl

        Private Const MessageFile As String = "Message.html"

        ''' <summary>Raised after the editor's text was saved (FileID and InfoID hold the file).</summary>
        Public Event OnFileSaved As EventHandler

        Private txtEditor As TextBox
        Private hfldf As HiddenField
        Private WithEvents btnSave As Button
        Private fileInput As HtmlInputFile
        Private WithEvents btnAttach As Button
        Private lblFiles As Label

        Public Property InfoID() As Integer
            Get
                Return If(ViewState("InfoID") Is Nothing, -1, CInt(ViewState("InfoID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("InfoID") = value
            End Set
        End Property

        ''' <summary>The message file (-1 when there is none).</summary>
        Public Property FileID() As Integer
            Get
                Return If(ViewState("FileID") Is Nothing, -1, CInt(ViewState("FileID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("FileID") = value
            End Set
        End Property

        ''' <summary>Key of the nugget template (tblKBLookup NuggetTemplate) a new message starts from.</summary>
        Public Property TemplateID() As String
            Get
                Return CStr(ViewState("TemplateID"))
            End Get
            Set(ByVal value As String)
                ViewState("TemplateID") = value
            End Set
        End Property

        Private Property LoadedKey() As String
            Get
                Return CStr(ViewState("LoadedKey"))
            End Get
            Set(ByVal value As String)
                ViewState("LoadedKey") = value
            End Set
        End Property

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            txtEditor = New TextBox With {.ID = "txt", .TextMode = TextBoxMode.MultiLine, .Rows = 15, .Columns = 80}
            hfldf = New HiddenField With {.ID = "hfldf"}
            btnSave = New Button With {.ID = "btnSave", .Text = "Save message", .CausesValidation = False}
            fileInput = New HtmlInputFile With {.ID = "file"}
            btnAttach = New Button With {.ID = "btnAttach", .Text = "Attach", .CausesValidation = False}
            lblFiles = New Label With {.ID = "lblFiles"}
            Controls.Add(txtEditor)
            Controls.Add(New LiteralControl("<br/>"))
            Controls.Add(btnSave)
            Controls.Add(hfldf)
            Controls.Add(New LiteralControl("<br/>"))
            Controls.Add(fileInput)
            Controls.Add(btnAttach)
            Controls.Add(lblFiles)
        End Sub

        ''' <summary>Makes sure the nugget exists (copied from the template when there is one).</summary>
        Private Function EnsureNugget() As Boolean
            If InfoID > 0 Then Return True
            Dim tmpl As Integer = TemplateInfoID(TemplateID)
            Dim id As Integer = If(tmpl > 0, CopyNugget(tmpl), CreateNugget("Message", CurrentLoginID()))
            If id <= 0 Then Return False
            InfoID = id
            Return True
        End Function

        ''' <summary>The first HTML file of a nugget, or 0.</summary>
        Private Shared Function FirstHtmlFile(ByVal NuggetID As Integer) As Integer
            If NuggetID <= 0 Then Return 0
            Dim dt As DataTable = Nothing
            KBAPI.GetNuggetFilesDT(NuggetID, dt, False, "html,htm")
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return 0
            Return ToInt(dt.Rows(0)("FileID"))
        End Function

        Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
            If Not EnsureNugget() Then Exit Sub
            Dim login As Object = CurrentLoginID()
            Dim id As Integer = FileID
            If id <= 0 Then id = FirstHtmlFile(InfoID)
            If id > 0 Then
                id = SaveText(InfoID, id, txtEditor.Text, login)
            Else
                id = AddText(InfoID, MessageFile, txtEditor.Text, login)
            End If
            If id <= 0 Then Exit Sub
            FileID = id
            LoadedKey = InfoID & "/" & id
            RaiseEvent OnFileSaved(Me, EventArgs.Empty)
        End Sub

        Private Sub btnAttach_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAttach.Click
            Dim pf As HttpPostedFile = fileInput.PostedFile
            If pf Is Nothing OrElse pf.ContentLength = 0 OrElse Len(pf.FileName) = 0 Then Exit Sub
            If Not EnsureNugget() Then Exit Sub
            AddFile(InfoID, Path.GetFileName(Replace(pf.FileName, "\", "/")), pf.InputStream, "", CurrentLoginID())
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            EnsureChildControls()
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
            ' Show the message file when the page pointed the editor at another file (or at a template to start from).
            Dim key As String = InfoID & "/" & FileID & "/" & TemplateID
            If FileID > 0 Then key = InfoID & "/" & FileID
            If key <> LoadedKey Then
                Dim src As Integer = FileID
                If src <= 0 AndAlso InfoID <= 0 Then src = FirstHtmlFile(TemplateInfoID(TemplateID))
                If src <= 0 AndAlso InfoID > 0 Then src = FirstHtmlFile(InfoID)
                If src > 0 Then txtEditor.Text = If(ReadText(src), "")
                LoadedKey = key
            End If
            hfldf.Value = CStr(FileID)
            txtEditor.Enabled = Enabled
            btnSave.Visible = Enabled
            fileInput.Visible = Enabled
            btnAttach.Visible = Enabled
            Dim names As New List(Of String)
            If InfoID > 0 Then
                Dim dt As DataTable = Nothing
                KBAPI.GetNuggetFilesDT(InfoID, dt)
                If dt IsNot Nothing Then
                    For Each r As DataRow In dt.Rows
                        If ToInt(r("FileID")) <> FileID Then names.Add(HttpUtility.HtmlEncode(ToStr(r("FileName"))))
                    Next
                End If
            End If
            lblFiles.Text = If(names.Count > 0, " Attached: " & String.Join(", ", names), "")
        End Sub

    End Class

End Namespace

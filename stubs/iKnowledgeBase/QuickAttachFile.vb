' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' QuickAttachFile: a file input with an Upload button that stores the posted file in a knowledge-base
' nugget (creating the nugget on the first upload), optionally showing a picture and the nugget's files.
Imports System.IO
Imports System.Web.UI.HtmlControls

Namespace iKnowledgeBase

    Public Class QuickAttachFile
        Inherits CompositeControl

        ''' <summary>What the user may do: the write levels allow upload and delete, the others only viewing; Deny shows no files.</summary>
        Public Enum AttAccess
            Deny = 0
            View = 1
            ViewOnly = 2
            [ReadOnly] = 3
            Browse = 4
            Edit = 10
            Write = 11
            ReadWrite = 12
            ReadWriteArchive = 13
            Manage = 14
            All = 15
        End Enum

        ''' <summary>Raised after a file was stored (SavedFileID holds it).</summary>
        Public Event OnFileUploaded As EventHandler
        ''' <summary>Raised when an upload created the nugget, so InfoID changed.</summary>
        Public Event OnInfoIDChange As EventHandler

        Private fileInput As HtmlInputFile
        Private WithEvents btnUpload As Button
        Private imgPicture As Image
        Private lblText As Label
        Private WithEvents rptFiles As Repeater

        Public Property InfoID() As Integer
            Get
                Return If(ViewState("InfoID") Is Nothing, -1, CInt(ViewState("InfoID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("InfoID") = value
            End Set
        End Property

        ''' <summary>FileID of the last stored file (-1 before any upload).</summary>
        Public Property SavedFileID() As Integer
            Get
                Return If(ViewState("SavedFileID") Is Nothing, -1, CInt(ViewState("SavedFileID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("SavedFileID") = value
            End Set
        End Property

        ''' <summary>When above 0, an upload replaces this file (which leaves the nugget) and keeps its name.</summary>
        Public Property AttachmentReplacesFileID() As Integer
            Get
                Return If(ViewState("ReplacesFileID") Is Nothing, -1, CInt(ViewState("ReplacesFileID")))
            End Get
            Set(ByVal value As Integer)
                ViewState("ReplacesFileID") = value
            End Set
        End Property

        Public Property AttachmentAccess() As AttAccess
            Get
                Return If(ViewState("Access") Is Nothing, AttAccess.All, CType(ViewState("Access"), AttAccess))
            End Get
            Set(ByVal value As AttAccess)
                ViewState("Access") = value
            End Set
        End Property

        ''' <summary>Picture shown above the upload (e.g. the current photo).</summary>
        Public Property ImageUrl() As String
            Get
                Return CStr(ViewState("ImageUrl"))
            End Get
            Set(ByVal value As String)
                ViewState("ImageUrl") = value
            End Set
        End Property

        ''' <summary>Caption shown beside the upload.</summary>
        Public Property Text() As String
            Get
                Return CStr(ViewState("Text"))
            End Get
            Set(ByVal value As String)
                ViewState("Text") = value
            End Set
        End Property

        ''' <summary>(Markup) Stores uploads under this name plus the uploaded extension, e.g. "Photo" → Photo.jpg.</summary>
        Public Property SaveAsName() As String
            Get
                Return CStr(ViewState("SaveAsName"))
            End Get
            Set(ByVal value As String)
                ViewState("SaveAsName") = value
            End Set
        End Property

        ''' <summary>(Markup) Lists the nugget's files with links (and delete buttons for the write levels).</summary>
        Public Property ShowFileList() As Boolean
            Get
                Return CBool(If(ViewState("ShowFileList"), False))
            End Get
            Set(ByVal value As Boolean)
                ViewState("ShowFileList") = value
            End Set
        End Property

        Private ReadOnly Property CanWrite() As Boolean
            Get
                Return AttachmentAccess >= AttAccess.Edit
            End Get
        End Property

        Protected Overrides Sub CreateChildControls()
            Controls.Clear()
            imgPicture = New Image With {.ID = "img"}
            lblText = New Label With {.ID = "lbl"}
            fileInput = New HtmlInputFile With {.ID = "file"}
            btnUpload = New Button With {.ID = "btnUpload", .Text = "Upload", .CausesValidation = False}
            rptFiles = New Repeater With {.ID = "rptFiles", .ItemTemplate = New FileItemTemplate()}
            Controls.Add(imgPicture)
            Controls.Add(lblText)
            Controls.Add(fileInput)
            Controls.Add(btnUpload)
            Controls.Add(rptFiles)
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            EnsureChildControls()
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
            imgPicture.ImageUrl = ImageUrl
            imgPicture.Visible = Len(ImageUrl) > 0
            lblText.Text = HttpUtility.HtmlEncode(Text)
            lblText.Visible = Len(Text) > 0
            fileInput.Visible = CanWrite AndAlso Enabled
            btnUpload.Visible = CanWrite AndAlso Enabled
            rptFiles.Visible = ShowFileList AndAlso InfoID > 0 AndAlso AttachmentAccess <> AttAccess.Deny
            If rptFiles.Visible Then
                Dim dt As DataTable = Nothing
                KBAPI.GetNuggetFilesDT(InfoID, dt)
                rptFiles.DataSource = dt
                rptFiles.DataBind()
            End If
        End Sub

        Private Sub btnUpload_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnUpload.Click
            If Not CanWrite Then Exit Sub
            Dim pf As HttpPostedFile = fileInput.PostedFile
            If pf Is Nothing OrElse pf.ContentLength = 0 OrElse Len(pf.FileName) = 0 Then Exit Sub
            Dim login As Object = CurrentLoginID()

            Dim NewNugget As Boolean = False
            If InfoID <= 0 Then
                Dim id As Integer = CreateNugget("Files", login)
                If id <= 0 Then Exit Sub
                InfoID = id
                NewNugget = True
            End If

            Dim name As String = Path.GetFileName(Replace(pf.FileName, "\", "/"))
            Dim details As String = ""
            Dim baseName As String = SaveAsName
            If AttachmentReplacesFileID > 0 Then
                Dim old As DataTable = Table("SELECT UF.FileName, NF.Details FROM tblKBUploadFiles UF LEFT OUTER JOIN tblKBNuggetFiles NF ON NF.FileID=UF.FileID AND NF.InfoID=@InfoID WHERE UF.FileID=@FileID",
                                             "@InfoID", InfoID, "@FileID", AttachmentReplacesFileID)
                If old.Rows.Count > 0 Then
                    baseName = Path.GetFileNameWithoutExtension(ToStr(old.Rows(0)("FileName")))
                    details = ToStr(old.Rows(0)("Details"))
                End If
            End If
            If Len(baseName) > 0 Then name = baseName & Path.GetExtension(name)

            Dim FileID As Integer = AddFile(InfoID, name, pf.InputStream, details, login)
            If FileID <= 0 Then Exit Sub
            If AttachmentReplacesFileID > 0 AndAlso AttachmentReplacesFileID <> FileID Then UnlinkFile(InfoID, AttachmentReplacesFileID, Nothing)
            SavedFileID = FileID

            If NewNugget Then RaiseEvent OnInfoIDChange(Me, EventArgs.Empty)
            RaiseEvent OnFileUploaded(Me, EventArgs.Empty)
        End Sub

        Private Sub rptFiles_ItemCommand(ByVal source As Object, ByVal e As RepeaterCommandEventArgs) Handles rptFiles.ItemCommand
            If e.CommandName = "DeleteFile" AndAlso CanWrite Then KBAPI.DelNuggetFile(InfoID, CInt(e.CommandArgument))
        End Sub

        ''' <summary>One listed file: a link that opens it, and a delete button.</summary>
        Private Class FileItemTemplate
            Implements ITemplate

            Public Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
                Dim lnk As New HyperLink With {.Target = "_blank"}
                Dim del As New LinkButton With {.ID = "del", .Text = "[x]", .CommandName = "DeleteFile", .CausesValidation = False}
                del.OnClientClick = "return confirm('Delete this file?');"
                AddHandler lnk.DataBinding, Sub(s As Object, ev As EventArgs)
                                                Dim item As RepeaterItem = CType(CType(s, Control).NamingContainer, RepeaterItem)
                                                Dim r As DataRowView = CType(item.DataItem, DataRowView)
                                                lnk.Text = HttpUtility.HtmlEncode(ToStr(r("FileName")))
                                                lnk.NavigateUrl = VirtualPathUtility.ToAbsolute("~/iKB/InfoNugget/ExtFunc/FileAccess.aspx") & "?FileID=" & ToInt(r("FileID"))
                                                del.CommandArgument = CStr(ToInt(r("FileID")))
                                                Dim qaf As QuickAttachFile = CType(item.NamingContainer.NamingContainer, QuickAttachFile)
                                                del.Visible = qaf.CanWrite
                                            End Sub
                container.Controls.Add(New LiteralControl("<div>"))
                container.Controls.Add(lnk)
                container.Controls.Add(New LiteralControl(" "))
                container.Controls.Add(del)
                container.Controls.Add(New LiteralControl("</div>"))
            End Sub
        End Class

    End Class

End Namespace

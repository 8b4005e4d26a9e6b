' Stand-in for the maker's iKnowledgeBase library, written for draraVel to run here.
' Serves stored knowledge-base files at the addresses the pages link to; a markup file at each address
' (<%@ Page Inherits="iKnowledgeBase.FileAccessPage" %>) or a web.config handler entry brings the request here:
'   iKB/InfoNugget/ExtFunc/FileAccess.aspx?FileID=n  or  ?iid=InfoID&fn=FileName
'   iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=n  (the stored thumbnail when there is one, else the file)
Imports System.IO

Namespace iKnowledgeBase

    Public Class FileAccessPage
        Inherits Page

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Serve(Context)
            Response.End()
        End Sub

        Private Shared Sub Serve(ByVal context As HttpContext)
            Dim q As System.Collections.Specialized.NameValueCollection = context.Request.QueryString ' keys match in any case
            Dim FileID As Integer = ToInt(q("FileID"))
            If FileID <= 0 AndAlso ToInt(q("iid")) > 0 AndAlso Len(ToStr(q("fn"))) > 0 Then FileID = FindByName(ToInt(q("iid")), ToStr(q("fn")))

            Dim dt As DataTable = If(FileID > 0, Table("SELECT FileName, FilePath FROM tblKBUploadFiles WHERE FileID=@FileID", "@FileID", FileID), Nothing)
            If dt Is Nothing OrElse dt.Rows.Count = 0 Then
                context.Response.StatusCode = 404
                context.Response.Write("File not found")
                Exit Sub
            End If
            Dim fp As String = ToStr(dt.Rows(0)("FilePath"))
            If context.Request.Path.IndexOf("Thumbnail", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso File.Exists(ThumbPath(fp)) Then fp = ThumbPath(fp)
            If Not File.Exists(fp) Then
                context.Response.StatusCode = 404
                context.Response.Write("File not found")
                Exit Sub
            End If
            Dim fn As String = ToStr(dt.Rows(0)("FileName"))
            context.Response.ContentType = MimeMapping.GetMimeMapping(fn)
            context.Response.AddHeader("Content-Disposition", "inline; filename=""" & Replace(fn, """", "") & """")
            context.Response.WriteFile(fp)
        End Sub

    End Class

End Namespace

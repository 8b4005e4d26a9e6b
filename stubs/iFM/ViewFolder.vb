' Stand-in for the maker's file-manager module (iFM), written for draraVel to run here.
' The page behind iFM/viewFolder.aspx?RootID=<root>&Path=<\folder\...>, which CtcEditFiles frames: it lists the
' files of that folder under App_Data/Files on this machine, and sends one back with &File=<name>.

Namespace iFM

    Public Class ViewFolder
        Inherits Page

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim Folder As String = IO.Path.Combine(Server.MapPath("~/App_Data/Files"),
                                                   (Request.QueryString("RootID") & Request.QueryString("Path")).Replace("\"c, "/"c).Trim("/"c))
            Dim Name As String = Request.QueryString("File")
            If Len(Name) > 0 Then
                Dim FilePath As String = IO.Path.Combine(Folder, IO.Path.GetFileName(Name))
                If IO.File.Exists(FilePath) Then
                    Response.ContentType = MimeMapping.GetMimeMapping(FilePath)
                    Response.AddHeader("Content-Disposition", "attachment; filename=" & IO.Path.GetFileName(FilePath))
                    Response.TransmitFile(FilePath)
                    Return
                End If
            End If
            writer.Write("<html><body><ul>")
            If IO.Directory.Exists(Folder) Then
                For Each F As String In IO.Directory.GetFiles(Folder).OrderBy(Function(x) x)
                    writer.Write("<li><a href=""" & HttpUtility.HtmlAttributeEncode(Request.RawUrl & "&File=" & HttpUtility.UrlEncode(IO.Path.GetFileName(F))) & """>" &
                                 HttpUtility.HtmlEncode(IO.Path.GetFileName(F)) & "</a></li>")
                Next
            End If
            writer.Write("</ul></body></html>")
        End Sub

    End Class

End Namespace

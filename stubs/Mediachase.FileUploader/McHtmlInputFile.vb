' Stand-in for Mediachase.FileUploader (McHtmlInputFile) written for draraVel to run here.
' A file input: the framework's HtmlInputFile, whose PostedFile the page saves.
Namespace Mediachase.FileUploader.Web.UI

    Public Class McHtmlInputFile
        Inherits System.Web.UI.HtmlControls.HtmlInputFile
    End Class

End Namespace

' Stand-in for the maker's iControls library, written for draraVel to run here.
' The skin of the pages: puts the skin folder ("~/styles/default", as a path from the site root) into
' Session("SkinPath") when the session has none, and links the skin's style.css.

Namespace iControls

    Public Class SkinResource
        Inherits Control

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            If Len(CStr(Page.Session("SkinPath"))) = 0 Then Page.Session("SkinPath") = VirtualPathUtility.ToAbsolute("~/styles/default")
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<link rel=""stylesheet"" type=""text/css"" href=""" & HttpUtility.HtmlAttributeEncode(CStr(Page.Session("SkinPath")) & "/style.css") & """ />")
        End Sub

    End Class

End Namespace

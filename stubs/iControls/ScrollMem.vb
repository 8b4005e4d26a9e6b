' Stand-in for the maker's iControls library, written for draraVel to run here.
' Keeps the window's scroll position across postbacks: the hidden field "<ClientID>_hidScrollTop"
' holds it; it is restored when the page has loaded, so page scripts may set the field first.

Namespace iControls

    Public Class ScrollMem
        Inherits Control

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim FieldID As String = ClientID & "_hidScrollTop"
            Dim Posted As String = If(Page.Request.Form(FieldID), "0")
            writer.Write("<input type=""hidden"" id=""" & FieldID & """ name=""" & FieldID & """ value=""" & HttpUtility.HtmlAttributeEncode(Posted) & """ />")
            writer.Write("<script type=""text/javascript"">(function(){var h=document.getElementById('" & FieldID & "');" &
                         "window.addEventListener('load',function(){window.scrollTo(0,parseInt(h.value,10)||0);" &
                         "window.addEventListener('scroll',function(){h.value=window.pageYOffset||document.documentElement.scrollTop;});});})();</script>")
        End Sub

    End Class

End Namespace

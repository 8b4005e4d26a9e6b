' Stand-in for the maker's iControls library, written for draraVel to run here.
' Keeps a scroll position across postbacks: the hidden field "<ClientID>_hidScrollTop" holds the
' scrollTop of the element ScrollElementID (the window when empty); it is restored when the page
' has loaded, so page scripts may set the field first.

Namespace iControls

    Public Class ScrollMem
        Inherits Control

        ''' <summary>Client id of the scrolling element; empty for the window.</summary>
        Public Property ScrollElementID() As String
            Get
                Return If(CStr(ViewState("ElementID")), "")
            End Get
            Set(ByVal Value As String)
                ViewState("ElementID") = Value
            End Set
        End Property

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim FieldID As String = ClientID & "_hidScrollTop"
            Dim Posted As String = If(Page.Request.Form(FieldID), "0")
            writer.Write("<input type=""hidden"" id=""" & FieldID & """ name=""" & FieldID & """ value=""" & HttpUtility.HtmlAttributeEncode(Posted) & """ />")
            writer.Write("<script type=""text/javascript"">(function(){var h=document.getElementById('" & FieldID & "');" &
                         "function el(){return " & If(Len(ScrollElementID) > 0, "document.getElementById('" & ScrollElementID & "')", "null") & ";}" &
                         "window.addEventListener('load',function(){var e=el(),v=parseInt(h.value,10)||0;" &
                         "if(e){e.scrollTop=v;e.addEventListener('scroll',function(){h.value=e.scrollTop;});}" &
                         "else{window.scrollTo(0,v);window.addEventListener('scroll',function(){h.value=window.pageYOffset||document.documentElement.scrollTop;});}});})();</script>")
        End Sub

    End Class

End Namespace

' CtcAddSearch: the "search or add person" box of commsMain. It shows the quick-add page (AddURL) in
' a frame; when that page finds likely duplicates it calls parent.showDuplicates(), which shows the
' duplicate check page (CheckDuplicateURL) in the frame, and parent.doCancel() returns to AddURL.
Public Class CtcAddSearch
    Inherits WebControl

    Public Sub New()
        MyBase.New(HtmlTextWriterTag.Div)
    End Sub

    ''' <summary>Page that takes the new person's details (BasicAddPerson.aspx).</summary>
    Public Property AddURL As String
        Get
            Return NZStr(ViewState("AddURL"), "")
        End Get
        Set(value As String)
            ViewState("AddURL") = value
        End Set
    End Property

    ''' <summary>Page that lists the duplicates of the person just entered (BasicDuplicateCheck.aspx).</summary>
    Public Property CheckDuplicateURL As String
        Get
            Return NZStr(ViewState("CheckDuplicateURL"), "")
        End Get
        Set(value As String)
            ViewState("CheckDuplicateURL") = value
        End Set
    End Property

    Protected Overrides Sub OnPreRender(e As EventArgs)
        MyBase.OnPreRender(e)
        Dim FrameID As String = HttpUtility.JavaScriptStringEncode(ClientID & "_frame")
        Page.ClientScript.RegisterClientScriptBlock(GetType(CtcAddSearch), ClientID,
            "function showDuplicates(){document.getElementById('" & FrameID & "').src='" & HttpUtility.JavaScriptStringEncode(ResolveUrl(CheckDuplicateURL)) & "';}" &
            "function doCancel(){document.getElementById('" & FrameID & "').src='" & HttpUtility.JavaScriptStringEncode(ResolveUrl(AddURL)) & "';}", True)
    End Sub

    Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
        writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID & "_frame")
        writer.AddAttribute(HtmlTextWriterAttribute.Src, ResolveUrl(AddURL))
        writer.AddAttribute("frameborder", "0")
        writer.AddStyleAttribute(HtmlTextWriterStyle.Width, "100%")
        writer.AddStyleAttribute(HtmlTextWriterStyle.Height, "400px")
        writer.RenderBeginTag(HtmlTextWriterTag.Iframe)
        writer.RenderEndTag()
    End Sub

End Class

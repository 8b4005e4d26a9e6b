' Stand-in for the maker's IGWebAppSecure library, written for draraVel to run here.
' Buttons that lead to URL. With Redirect on (the default): IsPopup opens URL in a popup window on
' the client (then posts back and raises Click only if AutoPostBack); otherwise the click posts back,
' raises Click and then redirects to URL (or, with AutoPostBack off, goes there on the client).
' With Redirect off they are plain buttons.

Namespace IGWebAppSecure

    Friend Module RedirectHelper

        Friend Function GetVal(Of T)(ByVal VS As StateBag, ByVal Key As String, ByVal Def As T) As T
            Dim V As Object = VS(Key)
            If V Is Nothing Then Return Def
            Return CType(V, T)
        End Function

        ''' <summary>The client script of a click, or "" when the click only posts back.</summary>
        Friend Function ClickScript(ByVal VS As StateBag) As String
            Dim URL As String = GetVal(VS, "URL", "")
            If Not GetVal(VS, "Redirect", True) OrElse Len(URL) = 0 Then Return ""
            Dim PostBack As Boolean = GetVal(VS, "AutoPostBack", True)
            If GetVal(VS, "IsPopup", False) Then
                Return Main.JSPopupWindowCall(URL, GetVal(VS, "WindowID", ""), GetVal(VS, "PWidth", 0), GetVal(VS, "PHeight", 0),
                                              GetVal(VS, "Resizable", True), GetVal(VS, "Scrollable", True), GetVal(VS, "Statusbar", False)) &
                       If(PostBack, "", "return false;")
            End If
            If PostBack Then Return ""
            Return "window.location.href='" & Db.ResolveAppUrl(URL) & "';return false;"
        End Function

        ''' <summary>After Click: the server-side redirect of a non-popup redirect button.</summary>
        Friend Sub AfterClick(ByVal Ctl As Control, ByVal VS As StateBag)
            Dim URL As String = GetVal(VS, "URL", "")
            If GetVal(VS, "Redirect", True) AndAlso Not GetVal(VS, "IsPopup", False) AndAlso Len(URL) > 0 Then
                Ctl.Page.Response.Redirect(Db.ResolveAppUrl(URL), True)
            End If
        End Sub

    End Module

    Public Class RedirectButton
        Inherits Button

        Public Property URL() As String
            Get
                Return GetVal(ViewState, "URL", "")
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Public Property Redirect() As Boolean
            Get
                Return GetVal(ViewState, "Redirect", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Redirect") = Value
            End Set
        End Property
        Public Property IsPopup() As Boolean
            Get
                Return GetVal(ViewState, "IsPopup", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("IsPopup") = Value
            End Set
        End Property
        Public Property AutoPostBack() As Boolean
            Get
                Return GetVal(ViewState, "AutoPostBack", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("AutoPostBack") = Value
            End Set
        End Property
        Public Property PWidth() As Integer
            Get
                Return GetVal(ViewState, "PWidth", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PWidth") = Value
            End Set
        End Property
        Public Property PHeight() As Integer
            Get
                Return GetVal(ViewState, "PHeight", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PHeight") = Value
            End Set
        End Property
        Public Property WindowID() As String
            Get
                Return GetVal(ViewState, "WindowID", "")
            End Get
            Set(ByVal Value As String)
                ViewState("WindowID") = Value
            End Set
        End Property
        Public Property Resizable() As Boolean
            Get
                Return GetVal(ViewState, "Resizable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Resizable") = Value
            End Set
        End Property
        Public Property Scrollable() As Boolean
            Get
                Return GetVal(ViewState, "Scrollable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Scrollable") = Value
            End Set
        End Property
        Public Property Statusbar() As Boolean
            Get
                Return GetVal(ViewState, "Statusbar", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Statusbar") = Value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            Dim Js As String = ClickScript(ViewState)
            If Len(Js) > 0 Then OnClientClick = Js & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            AfterClick(Me, ViewState)
        End Sub
    End Class

    Public Class RedirectLinkButton
        Inherits LinkButton

        Public Property URL() As String
            Get
                Return GetVal(ViewState, "URL", "")
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Public Property Redirect() As Boolean
            Get
                Return GetVal(ViewState, "Redirect", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Redirect") = Value
            End Set
        End Property
        Public Property IsPopup() As Boolean
            Get
                Return GetVal(ViewState, "IsPopup", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("IsPopup") = Value
            End Set
        End Property
        Public Property AutoPostBack() As Boolean
            Get
                Return GetVal(ViewState, "AutoPostBack", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("AutoPostBack") = Value
            End Set
        End Property
        Public Property PWidth() As Integer
            Get
                Return GetVal(ViewState, "PWidth", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PWidth") = Value
            End Set
        End Property
        Public Property PHeight() As Integer
            Get
                Return GetVal(ViewState, "PHeight", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PHeight") = Value
            End Set
        End Property
        Public Property WindowID() As String
            Get
                Return GetVal(ViewState, "WindowID", "")
            End Get
            Set(ByVal Value As String)
                ViewState("WindowID") = Value
            End Set
        End Property
        Public Property Resizable() As Boolean
            Get
                Return GetVal(ViewState, "Resizable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Resizable") = Value
            End Set
        End Property
        Public Property Scrollable() As Boolean
            Get
                Return GetVal(ViewState, "Scrollable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Scrollable") = Value
            End Set
        End Property
        Public Property Statusbar() As Boolean
            Get
                Return GetVal(ViewState, "Statusbar", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Statusbar") = Value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            Dim Js As String = ClickScript(ViewState)
            If Len(Js) > 0 AndAlso Enabled Then OnClientClick = Js & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub

        Protected Overrides Sub OnClick(ByVal e As EventArgs)
            MyBase.OnClick(e)
            AfterClick(Me, ViewState)
        End Sub
    End Class

    Public Class RedirectImageButton
        Inherits ImageButton

        Public Property URL() As String
            Get
                Return GetVal(ViewState, "URL", "")
            End Get
            Set(ByVal Value As String)
                ViewState("URL") = Value
            End Set
        End Property
        Public Property Redirect() As Boolean
            Get
                Return GetVal(ViewState, "Redirect", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Redirect") = Value
            End Set
        End Property
        Public Property IsPopup() As Boolean
            Get
                Return GetVal(ViewState, "IsPopup", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("IsPopup") = Value
            End Set
        End Property
        Public Property AutoPostBack() As Boolean
            Get
                Return GetVal(ViewState, "AutoPostBack", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("AutoPostBack") = Value
            End Set
        End Property
        Public Property PWidth() As Integer
            Get
                Return GetVal(ViewState, "PWidth", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PWidth") = Value
            End Set
        End Property
        Public Property PHeight() As Integer
            Get
                Return GetVal(ViewState, "PHeight", 0)
            End Get
            Set(ByVal Value As Integer)
                ViewState("PHeight") = Value
            End Set
        End Property
        Public Property WindowID() As String
            Get
                Return GetVal(ViewState, "WindowID", "")
            End Get
            Set(ByVal Value As String)
                ViewState("WindowID") = Value
            End Set
        End Property
        Public Property Resizable() As Boolean
            Get
                Return GetVal(ViewState, "Resizable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Resizable") = Value
            End Set
        End Property
        Public Property Scrollable() As Boolean
            Get
                Return GetVal(ViewState, "Scrollable", True)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Scrollable") = Value
            End Set
        End Property
        Public Property Statusbar() As Boolean
            Get
                Return GetVal(ViewState, "Statusbar", False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("Statusbar") = Value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            Dim Js As String = ClickScript(ViewState)
            If Len(Js) > 0 Then OnClientClick = Js & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub

        Protected Overrides Sub OnClick(ByVal e As ImageClickEventArgs)
            MyBase.OnClick(e)
            AfterClick(Me, ViewState)
        End Sub
    End Class

End Namespace

' Stand-in for the maker's iControls library, written for draraVel to run here.
' Buttons with client-side guards. ClientSideFuncCall: a script expression run on click; the control
' goes on (confirms, posts back) only when it returns true, so a function that posts back by itself
' returns something else. ConfirmationMessage: asked with confirm(); it is put into a single-quoted
' script string as given, so "\n" in it is a line break. The SingleClick buttons disable themselves
' once their form is really submitted, so a second click can't send it again.

Namespace iControls

    Friend Module ButtonScript

        Private Const SubmitHook As String =
            "function iSC_Mark(b){if(b.form){b.form.iSCBtn=b;}return true;}" &
            "document.addEventListener('submit',function(e){var f=e.target,b=f.iSCBtn;if(!b){return;}f.iSCBtn=null;" &
            "setTimeout(function(){if(!e.defaultPrevented){b.disabled=true;}},0);},false);"

        Friend Function Guard(ByVal ClientSideFuncCall As String, ByVal ConfirmationMessage As String) As String
            Dim Js As String = ""
            If Len(ClientSideFuncCall) > 0 Then Js &= "if((" & ClientSideFuncCall & ")!==true){return false;}"
            If Len(ConfirmationMessage) > 0 Then
                Js &= "if(!confirm('" & ConfirmationMessage.Replace("'", "\'").Replace(vbCr, "").Replace(vbLf, "\n") & "')){return false;}"
            End If
            Return Js
        End Function

        Friend Sub RegisterSingleClick(ByVal Ctl As Control)
            Ctl.Page.ClientScript.RegisterClientScriptBlock(GetType(ButtonScript), "iSC", SubmitHook, True)
        End Sub

    End Module

    Public Class SingleClickButton
        Inherits Button

        Public Property ClientSideFuncCall() As String
            Get
                Return GetStr(ViewState, "ClientFunc")
            End Get
            Set(ByVal Value As String)
                ViewState("ClientFunc") = Value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterSingleClick(Me)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            OnClientClick = Guard(ClientSideFuncCall, "") & "iSC_Mark(this);" & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub
    End Class

    Public Class SingleClickConfirmationButton
        Inherits Button

        Public Property ClientSideFuncCall() As String
            Get
                Return GetStr(ViewState, "ClientFunc")
            End Get
            Set(ByVal Value As String)
                ViewState("ClientFunc") = Value
            End Set
        End Property
        Public Property ConfirmationMessage() As String
            Get
                Return GetStr(ViewState, "Confirm")
            End Get
            Set(ByVal Value As String)
                ViewState("Confirm") = Value
            End Set
        End Property

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            RegisterSingleClick(Me)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            OnClientClick = Guard(ClientSideFuncCall, ConfirmationMessage) & "iSC_Mark(this);" & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub
    End Class

    Public Class ConfirmationLinkButton
        Inherits LinkButton

        Public Property ClientSideFuncCall() As String
            Get
                Return GetStr(ViewState, "ClientFunc")
            End Get
            Set(ByVal Value As String)
                ViewState("ClientFunc") = Value
            End Set
        End Property
        Public Property ConfirmationMessage() As String
            Get
                Return GetStr(ViewState, "Confirm")
            End Get
            Set(ByVal Value As String)
                ViewState("Confirm") = Value
            End Set
        End Property

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Dim Own As String = OnClientClick
            If Enabled Then OnClientClick = Guard(ClientSideFuncCall, ConfirmationMessage) & Own
            MyBase.AddAttributesToRender(writer)
            OnClientClick = Own
        End Sub
    End Class

End Namespace

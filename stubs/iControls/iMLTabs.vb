' Stand-in for the maker's iControls library, written for draraVel to run here.
' A tab strip: DataBind(table, selected key) takes rows with TabKey, TabName, Url, Disabled, Css, Js
' (as the tab tables tblMainTabs/tblCtcTabs hold them) and renders one link per tab, with
' AdditionalQueryString added to each URL. Links open in the frame named Target (when set), and the
' selected tab (else the first) is loaded there when the page opens. The tabs survive postbacks.

Namespace iControls

    Public Class iMLTabItem
        Public Key As String = ""
        Public Text As String = ""
        Public URL As String = ""
        Public Disabled As Boolean
        Public CssClass As String = ""
        Public Js As String = ""
    End Class

    Public Class iMLTabs
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        Public Property AdditionalQueryString() As String
            Get
                Return If(CStr(ViewState("AddQS")), "")
            End Get
            Set(ByVal Value As String)
                ViewState("AddQS") = Value
            End Set
        End Property

        ''' <summary>Name of the frame the tabs open in; empty opens them in the page itself.</summary>
        Public Property Target() As String
            Get
                Return If(CStr(ViewState("Target")), "")
            End Get
            Set(ByVal Value As String)
                ViewState("Target") = Value
            End Set
        End Property

        ''' <summary>The tabs, kept in view state as string arrays (key, text, url, disabled, css, js).</summary>
        Private Property Tabs() As iMLTabItem()
            Get
                Dim Saved = TryCast(ViewState("Tabs"), ArrayList)
                If Saved Is Nothing Then Return New iMLTabItem() {}
                Return (From F As String() In Saved Select New iMLTabItem With {.Key = F(0), .Text = F(1), .URL = F(2), .Disabled = (F(3) = "1"), .CssClass = F(4), .Js = F(5)}).ToArray()
            End Get
            Set(ByVal Value As iMLTabItem())
                Dim Saved As New ArrayList()
                For Each T As iMLTabItem In Value
                    Saved.Add(New String() {T.Key, T.Text, T.URL, If(T.Disabled, "1", "0"), T.CssClass, T.Js})
                Next
                ViewState("Tabs") = Saved
            End Set
        End Property

        Private Property SelectedKey() As String
            Get
                Return If(CStr(ViewState("SelKey")), "")
            End Get
            Set(ByVal Value As String)
                ViewState("SelKey") = Value
            End Set
        End Property

        Public Overloads Sub DataBind(ByVal Tbl As DataTable, ByVal SelectedTabKey As String)
            Dim List As New List(Of iMLTabItem)
            For Each Row As DataRow In Tbl.Rows
                Dim Item As New iMLTabItem()
                Item.Key = Field(Row, "TabKey")
                Item.Text = Field(Row, "TabName")
                Item.URL = Field(Row, "Url")
                Item.Disabled = (Val(Field(Row, "Disabled")) <> 0 OrElse String.Equals(Field(Row, "Disabled"), "True", StringComparison.OrdinalIgnoreCase))
                Item.CssClass = Field(Row, "Css")
                Item.Js = Field(Row, "Js")
                List.Add(Item)
            Next
            Tabs = List.ToArray()
            SelectedKey = If(SelectedTabKey, "")
            MyBase.DataBind()
        End Sub

        Private Shared Function Field(ByVal Row As DataRow, ByVal Name As String) As String
            If Not Row.Table.Columns.Contains(Name) OrElse TypeOf Row(Name) Is DBNull Then Return ""
            Return CStr(Row(Name))
        End Function

        Private Function TabUrl(ByVal Item As iMLTabItem) As String
            Dim URL As String = Item.URL
            If URL.StartsWith("~") Then URL = ResolveUrl(URL)
            If Len(AdditionalQueryString) > 0 Then URL &= If(URL.Contains("?"), "&", "?") & AdditionalQueryString
            Return URL
        End Function

        ''' <summary>Script that loads UrlExpr into the frame Target (found by id or by name).</summary>
        Private Function FrameScript(ByVal UrlExpr As String) As String
            Dim T As String = HttpUtility.JavaScriptStringEncode(Target)
            Return "var f=document.getElementById('" & T & "')||document.getElementsByName('" & T & "')[0];if(f&&f.tagName=='IFRAME'){f.src=" & UrlExpr & ";}else{window.open(" & UrlExpr & ",'" & T & "');}"
        End Function

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim Items() As iMLTabItem = Tabs
            Dim Sel As iMLTabItem = Items.FirstOrDefault(Function(t) t.Key = SelectedKey AndAlso Not t.Disabled)
            If Sel Is Nothing Then Sel = Items.FirstOrDefault(Function(t) Not t.Disabled)
            writer.Write("<ul class=""iMLTabs"">")
            For Each Item As iMLTabItem In Items
                Dim Css As String = Trim(Item.CssClass & If(Item Is Sel, " selected", ""))
                writer.Write("<li" & If(Len(Css) > 0, " class=""" & HttpUtility.HtmlAttributeEncode(Css) & """", "") & ">")
                If Item.Disabled Then
                    writer.Write("<span>" & HttpUtility.HtmlEncode(Item.Text) & "</span>")
                Else
                    writer.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(TabUrl(Item)) & """" &
                                 If(Len(Target) > 0, " target=""" & HttpUtility.HtmlAttributeEncode(Target) & """", "") &
                                 " onclick=""var l=this.parentNode.parentNode.getElementsByTagName('li');for(var i=0;i<l.length;i++){l[i].className=l[i].className.replace(/\s*selected/,'');}this.parentNode.className+=' selected';" &
                                 HttpUtility.HtmlAttributeEncode(Item.Js) & If(Len(Target) > 0, ";" & HttpUtility.HtmlAttributeEncode(FrameScript("this.href")) & "return false;", "") &
                                 """>" & HttpUtility.HtmlEncode(Item.Text) & "</a>")
                End If
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
            If Sel IsNot Nothing AndAlso Len(Target) > 0 Then
                Dim T As String = HttpUtility.JavaScriptStringEncode(Target)
                writer.Write("<script type=""text/javascript"">document.addEventListener('DOMContentLoaded',function(){var f=document.getElementById('" & T & "')||document.getElementsByName('" & T & "')[0];" &
                             "if(f&&f.tagName=='IFRAME'){f.src='" & HttpUtility.JavaScriptStringEncode(TabUrl(Sel)) & "';}});</script>")
            End If
        End Sub

    End Class

End Namespace

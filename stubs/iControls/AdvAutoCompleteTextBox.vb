' Stand-in for the maker's iControls library, written for draraVel to run here.
' A text box that suggests rows as the user types. The host sets the query parts (connStr, strKeyField,
' strDisplay, strFrom, strWhere, strOrderBy, strDirectAssignFrom) on every request; the browser asks
' through an ASP.NET client callback and gets up to ResultReturn rows of
'   SELECT DISTINCT TOP n <strKeyField>, <strDisplay> FROM <strFrom> WHERE (<strWhere>) AND <strDisplay> LIKE @q
' Choosing a row puts its display text in the box and its key in a hidden field (KeyField); a changed
' key raises Change on the postback (posted at once when AutoPostBack). Setting KeyField in code shows
' that row's display text (looked up in strDirectAssignFrom). The client object is named JsID and has
' GetValue(), AddNewBtn, ViewBtn and MatchType; AppendScript is run once the page has loaded.
Imports System.Collections.Specialized
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Namespace iControls

    Public Class AdvAutoCompleteTextBox
        Inherits TextBox
        Implements ICallbackEventHandler

        ''' <summary>How typed text matches the display text.</summary>
        Public Enum Matching
            StartsWith = 0
            Contains = 1
        End Enum

        ''' <summary>Where AdditionalRowDisplay is shown in the list.</summary>
        Public Enum Position
            Bottom_Left = 0
        End Enum

        Public Delegate Sub ChangeEventHandler(ByVal Sender As Object, ByVal E As EventArgs)
        Public Event Change As ChangeEventHandler

        ' Query parts and look, set by the host on every request.
        Public connStr As String = ""
        Public strKeyField As String = ""
        Public strDisplay As String = ""
        Public strFrom As String = ""
        Public strWhere As String = ""
        Public strOrderBy As String = ""
        Public strDirectAssignFrom As String = ""
        Public Match As Matching = Matching.StartsWith
        Public ResultReturn As Integer = 10
        Public Property NoSelectionCssClass As String = ""
        Public Property ItemSelectedCssClass As String = ""
        Public Property ListItemCssClass As String = ""
        Public Property ListItemHoverCssClass As String = ""
        Public AdditionalRowDisplay As String = ""
        Public AdditionalRowPosition As Position = Position.Bottom_Left
        Public ScriptPath As String = ""
        Public AppendScript As String = ""

        Private KeyAssigned As Boolean
        Private KeyPosted As Boolean
        Private CallbackText As String = ""
        Private PostBackJs As String = ""
        Private CallbackJs As String = ""

        ''' <summary>Posts back as soon as a row is chosen (the text box itself never posts back on typing).</summary>
        Public Shadows Property AutoPostBack() As Boolean
            Get
                Return If(ViewState("ACPostBack"), False)
            End Get
            Set(ByVal Value As Boolean)
                ViewState("ACPostBack") = Value
            End Set
        End Property

        ''' <summary>Key of the chosen row ("" when none).</summary>
        Public Property KeyField() As String
            Get
                Return If(CStr(ViewState("Key")), "")
            End Get
            Set(ByVal Value As String)
                ViewState("Key") = Value
                KeyAssigned = True
            End Set
        End Property

        Public ReadOnly Property Actb_ClientID() As String
            Get
                Return ClientID
            End Get
        End Property
        Public ReadOnly Property hfld_ClientID() As String
            Get
                Return ClientID & "_hfld"
            End Get
        End Property
        ''' <summary>A hidden button; clicking it (e.g. from a picker popup) posts the choice back.</summary>
        Public ReadOnly Property PBbtn_ClientID() As String
            Get
                Return ClientID & "_pb"
            End Get
        End Property
        Public ReadOnly Property JsID() As String
            Get
                Return "actb_" & ClientID
            End Get
        End Property

        Private ReadOnly Property KeyPostName() As String
            Get
                Return UniqueID & "$hfld"
            End Get
        End Property

        Protected Overrides Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean
            If Page.IsCallback Then Return False ' a suggestion request changes nothing
            MyBase.LoadPostData(postDataKey, postCollection)
            Dim Posted As String = postCollection(KeyPostName)
            If Posted IsNot Nothing AndAlso Posted <> KeyField Then
                ViewState("Key") = Posted
                KeyPosted = True
            End If
            Return KeyPosted
        End Function

        Protected Overrides Sub RaisePostDataChangedEvent()
            RaiseEvent Change(Me, EventArgs.Empty)
        End Sub

        Private Function Conn() As SqlConnection
            Return New SqlConnection(If(Len(connStr) > 0, connStr, ListFill.AppConnStr()))
        End Function

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            ' A key set in code shows that row's display text; no key clears the text.
            If KeyAssigned Then
                If Len(KeyField) = 0 OrElse KeyField = "-1" Then
                    Text = ""
                ElseIf Len(strDirectAssignFrom) > 0 AndAlso Len(strDisplay) > 0 AndAlso Len(strKeyField) > 0 Then
                    Using C As SqlConnection = Conn(), Cmd As New SqlCommand("SELECT TOP 1 " & strDisplay & " FROM " & strDirectAssignFrom & " WHERE " & strKeyField & " = @k", C)
                        Cmd.Parameters.AddWithValue("@k", KeyField)
                        C.Open()
                        Dim D As Object = Cmd.ExecuteScalar()
                        If D IsNot Nothing AndAlso Not TypeOf D Is DBNull Then Text = CStr(D)
                    End Using
                End If
            End If
            Dim CS As ClientScriptManager = Page.ClientScript
            CS.RegisterClientScriptBlock(GetType(AdvAutoCompleteTextBox), "iACTB", ClientCode, True)
            If Len(ScriptPath) > 0 AndAlso IO.File.Exists(Page.Server.MapPath(ScriptPath)) Then
                CS.RegisterClientScriptInclude(GetType(AdvAutoCompleteTextBox), ScriptPath, ResolveUrl(ScriptPath))
            End If
            PostBackJs = CS.GetPostBackEventReference(Me, "")
            CallbackJs = CS.GetCallbackEventReference(Me, "a", "iACTB_Result", "s", "iACTB_Error", True)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute("autocomplete", "off")
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            MyBase.Render(writer)
            writer.Write("<input type=""hidden"" id=""" & hfld_ClientID & """ name=""" & KeyPostName & """ value=""" & HttpUtility.HtmlAttributeEncode(KeyField) & """ />")
            writer.Write("<input type=""button"" id=""" & PBbtn_ClientID & """ style=""display:none"" onclick=""" &
                         HttpUtility.HtmlAttributeEncode(PostBackJs) & """ />")
            Dim Cfg As New Dictionary(Of String, Object) From {
                {"tb", ClientID}, {"hf", hfld_ClientID}, {"pb", PBbtn_ClientID}, {"apb", AutoPostBack}, {"m", CInt(Match)},
                {"add", AdditionalRowDisplay}, {"cNo", NoSelectionCssClass}, {"cSel", ItemSelectedCssClass},
                {"cItem", ListItemCssClass}, {"cHover", ListItemHoverCssClass}}
            writer.Write("<script type=""text/javascript"">var " & JsID & "=new iACTB(" & New JavaScriptSerializer().Serialize(Cfg) &
                         ",function(a,s){" & CallbackJs & ";});" &
                         "iACTB_Ready(function(){" & AppendScript & "});</script>")
        End Sub

        Private Sub RaiseCallbackEvent(ByVal eventArgument As String) Implements ICallbackEventHandler.RaiseCallbackEvent
            CallbackText = If(eventArgument, "")
        End Sub

        ''' <summary>The callback answer: a JSON array of [key, display] rows matching "matchtype|typed text".</summary>
        Private Function GetCallbackResult() As String Implements ICallbackEventHandler.GetCallbackResult
            Dim Bar As Integer = CallbackText.IndexOf("|"c)
            Dim How As Matching = Match
            If Bar > 0 AndAlso Val(CallbackText.Substring(0, Bar)) = Matching.Contains Then How = Matching.Contains
            Dim Typed As String = CallbackText.Substring(Bar + 1)
            Dim Rows As New List(Of String())
            Dim Order As String = If(Len(strOrderBy) > 0, strOrderBy, "D")
            If Not Order.TrimStart().StartsWith("ORDER BY", StringComparison.OrdinalIgnoreCase) Then Order = "ORDER BY " & Order
            Dim Sql As String = "SELECT DISTINCT TOP " & Math.Max(ResultReturn, 1) & " " & strKeyField & " AS K, " & strDisplay & " AS D FROM " & strFrom &
                                " WHERE " & If(Len(Trim(strWhere)) > 0, "(" & strWhere & ") AND ", "") & "(" & strDisplay & ") LIKE @q " & Order
            Using C As SqlConnection = Conn(), Cmd As New SqlCommand(Sql, C)
                Cmd.Parameters.AddWithValue("@q", If(How = Matching.Contains, "%", "") & Typed & "%")
                C.Open()
                Using Rdr As SqlDataReader = Cmd.ExecuteReader()
                    While Rdr.Read()
                        Dim K As String = Convert.ToString(Rdr(0))
                        If Not Rows.Exists(Function(R) R(0) = K) Then Rows.Add(New String() {K, Convert.ToString(Rdr(1))})
                    End While
                End Using
            End Using
            Return New JavaScriptSerializer().Serialize(Rows)
        End Function

        Private Const ClientCode As String =
"function iACTB_Ready(f){if(document.readyState=='loading'){document.addEventListener('DOMContentLoaded',f);}else{f();}}" & vbLf &
"function iACTB_Result(r,s){s.show(JSON.parse(r));}" & vbLf &
"function iACTB_Error(m,s){s.hide();}" & vbLf &
"function iACTB(o,cb){var s=this;s.o=o;s.cb=cb;s.MatchType=o.m;s.AddNewBtn=null;s.ViewBtn=null;s.rows=[];s.sel=-1;s.timer=null;s.box=null;" &
"iACTB_Ready(function(){s.tb=document.getElementById(o.tb);s.hf=document.getElementById(o.hf);" &
"s.tb.addEventListener('input',function(){s.hf.value='';s.showView();clearTimeout(s.timer);s.timer=setTimeout(function(){s.query();},250);});" &
"s.tb.addEventListener('keydown',function(e){var n=s.rows.length;if(!s.box||s.box.style.display=='none'){return;}" &
"if(e.keyCode==40){s.mark(Math.min(s.sel+1,n-1));e.preventDefault();}else if(e.keyCode==38){s.mark(Math.max(s.sel-1,0));e.preventDefault();}" &
"else if(e.keyCode==13){if(s.sel>=0){s.pick(s.sel);}e.preventDefault();}else if(e.keyCode==27){s.hide();}});" &
"s.tb.addEventListener('blur',function(){setTimeout(function(){s.hide();},200);});s.showView();});}" & vbLf &
"iACTB.prototype.GetValue=function(){return this.hf?this.hf.value:document.getElementById(this.o.hf).value;};" & vbLf &
"iACTB.prototype.showView=function(){if(this.ViewBtn){this.ViewBtn.style.display=(parseInt(this.GetValue(),10)>0)?'':'none';}};" & vbLf &
"iACTB.prototype.query=function(){var t=this.tb.value;if(t.length<1){this.hide();return;}this.cb(this.MatchType+'|'+t,this);};" & vbLf &
"iACTB.prototype.hide=function(){if(this.box){this.box.style.display='none';}this.sel=-1;};" & vbLf &
"iACTB.prototype.item=function(html,css,click){var s=this,d=document.createElement('div');d.innerHTML=html;d.style.cursor='pointer';d.style.padding='1px 3px';if(css){d.className=css;}" &
"if(click){d.addEventListener('mousedown',function(e){e.preventDefault();click();});}s.box.appendChild(d);return d;};" & vbLf &
"iACTB.prototype.show=function(rows){var s=this,o=s.o;s.rows=rows;s.sel=-1;if(!s.box){s.box=document.createElement('div');s.box.style.position='absolute';s.box.style.zIndex=1000;" &
"s.box.style.background='#fff';s.box.style.border='1px solid #888';s.tb.parentNode.insertBefore(s.box,s.tb.nextSibling);}" &
"s.box.innerHTML='';s.box.style.left=s.tb.offsetLeft+'px';s.box.style.top=(s.tb.offsetTop+s.tb.offsetHeight)+'px';s.box.style.minWidth=s.tb.offsetWidth+'px';" &
"if(rows.length==0){s.item('No match',o.cNo,null);}" &
"rows.forEach(function(r,i){var t=document.createElement('span');t.textContent=r[1];var d=s.item(t.innerHTML,o.cItem,function(){s.pick(i);});" &
"d.addEventListener('mouseover',function(){s.mark(i);});});" &
"if(o.add){s.item(o.add,o.cItem,function(){s.hide();if(s.AddNewBtn){s.AddNewBtn.click();}});}s.box.style.display='';};" & vbLf &
"iACTB.prototype.mark=function(i){var s=this,o=s.o,c=s.box.childNodes;for(var j=0;j<s.rows.length;j++){c[j].className=(j==i)?(o.cHover||o.cSel):o.cItem;" &
"c[j].style.background=(j==i&&!o.cHover&&!o.cSel)?'#ddf':'';}s.sel=i;};" & vbLf &
"iACTB.prototype.pick=function(i){var s=this,r=s.rows[i];s.tb.value=r[1];s.hf.value=r[0];s.hide();s.showView();if(s.o.apb){document.getElementById(s.o.pb).click();}};"

    End Class

End Namespace

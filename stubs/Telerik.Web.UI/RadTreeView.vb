' Stand-in for the classic Telerik.WebControls RadTreeView written for draraVel to run here.
' The tree renders its nodes as nested lists, keeps them in ViewState, posts the selected and
' expanded nodes back in two hidden fields, and raises NodeDrop when a node is dragged onto
' another (the browser posts "drop|<source path>|<target path>" through __doPostBack).
' A node's path is its index list from the root, e.g. "0_3_1", so a group shown twice stays two nodes.
Imports System.Collections.Specialized

Namespace Telerik.WebControls

    ''' <summary>What holds nodes: the tree itself or a node.</summary>
    Public Interface IRadTreeNodeContainer
        ReadOnly Property Nodes As RadTreeNodeCollection
    End Interface

    Public Class RadTreeNodeCollection
        Inherits System.Collections.ObjectModel.Collection(Of RadTreeNode)

        Private ReadOnly _owner As IRadTreeNodeContainer

        Friend Sub New(owner As IRadTreeNodeContainer)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As RadTreeNode)
            item.OwnerContainer = _owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).OwnerContainer = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each n As RadTreeNode In Me
                n.OwnerContainer = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    Public Class RadTreeNode
        Implements IRadTreeNodeContainer

        Friend OwnerContainer As IRadTreeNodeContainer
        Friend Selected As Boolean
        Private ReadOnly _nodes As RadTreeNodeCollection

        Public Sub New(text As String, value As String)
            Me.Text = text
            Me.Value = value
            _nodes = New RadTreeNodeCollection(Me)
        End Sub

        Public Property Text As String
        Public Property Value As String
        Public Property Category As String
        Public Property Expanded As Boolean
        Public Property DragEnabled As Boolean
        Public Property DropEnabled As Boolean

        Public ReadOnly Property Nodes As RadTreeNodeCollection Implements IRadTreeNodeContainer.Nodes
            Get
                Return _nodes
            End Get
        End Property

        ''' <summary>The tree or node that holds this node.</summary>
        Public ReadOnly Property Owner As IRadTreeNodeContainer
            Get
                Return OwnerContainer
            End Get
        End Property

        ''' <summary>The parent node, or Nothing for a root node.</summary>
        Public ReadOnly Property Parent As RadTreeNode
            Get
                Return TryCast(OwnerContainer, RadTreeNode)
            End Get
        End Property

        Public ReadOnly Property TreeView As RadTreeView
            Get
                Dim o As IRadTreeNodeContainer = OwnerContainer
                While TypeOf o Is RadTreeNode
                    o = DirectCast(o, RadTreeNode).OwnerContainer
                End While
                Return TryCast(o, RadTreeView)
            End Get
        End Property
    End Class

    Public Class RadTreeNodeEventArgs
        Inherits EventArgs

        Private ReadOnly _source As RadTreeNode
        Private ReadOnly _dest As RadTreeNode

        Friend Sub New(source As RadTreeNode, dest As RadTreeNode)
            _source = source
            _dest = dest
        End Sub

        Public ReadOnly Property SourceDragNode As RadTreeNode
            Get
                Return _source
            End Get
        End Property

        Public ReadOnly Property DestDragNode As RadTreeNode
            Get
                Return _dest
            End Get
        End Property
    End Class

    Public Class RadTreeView
        Inherits WebControl
        Implements IRadTreeNodeContainer, IPostBackDataHandler, IPostBackEventHandler

        Private ReadOnly _nodes As RadTreeNodeCollection

        Public Event NodeDrop(sender As Object, e As RadTreeNodeEventArgs)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
            _nodes = New RadTreeNodeCollection(Me)
        End Sub

        Public ReadOnly Property Nodes As RadTreeNodeCollection Implements IRadTreeNodeContainer.Nodes
            Get
                Return _nodes
            End Get
        End Property

        ''' <summary>Whether nodes can be dragged onto other nodes.</summary>
        Public Property DragAndDrop As Boolean
            Get
                Return CBool(If(ViewState("DragAndDrop"), False))
            End Get
            Set(value As Boolean)
                ViewState("DragAndDrop") = value
            End Set
        End Property

        ''' <summary>Name of a page script function called with the client node after a click.</summary>
        Public Property AfterClientClick As String
            Get
                Return CStr(If(ViewState("AfterClientClick"), ""))
            End Get
            Set(value As String)
                ViewState("AfterClientClick") = value
            End Set
        End Property

        ''' <summary>Name of a page script function called with the client node after it opens or closes.</summary>
        Public Property AfterClientToggle As String
            Get
                Return CStr(If(ViewState("AfterClientToggle"), ""))
            End Get
            Set(value As String)
                ViewState("AfterClientToggle") = value
            End Set
        End Property

        Public ReadOnly Property SelectedNodes As List(Of RadTreeNode)
            Get
                Dim result As New List(Of RadTreeNode)
                For Each n As RadTreeNode In AllNodes()
                    If n.Selected Then result.Add(n)
                Next
                Return result
            End Get
        End Property

        Public Function FindNodeByValue(value As String) As RadTreeNode
            For Each n As RadTreeNode In AllNodes()
                If n.Value = value Then Return n
            Next
            Return Nothing
        End Function

        ''' <summary>Every node, depth first, with its path.</summary>
        Private Function AllNodes() As List(Of RadTreeNode)
            Dim list As New List(Of RadTreeNode)
            AddNodes(_nodes, list)
            Return list
        End Function

        Private Shared Sub AddNodes(nodes As RadTreeNodeCollection, list As List(Of RadTreeNode))
            For Each n As RadTreeNode In nodes
                list.Add(n)
                AddNodes(n.Nodes, list)
            Next
        End Sub

        Private Shared Function PathOf(n As RadTreeNode) As String
            Dim parts As New List(Of String)
            While n IsNot Nothing
                parts.Insert(0, n.Owner.Nodes.IndexOf(n).ToString())
                n = n.Parent
            End While
            Return String.Join("_", parts)
        End Function

        Private Function NodeAt(path As String) As RadTreeNode
            Dim container As IRadTreeNodeContainer = Me
            Dim n As RadTreeNode = Nothing
            For Each part As String In path.Split("_"c)
                Dim i As Integer
                If Not Integer.TryParse(part, i) OrElse i < 0 OrElse i >= container.Nodes.Count Then Return Nothing
                n = container.Nodes(i)
                container = n
            Next
            Return n
        End Function

#Region "State"

        Protected Overrides Function SaveViewState() As Object
            Return New Pair(MyBase.SaveViewState(), SaveNodes(_nodes))
        End Function

        Protected Overrides Sub LoadViewState(savedState As Object)
            Dim p As Pair = TryCast(savedState, Pair)
            If p Is Nothing Then
                MyBase.LoadViewState(savedState)
                Return
            End If
            MyBase.LoadViewState(p.First)
            _nodes.Clear()
            LoadNodes(_nodes, TryCast(p.Second, Object()))
        End Sub

        Private Shared Function SaveNodes(nodes As RadTreeNodeCollection) As Object()
            Dim result(nodes.Count - 1) As Object
            For i As Integer = 0 To nodes.Count - 1
                Dim n As RadTreeNode = nodes(i)
                result(i) = New Object() {n.Text, n.Value, n.Category, n.Expanded, n.DragEnabled, n.DropEnabled, n.Selected, SaveNodes(n.Nodes)}
            Next
            Return result
        End Function

        Private Shared Sub LoadNodes(nodes As RadTreeNodeCollection, state As Object())
            If state Is Nothing Then Return
            For Each o As Object In state
                Dim s As Object() = DirectCast(o, Object())
                Dim n As New RadTreeNode(CStr(s(0)), CStr(s(1)))
                n.Category = CStr(s(2))
                n.Expanded = CBool(s(3))
                n.DragEnabled = CBool(s(4))
                n.DropEnabled = CBool(s(5))
                n.Selected = CBool(s(6))
                nodes.Add(n)
                LoadNodes(n.Nodes, TryCast(s(7), Object()))
            Next
        End Sub

        ' The hidden field named after the tree holds the selected paths; "<name>$exp" the expanded ones.
        Private Function LoadPostState(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim sel As String = "|" & postCollection(postDataKey) & "|"
            Dim expPosted As String = postCollection(postDataKey & "$exp")
            Dim exp As String = "|" & expPosted & "|"
            For Each n As RadTreeNode In AllNodes()
                Dim path As String = "|" & PathOf(n) & "|"
                n.Selected = sel.Contains(path)
                If expPosted IsNot Nothing AndAlso n.Nodes.Count > 0 Then n.Expanded = exp.Contains(path)
            Next
            Return False
        End Function

        Private Sub RaisePostStateChanged() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Private Sub RaisePostBackEvent(eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim parts As String() = If(eventArgument, "").Split("|"c)
            If parts.Length = 3 AndAlso parts(0) = "drop" Then
                Dim source As RadTreeNode = NodeAt(parts(1))
                Dim dest As RadTreeNode = NodeAt(parts(2))
                If source IsNot Nothing AndAlso dest IsNot Nothing AndAlso source IsNot dest AndAlso dest.DropEnabled Then
                    RaiseEvent NodeDrop(Me, New RadTreeNodeEventArgs(source, dest))
                End If
            End If
        End Sub

#End Region

#Region "Rendering"

        Private Const ClientLibrary As String =
"function RadTreeViewClient(id, uid, dnd, afterClick, afterToggle) {" & vbLf &
"  this.ID = id; this.UID = uid; this.DragAndDrop = dnd; this.AfterClientClick = afterClick; this.AfterClientToggle = afterToggle;" & vbLf &
"}" & vbLf &
"RadTreeViewClient.prototype = {" & vbLf &
"  Item: function (path) { return document.getElementById(this.ID + '_' + path); }," & vbLf &
"  Field: function (suffix) { return document.getElementById(this.ID + suffix); }," & vbLf &
"  Paths: function (suffix) { var v = this.Field(suffix).value; return v ? v.split('|') : []; }," & vbLf &
"  Node: function (path) {" & vbLf &
"    var li = this.Item(path), tree = this; if (!li) return null;" & vbLf &
"    return { Path: path, Value: li.getAttribute('data-value'), Text: li.getAttribute('data-text'), TreeView: tree," & vbLf &
"      Expanded: tree.Paths('_exp').indexOf(path) >= 0," & vbLf &
"      Select: function () { tree.Select(path, false); }, Toggle: function () { tree.Toggle(path); } };" & vbLf &
"  }," & vbLf &
"  FindNodeByValue: function (value) {" & vbLf &
"    var items = this.Field('').getElementsByTagName('li');" & vbLf &
"    for (var i = 0; i < items.length; i++) if (items[i].getAttribute('data-value') === String(value)) return this.Node(items[i].getAttribute('data-path'));" & vbLf &
"    return null;" & vbLf &
"  }," & vbLf &
"  Select: function (path, add) {" & vbLf &
"    var list = add ? this.Paths('_sel') : [], i = list.indexOf(path);" & vbLf &
"    if (i >= 0) list.splice(i, 1); else list.push(path);" & vbLf &
"    this.Field('_sel').value = list.join('|');" & vbLf &
"    var items = this.Field('').getElementsByTagName('li');" & vbLf &
"    for (var j = 0; j < items.length; j++) {" & vbLf &
"      var label = document.getElementById(items[j].id + '_t');" & vbLf &
"      label.className = list.indexOf(items[j].getAttribute('data-path')) >= 0 ? 'rtvNode rtvSelected' : 'rtvNode';" & vbLf &
"    }" & vbLf &
"  }," & vbLf &
"  Click: function (path, ev) {" & vbLf &
"    this.Select(path, ev && (ev.ctrlKey || ev.metaKey));" & vbLf &
"    if (this.AfterClientClick && window[this.AfterClientClick]) window[this.AfterClientClick](this.Node(path));" & vbLf &
"  }," & vbLf &
"  Toggle: function (path) {" & vbLf &
"    var sub = document.getElementById(this.ID + '_' + path + '_c'); if (!sub) return;" & vbLf &
"    var open = sub.style.display == 'none', list = this.Paths('_exp'), i = list.indexOf(path);" & vbLf &
"    sub.style.display = open ? '' : 'none';" & vbLf &
"    document.getElementById(this.ID + '_' + path + '_x').innerHTML = open ? '&minus;' : '+';" & vbLf &
"    if (open && i < 0) list.push(path); if (!open && i >= 0) list.splice(i, 1);" & vbLf &
"    this.Field('_exp').value = list.join('|');" & vbLf &
"    if (this.AfterClientToggle && window[this.AfterClientToggle]) window[this.AfterClientToggle](this.Node(path));" & vbLf &
"  }," & vbLf &
"  DragStart: function (ev, path) { ev.dataTransfer.setData('text', path); }," & vbLf &
"  Drop: function (ev, path) {" & vbLf &
"    ev.preventDefault(); var source = ev.dataTransfer.getData('text');" & vbLf &
"    if (source && source != path) __doPostBack(this.UID, 'drop|' + source + '|' + path);" & vbLf &
"  }" & vbLf &
"};" & vbLf

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            If Page IsNot Nothing Then
                Page.RegisterRequiresPostBack(Me)
                ' Makes the page write __doPostBack, which a drop calls.
                Page.ClientScript.GetPostBackEventReference(Me, "")
                Page.ClientScript.RegisterClientScriptBlock(GetType(RadTreeView), "RadTreeViewClient", ClientLibrary, True)
            End If
        End Sub

        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim sel As New List(Of String)
            Dim exp As New List(Of String)
            For Each n As RadTreeNode In AllNodes()
                If n.Selected Then sel.Add(PathOf(n))
                If n.Expanded AndAlso n.Nodes.Count > 0 Then exp.Add(PathOf(n))
            Next
            writer.Write("<style>.rtvList{list-style:none;margin:0;padding-left:16px}.rtvToggle{display:inline-block;width:14px;cursor:pointer}.rtvNode{cursor:pointer;padding:0 2px}.rtvSelected{background:#316ac5;color:#fff}</style>")
            WriteHidden(writer, UniqueID, ClientID & "_sel", String.Join("|", sel))
            WriteHidden(writer, UniqueID & "$exp", ClientID & "_exp", String.Join("|", exp))
            RenderNodes(writer, _nodes, "", True)
            ' Created here rather than at start-up so the page's own start-up script can use it.
            writer.Write("<script type=""text/javascript"">window[" & Js(ClientID) & "] = new RadTreeViewClient(" & Js(ClientID) & ", " & Js(UniqueID) & ", " & If(DragAndDrop, "true", "false") & ", " & Js(AfterClientClick) & ", " & Js(AfterClientToggle) & ");</script>")
        End Sub

        Private Shared Sub WriteHidden(writer As HtmlTextWriter, name As String, id As String, value As String)
            writer.Write("<input type=""hidden"" name=""" & HttpUtility.HtmlAttributeEncode(name) & """ id=""" & HttpUtility.HtmlAttributeEncode(id) & """ value=""" & HttpUtility.HtmlAttributeEncode(value) & """ />")
        End Sub

        Private Sub RenderNodes(writer As HtmlTextWriter, nodes As RadTreeNodeCollection, prefix As String, shown As Boolean)
            If nodes.Count = 0 Then Return
            Dim tree As String = "window['" & ClientID & "']"
            writer.Write("<ul class=""rtvList""")
            If prefix <> "" Then writer.Write(" id=""" & ClientID & "_" & prefix.TrimEnd("_"c) & "_c""")
            If Not shown Then writer.Write(" style=""display:none""")
            writer.Write(">")
            For i As Integer = 0 To nodes.Count - 1
                Dim n As RadTreeNode = nodes(i)
                Dim path As String = prefix & i
                Dim id As String = ClientID & "_" & path
                writer.Write("<li id=""" & id & """ data-path=""" & path & """ data-value=""" & HttpUtility.HtmlAttributeEncode(n.Value) & """ data-text=""" & HttpUtility.HtmlAttributeEncode(n.Text) & """>")
                If n.Nodes.Count > 0 Then
                    writer.Write("<span class=""rtvToggle"" id=""" & id & "_x"" onclick=""" & tree & ".Toggle('" & path & "')"">" & If(n.Expanded, "&minus;", "+") & "</span>")
                Else
                    writer.Write("<span class=""rtvToggle""></span>")
                End If
                writer.Write("<span id=""" & id & "_t"" class=""rtvNode" & If(n.Selected, " rtvSelected", "") & """ onclick=""" & tree & ".Click('" & path & "', event)""")
                If DragAndDrop AndAlso n.DragEnabled Then
                    writer.Write(" draggable=""true"" ondragstart=""" & tree & ".DragStart(event, '" & path & "')""")
                End If
                If DragAndDrop AndAlso n.DropEnabled Then
                    writer.Write(" ondragover=""event.preventDefault()"" ondrop=""" & tree & ".Drop(event, '" & path & "')""")
                End If
                writer.Write(">" & HttpUtility.HtmlEncode(n.Text) & "</span>")
                RenderNodes(writer, n.Nodes, path & "_", n.Expanded)
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
        End Sub

        Private Shared Function Js(s As String) As String
            Return HttpUtility.JavaScriptStringEncode(If(s, ""), True)
        End Function

#End Region

    End Class

End Namespace

' Wraps an autocomplete text box in a web control that picks a group, or a row from a custom
' table, and exposes the chosen row's key as GroupID. Most properties forward straight to the
' inner text box. The picker type, return type, security option, table name and cookie ID live in
' ViewState instead. OnInit turns those settings into the text box's query parts (source, display
' field, filter and key field), so they must be set before Init, and Render adds a client script
' line for the match mode. A change in the text box is relayed outward through the OnChange event.
Imports System.Web.UI
Imports System.ComponentModel
Imports IGWebAppSecure
<ToolboxData("<{0}:draraVelPickerGRTB runat=server></{0}:draraVelPickerGRTB>"), _
   DefaultProperty("GroupID")> _
Public Class draraVelPickerGRTB
   Inherits System.Web.UI.WebControls.WebControl
   Implements INamingContainer
   Public Enum PickerType
       PickGroup = 0
       PickCustom = 1
   End Enum
   Public Enum PickerReturnType
       ReturnGroupID = 0
   End Enum
   Public Enum SecurityOptions
       EnforceContactPermissions = 0
       IgnoreContactPermissions = 1
   End Enum
   'declare controls
   Private WithEvents actb As iControls.AdvAutoCompleteTextBox = New iControls.AdvAutoCompleteTextBox
   Private hLID As HtmlControls.HtmlInputHidden = New HtmlControls.HtmlInputHidden
   Private imgAdd As RedirectImageButton = New RedirectImageButton
   Private imgView As RedirectImageButton = New RedirectImageButton
   ''' <summary>
   ''' Read when the control is constructed; if there is no "BizSense" entry, ConnectionStrings
   ''' returns Nothing and reading ConnectionString throws, so the control cannot be created. The
   ''' value is handed to the text box in OnInit.
   ''' </summary>
   Dim connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
   <Bindable(True), Category("Behavior")>
   Public Property AutoPostBack() As Boolean
       Get
           EnsureChildControls() 'make sure child controls are created

           Return actb.AutoPostBack
       End Get
       Set(ByVal Value As Boolean)
           EnsureChildControls() 'make sure child controls are created
           actb.AutoPostBack = Value
       End Set
   End Property
   <Bindable(False), Category("Data")>
   Public Property Text() As String
       Get
           EnsureChildControls() 'make sure child controls are created
           Return actb.Text
       End Get
       Set(ByVal Value As String)
           EnsureChildControls() 'make sure child controls are created
           actb.Text = Value
       End Set
   End Property
   <Bindable(False), Category("Data")>
   Public Property GroupID() As Integer
       Get
           EnsureChildControls() 'make sure child controls are created
           ' -1 is passed to NZInt as the fallback when the text box holds no key; Render treats
           ' any value not above 0 as no selection.
           Return NZInt(actb.KeyField, -1)
       End Get
       Set(ByVal Value As Integer)
           EnsureChildControls()
           ' The Integer is stored in the text box's key field, so setting and then reading
           ' GroupID goes through that field.
           actb.KeyField = Value

       End Set
   End Property
   <Bindable(True), Category("Misc")>
   Public Property CookieID() As String
       Get
           On Error Resume Next
           EnsureChildControls() 'make sure child controls are created
           ' Falls back to the control's own ID both when the entry is unset and when it is an
           ' empty string.
           If ViewState("CID") Is Nothing Then
               Return Me.ID
           ElseIf ViewState("CID") = "" Then
               Return Me.ID
           Else
               Return ViewState("CID")
           End If
       End Get
       Set(ByVal Value As String)
           On Error Resume Next
           EnsureChildControls() 'make sure child controls are created
           ViewState("CID") = Value

       End Set
   End Property
   <Bindable(True), Category("Data")>
   Public Property Type() As PickerType
       Get
           On Error Resume Next
           EnsureChildControls()  'make sure child controls are created
           ' An unset entry is Nothing, which VB converts to the enum's zero value, so a picker
           ' with no Type acts as PickGroup.
           Return ViewState("PickerType")
       End Get
       Set(ByVal Value As PickerType)
           On Error Resume Next
           EnsureChildControls() 'make sure child controls are created
           ViewState("PickerType") = Value
       End Set
   End Property
   <Bindable(True), Category("Data")>
   Public Property RetType() As PickerReturnType
       Get
           On Error Resume Next
           EnsureChildControls()  'make sure child controls are created

           ' Unset gives 0, ReturnGroupID, so OnInit sets the key field to PR.GroupID by default.
           Return ViewState("PickerReturnType")
           Return PickerReturnType.ReturnGroupID
       End Get
       Set(ByVal Value As PickerReturnType)
           On Error Resume Next
           EnsureChildControls() 'make sure child controls are created

           ViewState("PickerReturnType") = Value

       End Set
   End Property
   

   <Bindable(True), Category("Data")>
   Public Property EnforceSecurity() As SecurityOptions
       Get
           On Error Resume Next
           EnsureChildControls()  'make sure child controls are created
           ' Unset gives 0, EnforceContactPermissions, so the security filter in OnInit applies
           ' unless IgnoreContactPermissions is chosen.
           Return ViewState("EnforceSecurity")
       End Get
       Set(ByVal Value As SecurityOptions)
           On Error Resume Next
           EnsureChildControls() 'make sure child controls are created
           ViewState("EnforceSecurity") = Value
       End Set
   End Property

   <Bindable(False), Category("Appearance")>
   Public ReadOnly Property HiddenFieldClientID() As String
       Get
           EnsureChildControls()
           Return actb.hfld_ClientID
       End Get
   End Property
   <Bindable(True), Category("Behavior")>
   Public Property ShowID() As Boolean
       Get
           On Error Resume Next
           ' An unset entry is Nothing, which converts to False, so ShowID reads False until it is
           ' set.
           Return ViewState("ShowID")
           Return True
       End Get
       Set(ByVal Value As Boolean)
           ViewState("ShowID") = Value

       End Set
   End Property
   <Bindable(False), Category("Appearance")>
   Public ReadOnly Property TextboxClientID() As String
       Get
           EnsureChildControls()
           Return actb.Actb_ClientID
       End Get
   End Property
   <Bindable(True), Category("Behavior")>
   Public Overloads Property Visible() As Boolean
       Get
           ' Hides with CSS instead of skipping rendering, so the child inputs still reach the
           ' browser; the getter returns False only when Display is exactly "none", as stored by
           ' Visible = False.
           Return IIf(Me.Style("Display") = "none", False, True)
       End Get
       Set(ByVal Value As Boolean)
           Me.Style("Display") = IIf(Value, "", "none")
       End Set
   End Property
   <Bindable(False), Category("DataBase")>
   Public Property Match() As iControls.AdvAutoCompleteTextBox.Matching
       Get
           EnsureChildControls()
           Return actb.Match
       End Get
       Set(ByVal Value As iControls.AdvAutoCompleteTextBox.Matching)
           EnsureChildControls()
           actb.Match = Value
       End Set
   End Property
   <Bindable(False), Category("DataBase"), Description("Define the number of results returned. Default is 10")>
   Public Property ResultReturn() As Integer
       Get
           EnsureChildControls()
           Return actb.ResultReturn
       End Get
       Set(ByVal Value As Integer)
           EnsureChildControls()
           actb.ResultReturn = Value
       End Set
   End Property
   <Bindable(False), Category("DataBase"), Description("Define the field for the display to draw from.")>
   Public Property DisplayField() As String
       Get
           EnsureChildControls()
           Return actb.strDisplay
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.strDisplay = Value
       End Set
   End Property
   <Bindable(False), Category("DataBase"), Description("Define the view/table for the display to draw from.")>
   Public Property TableName() As String
       Get
           EnsureChildControls()
           Return ViewState("tblName")
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           ' The value is kept whatever the Type, and OnInit only uses it for a custom picker.
           ViewState("tblName") = Value
       End Set
   End Property
   <Bindable(False), Category("DataBase"), Description("Define the Sort Order to be display, Default is ORDER BY Display field")>
   Public Property OrderBy() As String
       Get
           EnsureChildControls()
           Return actb.strOrderBy
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.strOrderBy = Value
       End Set
   End Property

   <Bindable(False), Category("Appearance")>
   Public Property NoSelectionCssClass() As String
       Get
           EnsureChildControls()
           Return actb.NoSelectionCssClass
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.NoSelectionCssClass = Value
       End Set
   End Property
   <Bindable(False), Category("Appearance")>
   Public Property ItemSelectedCssClass() As String
       Get
           EnsureChildControls()
           Return actb.ItemSelectedCssClass
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.ItemSelectedCssClass = Value
       End Set
   End Property
   <Bindable(False), Category("Appearance")>
   Public Property ListItemCssClass() As String
       Get
           EnsureChildControls()
           Return actb.ListItemCssClass
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.ListItemCssClass = Value
       End Set
   End Property
   <Bindable(False), Category("Appearance")>
   Public Property ListItemHoverCssClass() As String
       Get
           EnsureChildControls()
           Return actb.ListItemHoverCssClass
       End Get
       Set(ByVal Value As String)
           EnsureChildControls()
           actb.ListItemHoverCssClass = Value
       End Set
   End Property
   Public Overrides Property Width() As System.Web.UI.WebControls.Unit
       Get
           EnsureChildControls()
           Return actb.Width
       End Get
       Set(ByVal Value As System.Web.UI.WebControls.Unit)
           EnsureChildControls()
           ' Sizing is stored on the text box rather than on this control's own style.
           actb.Width = Value
       End Set
   End Property
   Public Overrides Property Height() As System.Web.UI.WebControls.Unit
       Get
           EnsureChildControls()
           Return actb.Height
       End Get
       Set(ByVal Value As System.Web.UI.WebControls.Unit)
           EnsureChildControls()
           actb.Height = Value
       End Set
   End Property
   ''' <summary>
   ''' Relays the inner box's Change as this control's OnChange, with this control as sender; the
   ''' original event args are replaced by EventArgs.Empty.
   ''' </summary>
   Private Sub actb_Change(Sender As Object, E As EventArgs)
       Change(EventArgs.Empty)
   End Sub
   Public Event OnChange(ByVal Sender As Object, ByVal E As EventArgs)

   Protected Sub Change(ByVal e As EventArgs)
       RaiseEvent OnChange(Me, e)
   End Sub
   Protected Overrides Sub CreateChildControls() 'place child controls and/or literal content
       ' The fixed ID, combined with INamingContainer, keeps the child client IDs distinct for
       ' each picker on a page.
       actb.ID = "actb"
       AddHandler actb.Change, AddressOf actb_Change
       Me.Controls.Add(actb)
       hLID.ID = "hLID"
       ' Starting at -1 matches the no-selection value that GroupID reports.
       hLID.Value = "-1"
       Me.Controls.Add(hLID)
   End Sub
   Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
       ' Errors in the steps below are skipped so that the base rendering still happens.
       On Error Resume Next
       EnsureChildControls()
       ' Rebuilt on every render so the client script's MatchType follows the current Match
       ' setting.
       Me.actb.AppendScript = actb.JsID & ".MatchType = " & Match & ";"
       ' imgView is shown only for a positive GroupID; -1 or 0 hides it.
       Me.imgView.Style("display") = IIf(Me.GroupID > 0, "", "none")

       MyBase.Render(output) 'render the control on the page
   End Sub
   ''' <summary>
   ''' Init runs before postback ViewState is loaded, so Type, TableName, EnforceSecurity and
   ''' RetType here reflect markup or code that ran before Init.
   ''' </summary>
   Protected Overrides Sub OnInit(ByVal e As EventArgs)
       MyBase.OnInit(e)
       'add control adjustments to ensure child controls
       EnsureChildControls()
       actb.ScriptPath = "~/Scripts/iCtcACTB.js"
       actb.connStr = connStr
       ' Example: Type PickCustom with TableName "Parts" and DisplayField set gives "Parts PR" for
       ' both strDirectAssignFrom and strFrom; the PR alias is what the key field "PR.GroupID"
       ' below refers to.
       If Type = PickerType.PickCustom Then
           If Len(actb.strDisplay) = 0 Then
               Throw New Exception("DisplayField is required when draraVelPickerGRTB type is set to custom")
           End If
           If Len(TableName) = 0 Then
               Throw New Exception("DisplayField is required when draraVelPickerGRTB type is set to custom")
           End If
           actb.strDirectAssignFrom = TableName + " PR"
           actb.strFrom = TableName + " PR"

       Else
           ' Any non-custom type uses the general groups view for direct assignment; only
           ' PickGroup also gets the default display field "Label" and the same view as its search
           ' source.
           actb.strDirectAssignFrom = "vwCtcGroupsGeneral PR"
           If Type = PickerType.PickGroup Then
               If Len(actb.strDisplay) = 0 Then
                   actb.strDisplay = "Label"
               End If
               actb.strFrom = "vwCtcGroupsGeneral PR"
           End If
       End If
       ' This runs after the branches above, so with the default setting it replaces strFrom even
       ' for a custom picker: "Parts PR" becomes "vwCtcGroups PR" while strDirectAssignFrom stays
       ' "Parts PR".
       If EnforceSecurity = SecurityOptions.EnforceContactPermissions Then
           actb.strFrom = "vwCtcGroups PR"
           ' The filter built by GetRolecipientString2 is widened with OR, so rows whose RoleID is
           ' -1 match as well.
           actb.strWhere = GetRolecipientString2("RoleID", -1) + " OR RoleID=-1"
       End If

       If RetType = PickerReturnType.ReturnGroupID Then
           ' The key is read as PR.GroupID, so whatever source strFrom names, including a custom
           ' TableName, needs a GroupID column.
           actb.strKeyField = "PR.GroupID"
       End If

   End Sub
   Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
       ' Makes sure the children exist before prerender, even on a request where no property was
       ' touched.
       EnsureChildControls() 'be sure to call this method in OnPreRender
       MyBase.OnPreRender(e)
   End Sub
End Class

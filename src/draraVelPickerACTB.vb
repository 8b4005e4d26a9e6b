' Composite web control that lets a user pick a row through an autocomplete textbox, with a hidden
' field and two pop-up image buttons beside it. Its settings are kept in ViewState (Type, RetType,
' ShowID, EnforceSecurity, TableName, CookieID). OnInit reads them once to build the textbox's
' FROM, WHERE, key and display SQL fragments. OnPreRender builds the pop-up URLs, which carry the
' client IDs of the child controls. Render then adds script that links the textbox's client object
' to both buttons. Most other properties forward to a child control after EnsureChildControls, so
' they work before the child tree exists.
Imports iControls
Imports IGWebAppSecure
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI

<DefaultProperty("RoleID"), ToolboxData("<{0}:draraVelPickerACTB runat=server></{0}:draraVelPickerACTB>")> _
Public Class draraVelPickerACTB
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.INamingContainer

    ''' <summary>
    ''' Declared WithEvents, but its Change event is wired by AddHandler in CreateChildControls and
    ''' passed on as OnChange.
    ''' </summary>
    Dim WithEvents actb As New AdvAutoCompleteTextBox
    ''' <summary>
    ''' Hidden input whose client ID goes to the add pop-up as lid. It starts at "-1" each time the
    ''' child controls are created.
    ''' </summary>
    Dim hLID As New HtmlControls.HtmlInputHidden
    Dim imgAdd As New RedirectImageButton
    Dim imgView As New RedirectImageButton
    ''' <summary>
    ''' Read when the control is constructed. If the configuration has no "BizSense" entry, the
    ''' indexer returns Nothing and construction fails.
    ''' </summary>
    Dim connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString
    Public Enum PickerType
        PickPerson = 0
        PickOrganisation = 1
        PickCustom = 2
    End Enum

    Public Enum SecurityOptions
        EnforceContactPermissions = 0
        IgnoreContactPermissions = 1
    End Enum

    Public Enum PickerReturnType
        ReturnRoleID = 0
        ReturnLoginID = 1
    End Enum

    <Category("Behavior"), Bindable(True)> Public Property AutoPostBack() As Boolean
        Get
            EnsureChildControls()
            AutoPostBack = actb.AutoPostBack
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            actb.AutoPostBack = Value
        End Set
    End Property
    <Category("Data"), Bindable(False)> Public Property Text() As String
        Get
            EnsureChildControls()
            Text = actb.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.Text = Value
        End Set
    End Property
    <Category("Data"), Bindable(False)> Public Property RoleID() As Integer
        Get
            EnsureChildControls()
            ' The -1 fallback given to NZInt lets callers and Render test for "no selection" with
            ' RoleID > 0.
            RoleID = NZInt(actb.KeyField, -1)
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            ' Writes the key of the current selection straight into the textbox's key field; no
            ' lookup checks that the value exists.
            actb.KeyField = Value
        End Set
    End Property
    ''' <summary>
    ''' The value returned comes from the hidden hLID field, with -1 as the NZInt fallback.
    ''' </summary>
    <Category("Data"), Bindable(False)> Public ReadOnly Property LoginID() As Integer
        Get
            On Error Resume Next
            EnsureChildControls()
            LoginID = NZInt(ExecSQLScalar("SELECT LoginID FROM vwCtcPRoles WHERE RoleID = " & RoleID, connStr), Integer.MinValue)
            LoginID = NZInt(hLID.Value, -1)
        End Get
    End Property
    <Category("Misc"), Bindable(True)> Public Property CookieID() As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Both Nothing and an empty string fall back to the control's own ID, so every
            ' instance sends a non-empty cid in the pop-up query string.
            If ViewState("CID") Is Nothing Then
                CookieID = Me.ID
                Exit Property
            End If
            If ViewState("CID") = "" Then
                CookieID = Me.ID
                Exit Property
            End If
            CookieID = ViewState("CID")
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            ViewState("CID") = Value
        End Set
    End Property
    <Category("Data"), Bindable(True)> Public Property Type() As PickerType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Organisation picking is the default when nothing is stored. OnInit then reads from
            ' vwCtcPRolesOrganisation and uses the display expression that includes the
            ' organisation.
            Type = PickerType.PickOrganisation ' default
            If ViewState("PickerType") IsNot Nothing Then Type = CType(ViewState("PickerType"), PickerType)
        End Get
        Set(ByVal Value As PickerType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerType") = Value
        End Set
    End Property
    <Category("Data"), Bindable(True)> Public Property RetType() As PickerReturnType
        Get
            On Error Resume Next
            EnsureChildControls()
            RetType = PickerReturnType.ReturnRoleID ' default
            If ViewState("PickerReturnType") IsNot Nothing Then RetType = CType(ViewState("PickerReturnType"), PickerReturnType)
        End Get
        Set(ByVal Value As PickerReturnType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerReturnType") = Value
        End Set
    End Property
    <Category("Data"), Bindable(True)> Public Property EnforceSecurity() As SecurityOptions
        Get
            On Error Resume Next
            EnsureChildControls()
            EnforceSecurity = SecurityOptions.EnforceContactPermissions ' default
            If ViewState("EnforceSecurity") IsNot Nothing Then EnforceSecurity = CType(ViewState("EnforceSecurity"), SecurityOptions)
        End Get
        Set(ByVal Value As SecurityOptions)
            On Error Resume Next
            EnsureChildControls()
            ViewState("EnforceSecurity") = Value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> ReadOnly Property HiddenFieldClientID() As String
        Get
            EnsureChildControls()
            HiddenFieldClientID = actb.hfld_ClientID
        End Get
    End Property


    ''' <summary>
    ''' Defaults to True, so the key value is appended to each display string unless it is turned
    ''' off. It is read only in OnInit and PopUpQueryString.
    ''' </summary>
    <Bindable(True), Category("Behavior")> Public Property ShowID() As Boolean
        Get
            On Error Resume Next
            ShowID = True ' default
            If ViewState("ShowID") IsNot Nothing Then ShowID = ViewState("ShowID")
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowID") = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False)> ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            TextboxClientID = actb.Actb_ClientID
        End Get
    End Property

    ''' <summary>
    ''' Hides by setting the CSS display style instead of the server-side Visible flag. The markup
    ''' is still rendered, so client script can show it again.
    ''' </summary>
    <Bindable(True), Category("Behavior")> Public Overloads Property Visible() As Boolean
        Get
            ' Any Display value other than exactly "none" counts as visible, including a value
            ' that was never set.
            Visible = IIf(Style("Display") = "none", False, True)
        End Get
        Set(ByVal Value As Boolean)
            Style("Display") = IIf(Value, "", "none")
        End Set
    End Property
    <Bindable(True), Category("Appearance")> Public Property PickerAddVisible() As Boolean
        Get
            EnsureChildControls()
            PickerAddVisible = imgAdd.Visible
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            imgAdd.Visible = Value
        End Set
    End Property
    <Bindable(True), Category("Appearance")> Public Property PickerViewVisible() As Boolean
        Get
            EnsureChildControls()
            PickerViewVisible = imgView.Visible
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            imgView.Visible = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False)> Public Property PickerAddPHeight() As Integer
        Get
            EnsureChildControls()
            PickerAddPHeight = imgAdd.PHeight
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PHeight = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False)> Public Property PickerAddPWidth() As Integer
        Get
            EnsureChildControls()
            PickerAddPWidth = imgAdd.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PWidth = Value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Public Property PickerViewPHeight() As Integer
        Get
            EnsureChildControls()
            PickerViewPHeight = imgView.PHeight

        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PHeight = Value
        End Set
    End Property
    <Category("Appearance"), Bindable(False)> Public Property PickerViewPWidth() As Integer
        Get
            EnsureChildControls()
            PickerViewPWidth = imgView.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PWidth = Value
        End Set
    End Property

    <Bindable(False), Category("DataBase")> Public Property Match() As AdvAutoCompleteTextBox.Matching
        Get
            EnsureChildControls()
            Match = actb.Match
        End Get
        Set(ByVal Value As AdvAutoCompleteTextBox.Matching)
            EnsureChildControls()
            actb.Match = Value
        End Set
    End Property
    <Category("DataBase"), Bindable(False), Description("Define the number of results returned. Default is 10")> Public Property ResultReturn() As Integer
        Get
            EnsureChildControls()
            ResultReturn = actb.ResultReturn
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            actb.ResultReturn = Value
        End Set
    End Property
    <Bindable(False), Description("Define the field for the display to draw from."), Category("DataBase")> Public Property DisplayField() As String
        Get
            EnsureChildControls()
            DisplayField = actb.strDisplay
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.strDisplay = Value
        End Set
    End Property
    ''' <summary>
    ''' OnInit reads this only for the custom type, where an empty value throws.
    ''' </summary>
    <Category("DataBase"), Description("Define the view/table for the display to draw from."), Bindable(False)> Public Property TableName() As String
        Get
            EnsureChildControls()
            TableName = ViewState("tblName")
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' The value is stored only when Type is already PickCustom. In markup or code, Type
            ' must therefore be set before TableName, or the assignment is silently dropped.
            If (Type = PickerType.PickCustom) Then
                ViewState("tblName") = Value
            End If
        End Set
    End Property
    <Category("DataBase"), Description("Define the Sort Order to be display, Default is ORDER BY Display field"), Bindable(False)> Public Property OrderBy() As String
        Get
            EnsureChildControls()
            OrderBy = actb.strOrderBy
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.strOrderBy = Value
        End Set
    End Property

    <Bindable(False), Category("Appearance")> Public Property NoSelectionCssClass() As String
        Get
            EnsureChildControls()
            NoSelectionCssClass = actb.NoSelectionCssClass
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            actb.NoSelectionCssClass = value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Public Property ItemSelectedCssClass() As String
        Get
            EnsureChildControls()
            ItemSelectedCssClass = actb.ItemSelectedCssClass
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            actb.ItemSelectedCssClass = value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Public Property ListItemCssClass() As String
        Get
            EnsureChildControls()
            ListItemCssClass = actb.ListItemCssClass
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            actb.ListItemCssClass = value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Public Property ListItemHoverCssClass() As String
        Get
            EnsureChildControls()
            ListItemHoverCssClass = actb.ListItemHoverCssClass
        End Get
        Set(ByVal value As String)
            EnsureChildControls()
            actb.ListItemHoverCssClass() = value
        End Set
    End Property
    Public Overrides Property Width() As System.Web.UI.WebControls.Unit
        Get
            EnsureChildControls()
            Width = actb.Width
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            actb.Width = Value
        End Set
    End Property
    Public Overrides Property Height() As System.Web.UI.WebControls.Unit
        Get
            EnsureChildControls()
            Height = actb.Height
        End Get
        Set(ByVal Value As System.Web.UI.WebControls.Unit)
            EnsureChildControls()
            actb.Height = Value
        End Set
    End Property

    ''' <summary>
    ''' Passes the textbox's change on to page handlers with this control as sender and
    ''' EventArgs.Empty, so the child's own arguments are not forwarded.
    ''' </summary>
    Private Sub actb_Change(ByVal Sender As Object, ByVal E As EventArgs)
        Change(EventArgs.Empty)
    End Sub
    Public Event OnChange(ByVal Sender As Object, ByVal E As System.EventArgs)
    Protected Sub Change(ByVal e As EventArgs)
        RaiseEvent OnChange(Me, e)
    End Sub
    ''' <summary>
    ''' Runs once, the first time EnsureChildControls is called. The fixed IDs "actb", "hLID",
    ''' "imgadd" and "imgview" sit under this naming container, so the client IDs used in script and
    ''' query strings are stable.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        actb.ID = "actb"
        AddHandler actb.Change, AddressOf actb_Change
        Controls.Add(actb)
        hLID.ID = "hLID"
        hLID.Value = "-1"
        Controls.Add(hLID)
        imgAdd.ID = "imgadd"
        imgAdd.Redirect = True
        imgAdd.AutoPostBack = False
        imgAdd.IsPopup = True
        imgAdd.Resizable = True
        imgAdd.Scrollable = True
        imgAdd.Statusbar = True
        ' The add button starts hidden through an inline style, apart from its server Visible
        ' flag. Render gives client script a reference to it as AddNewBtn.
        imgAdd.Style.Add("display", "none")
        imgAdd.CausesValidation = False
        Controls.Add(imgAdd)

        imgView.ID = "imgview"
        imgView.Redirect = True
        imgView.AutoPostBack = False
        imgView.IsPopup = True
        imgView.Resizable = True
        imgView.Scrollable = True
        imgView.Statusbar = True
        imgView.CausesValidation = False
        Controls.Add(imgView)
    End Sub

    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        EnsureChildControls()
        ' Points the textbox's client object at the two button elements and passes the match mode.
        ' Match is joined as its numeric enum value, for example "MatchType = 0;".
        actb.AppendScript = actb.JsID & ".AddNewBtn = document.getElementById('" & imgAdd.ClientID & "');" & _
            actb.JsID & ".ViewBtn = document.getElementById('" & imgView.ClientID & "');" & _
            actb.JsID & ".MatchType = " & Match & ";"
        ' The view button is shown only when a positive RoleID is selected. The -1 fallback for an
        ' empty key keeps it hidden.
        imgView.Style.Item("display") = IIf(RoleID > 0, "", "none")
        MyBase.Render(output)
    End Sub
    ''' <summary>
    ''' The result is meant to sit inside a single-quoted JavaScript string. The closing "'+ ...
    ''' .value+'" part inserts the textbox's current client value at click time. Example: Type
    ''' PickPerson, RetType ReturnRoleID, ShowID True and AutoPostBack False give
    ''' "...&amp;type=0&amp;ret=0&amp;shid=1&amp;cid=&lt;CookieID&gt;&amp;lid=&lt;hLID client
    ''' id&gt;&amp;DName='+&lt;textbox id&gt;.value+'".
    ''' </summary>
    Private Function PopUpQueryString() As String
        EnsureChildControls()

        PopUpQueryString = "tid=" & TextboxClientID & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y:" & actb.PBbtn_ClientID, "") & _
                           "&type=" & Type & "&ret=" & RetType & "&shid=" & IIf(ShowID, 1, 0) & "&cid=" & CookieID & "&lid=" & hLID.ClientID & "&DName='+" & actb.Actb_ClientID & ".value+'"
    End Function
    ''' <summary>
    ''' Declarative attributes are applied before Init, so the ViewState settings read here reflect
    ''' the markup. Changing Type, RetType, ShowID or EnforceSecurity after this point does not
    ''' rebuild the SQL fragments.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        EnsureChildControls()
        actb.ScriptPath = "~/Scripts/iCtcACTB.js"
        actb.connStr = connStr
        ' A custom source needs both a display expression and a table. The table gets the alias
        ' PR, so it must have the PR.RoleID or PR.LoginID column that the key field chosen below
        ' refers to.
        If (Type = PickerType.PickCustom) Then
            If (Len(actb.strDisplay) = 0) Then
                Throw New Exception("DisplayField is required when draraVelPickerACTB type is set to custom")
            End If
            If (Len(TableName) = 0) Then
                Throw New Exception("TableName is required when draraVelPickerACTB type is set to custom")
            End If
            actb.strDirectAssignFrom = TableName & " PR"
            actb.strFrom = TableName & " PR"
        Else
            ' Both non-custom types use the same direct-assign source, even though organisation
            ' picking searches a different view.
            actb.strDirectAssignFrom = "vwCtcPRoles PR"
            If (Type = PickerType.PickPerson) Then
                If (Len(actb.strDisplay) = 0) Then
                    actb.strDisplay = "DisplayName"
                End If
                actb.strFrom = "vwCtcPRoles PR"
                ' Person picking keeps only rows whose Organisation is NULL or empty.
                actb.strWhere = "LEN(ISNULL(PR.Organisation,'')) = 0"
            Else
                If (Len(actb.strDisplay) = 0) Then
                    actb.strDisplay = "DisplayName + ISNULL(', ' + Organisation,'')"
                End If
                actb.strFrom = "vwCtcPRolesOrganisation PR"
            End If
        End If

        ' Contact admins skip this filter, as does EnforceSecurity set to
        ' IgnoreContactPermissions. " AND" is added only when a WHERE fragment already exists, so
        ' a leading AND never appears. The subquery keeps roles whose tags grant the current login
        ' bit 4 or bit 8 in RoleBitMask, and roles tagged for LoginID -1.
        If (EnforceSecurity = SecurityOptions.EnforceContactPermissions AndAlso Not IsContactAdmin) Then
            actb.strWhere &= IIf(Len(actb.strWhere) > 0, " AND", "") & "  PR.RoleID IN (SELECT DISTINCT RoleID FROM tblCtcRoleTags CRT LEFT JOIN tblCtcGroupRolesPermissions GRP ON CRT.TagName=GRP.TagName WHERE ((GRP.LoginID=" & IGWebAppSecure.main.GetCurrentLoginID & " AND (RoleBitMask &4=4 OR RoleBitMask &8=8)) OR GRP.LoginID=-1))"
        End If
        ' The key field and the ID suffix follow the return type. Example: PickPerson with ShowID
        ' True and ReturnRoleID gives the display DisplayName+' ('+CAST(PR.RoleID AS
        ' NVARCHAR)+')', and each row shows as "Name (42)".
        If (RetType = PickerReturnType.ReturnRoleID) Then
            actb.strKeyField = "PR.RoleID"
            If (ShowID) Then
                actb.strDisplay &= "+' ('+CAST(PR.RoleID AS NVARCHAR)+')'"
            End If
        Else
            ' Returning logins excludes rows without a LoginID, so every selectable row has a
            ' usable key.
            actb.strWhere &= IIf(Len(actb.strWhere) > 0, " AND", "") & " PR.LoginID IS NOT NULL"
            actb.strKeyField = "PR.LoginID"
            If (ShowID) Then
                actb.strDisplay &= "+' ('+CAST(PR.LoginID AS NVARCHAR)+')'"
            End If
        End If

        imgAdd.CausesValidation = False
       
        ' With no HTTP context, such as at design time, fixed default image paths are used.
        ' Otherwise the images come from the session's SkinPath. Image URLs that are already set
        ' are kept in both cases.
        If (HttpContext.Current Is Nothing) Then
            If (Len(imgAdd.ImageUrl) = 0) Then imgAdd.ImageUrl = "~/styles/default/images/addplus.gif"
            If (Len(imgView.ImageUrl) = 0) Then imgView.ImageUrl = "~/styles/default/images/find.gif"
        Else
            If (Len(imgAdd.ImageUrl) = 0) Then imgAdd.ImageUrl = ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/addplus.gif")
            If (Len(imgView.ImageUrl) = 0) Then imgView.ImageUrl = ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/find.gif")
        End If
        ' A pop-up size of 0 means not set and is replaced with these defaults, in the same units
        ' RedirectImageButton uses for PHeight and PWidth.
        If PickerAddPHeight = 0 Then PickerAddPHeight = 570
        If PickerAddPWidth = 0 Then PickerAddPWidth = 915
        If PickerViewPHeight = 0 Then PickerViewPHeight = 600
        If PickerViewPWidth = 0 Then PickerViewPWidth = 915
    End Sub
    ''' <summary>
    ''' Runs in PreRender, so the extra "add new person" row in the suggestion list follows the
    ''' final PickerAddVisible value. An empty string removes the row.
    ''' </summary>
    Private Sub SetActbAdditionalRow()
        If (PickerAddVisible) Then
            actb.AdditionalRowDisplay = "<hr>add new person"
            actb.AdditionalRowPosition = AdvAutoCompleteTextBox.Position.Bottom_Left
        Else
            actb.AdditionalRowDisplay = ""
        End If
    End Sub
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        EnsureChildControls()
        ' Built in PreRender, after the child controls have their final client IDs, because the
        ' query string carries them.
        imgAdd.URL = ResolveUrl("~/draraVel/Contacts/AddNewPerson.aspx?" & PopUpQueryString())
        ' The RID value is a script fragment that calls escape on the client object's current
        ' value when the URL is used, not a value fixed on the server.
        imgView.URL = ResolveUrl("~/draraVel/Contacts/ContactViewer.htm?RID='+escape(" & actb.JsID & ".GetValue())+'")
        SetActbAdditionalRow()
    End Sub
End Class

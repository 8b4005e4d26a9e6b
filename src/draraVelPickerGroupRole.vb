' A composite picker for group roles, built around an AdvAutoCompleteTextBox with a hidden input
' and two popup image buttons (add and view). Most properties call EnsureChildControls and then
' pass straight through to the textbox or the buttons. Picker type, return type, security option,
' cookie id, ShowID and table name are kept in ViewState instead. OnInit turns those settings into
' the textbox's connection string, FROM and WHERE clauses and key field, so they must be in place
' before Init runs. Render wires the client script object to both buttons, and textbox changes are
' raised again as OnChange.
Imports System.Web.UI
Imports System.ComponentModel
Imports System.IO
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports iControls
Imports IGWebAppSecure.Main
<DefaultProperty("Tagname"), ToolboxData("<{0}:draraVelPickerGroupRole runat=server></{0}:draraVelPickerGroupRole>")> _
Public Class draraVelPickerGroupRole
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer


    ''' <summary>
    ''' The child most properties delegate to; its Change event is hooked up in CreateChildControls
    ''' and surfaces as this control's OnChange.
    ''' </summary>
    Private WithEvents actb As AdvAutoCompleteTextBox = New AdvAutoCompleteTextBox

    ''' <summary>
    ''' PickGroup makes OnInit query vwCtcGroupRoles, with "Label" as the display field when none is
    ''' set. PickCustom requires both DisplayField and TableName, or OnInit throws.
    ''' </summary>
    Public Enum PickerType
        PickGroup = 0
        PickCustom = 1
    End Enum
    Public Enum PickerReturnType
        ReturnTagname = 0
    End Enum

    ''' <summary>
    ''' Only EnforceContactPermissions makes OnInit add the permission joins and WHERE clause.
    ''' Because it is 0, an unset ViewState value reads as enforced.
    ''' </summary>
    Public Enum SecurityOptions
        EnforceContactPermissions = 0
        IgnoreContactPermissions = 1
    End Enum
    ''' <summary>
    ''' Starts at "-1" in CreateChildControls; its client id goes to the popup as lid.
    ''' </summary>
    Private hLID As HtmlControls.HtmlInputHidden = New HtmlControls.HtmlInputHidden
    Private imgAdd As IGWebAppSecure.RedirectImageButton = New IGWebAppSecure.RedirectImageButton
    Private imgView As IGWebAppSecure.RedirectImageButton = New IGWebAppSecure.RedirectImageButton
    ''' <summary>
    ''' Read from the "BizSense" connection string entry when the control is constructed, and handed
    ''' to the textbox in OnInit.
    ''' </summary>
    Dim connStr As String = ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

    <Category("Behavior")>
    <Bindable(True)>
    Public Property AutoPostBack() As Boolean
        Get
            ' EnsureChildControls makes sure CreateChildControls has added and wired actb before
            ' it is read or written; every delegating property below follows the same pattern.
            EnsureChildControls()
            Return actb.AutoPostBack
        End Get
        Set(ByVal Value As Boolean)
            EnsureChildControls()
            actb.AutoPostBack = Value
        End Set
    End Property

    <Bindable(False)> <Category("Data")>
    Public Property Text() As String
        Get
            EnsureChildControls()
            Return actb.Text
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.Text = Value
        End Set
    End Property
    <Category("Data")>
    <Bindable(False)>
    Public Property Tagnames() As String
        Get
            EnsureChildControls()
            ' Render uses the length of this value to decide whether the view button is shown.
            Return NZStr(actb.KeyField, "")
        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            actb.KeyField = Value
        End Set
    End Property
    <Category("Misc")>
    <Bindable(True)>
    Public Property CookieID() As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' With no stored value, or an empty one, the control's ID is used. An unset CookieID
            ' therefore sends the ID as cid in the popup query string.
            If Me.ViewState("CID") Is Nothing Then Return Me.ID
            If Me.ViewState("CID") = "" Then Return Me.ID
            Return CStr(Me.ViewState("CID"))

        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("CID") = Value
        End Set
    End Property
    <Category("Data")>
    <Bindable(True)>
    Public Property Type() As PickerType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset ViewState entry goes through CInt(Nothing) to 0, so the default type is
            ' PickGroup.
            Return CInt(Me.ViewState("PickerType"))

        End Get
        Set(ByVal Value As PickerType)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("PickerType") = Value

        End Set
    End Property
    <Bindable(True)>
    <Category("Data")>
    Public Property RetType() As PickerReturnType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry converts to 0, which is ReturnTagname.
            Return CInt(Me.ViewState("PickerReturnType"))
            Return PickerReturnType.ReturnTagname
        End Get
        Set(ByVal Value As PickerReturnType)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("PickerReturnType") = Value
        End Set
    End Property
    <Category("Data")>
    <Bindable(True)>
    Public Property EnforceSecurity() As SecurityOptions
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry converts to 0, which is EnforceContactPermissions.
            Return CInt(Me.ViewState("EnforceSecurity"))
            Return SecurityOptions.EnforceContactPermissions
        End Get
        Set(ByVal Value As SecurityOptions)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("EnforceSecurity") = Value

        End Set
    End Property
    <Category("Appearance")>
    <Bindable(False)>
    Public ReadOnly Property HiddenFieldClientID As String
        Get
            EnsureChildControls()
            Return actb.hfld_ClientID
        End Get
    End Property
    <Category("Behavior")>
    <Bindable(True)>
    Public Property ShowID() As Boolean
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry converts from Nothing to False, which makes PopUpQueryString send
            ' shid=0.
            Return ViewState("ShowID")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowID") = Value

        End Set
    End Property
    <Bindable(False)>
    <Category("Appearance")>
    Public ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return actb.Actb_ClientID
        End Get
    End Property
    <Category("Behavior")>
    <Bindable(True)>
    Overloads Property Visible() As Boolean
        Get
            ' Visibility is driven by the CSS Display style, not by the base Visible. A hidden
            ' picker still renders its markup with display:none, and this returns False only when
            ' Display is exactly "none".
            Return IIf(Style.Item("Display") = "none", False, True)
        End Get
        Set(ByVal Value As Boolean)
            Style("Display") = IIf(Value = False, "none", "")
        End Set
    End Property
    <Category("Appearance")>
    <Bindable(False)>
    Public Property PickerAddPHeight() As Integer
        Get
            EnsureChildControls()
            ' Popup size of the add button; OnInit replaces 0 with 570 high by 915 wide, and the
            ' view popup gets 600 by 915.
            Return imgAdd.PHeight
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PHeight = Value
        End Set
    End Property
    <Bindable(False)>
    <Category("Appearance")>
    Public Property PickerAddPWidth() As Integer
        Get
            EnsureChildControls()
            Return imgAdd.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgAdd.PWidth = Value
        End Set
    End Property
    <Category("Appearance")>
    <Bindable(False)>
    Public Property PickerViewPHeight() As Integer
        Get
            EnsureChildControls()
            Return imgView.PHeight
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PHeight = Value
        End Set
    End Property
    <Bindable(False)>
    <Category("Appearance")>
    Public Property PickerViewPWidth() As Integer
        Get
            EnsureChildControls()
            Return imgView.PWidth
        End Get
        Set(ByVal Value As Integer)
            EnsureChildControls()
            imgView.PWidth = Value
        End Set
    End Property

    <Bindable(False)> <Category("DataBase")>
    Public Property Match() As AdvAutoCompleteTextBox.Matching
        Get
            EnsureChildControls()
            Return actb.Match
        End Get
        Set(ByVal Value As AdvAutoCompleteTextBox.Matching)
            EnsureChildControls()
            actb.Match = Value
        End Set
    End Property
    <Description("Define the number of results returned. Default is 10"), Bindable(False), Category("DataBase")>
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
    <Description("Define the field for the display to draw from."), Bindable(False), Category("DataBase")>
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
    <Description("Define the view/table for the display to draw from."), Bindable(False), Category("DataBase")>
    Public Property TableName() As String
        Get
            EnsureChildControls()
            ' For every non-custom type, OnInit overwrites this with vwCtcGroupRoles.
            Return ViewState("tblName")


        End Get
        Set(ByVal Value As String)
            EnsureChildControls()
            ' Any name other than "vwCtcPRoles" switches Type to PickCustom and stores the name.
            ' Setting "vwMyRoles", for example, makes OnInit demand a DisplayField and query
            ' "vwMyRoles PR". Setting "vwCtcPRoles" changes nothing.
            If Value <> "vwCtcPRoles" Then
                Me.Type = PickerType.PickCustom
                Me.ViewState("tblName") = Value
            End If

        End Set

    End Property
    <Description("Define the Sort Order to be display, Default is ORDER BY Display field"), Bindable(False), Category("DataBase")>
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
    <Bindable(False)>
    <Category("Appearance")>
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

    <Category("Appearance")>
    <Bindable(False)>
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
    <Category("Appearance")>
    <Bindable(False)>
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
    <Category("Appearance")>
    <Bindable(False)>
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
    Overrides Property Width() As Unit
        Get
            EnsureChildControls()
            Return actb.Width
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            actb.Width = Value
        End Set
    End Property
    Overrides Property Height() As Unit
        Get
            EnsureChildControls()
            Return actb.Height
        End Get
        Set(ByVal Value As Unit)
            EnsureChildControls()
            actb.Height = Value
        End Set
    End Property
    ''' <summary>
    ''' Forwards the textbox change as OnChange, with this control as sender and EventArgs.Empty in
    ''' place of the original arguments.
    ''' </summary>
    Private Sub actb_Change(Sender As Object, E As System.EventArgs)
        Change(EventArgs.Empty)
    End Sub
    Public Event OnChange(Sender As Object, E As System.EventArgs)

    ''' <summary>
    ''' Protected, so derived controls can raise OnChange themselves.
    ''' </summary>
    Protected Sub Change(ByVal e As System.EventArgs)
        RaiseEvent OnChange(Me, e)
    End Sub
    Protected Overrides Sub CreateChildControls()
        ' Fixed child IDs under this naming container give predictable client ids, which Render
        ' and PopUpQueryString embed in script.
        actb.ID = "actb"
        AddHandler actb.Change, New AdvAutoCompleteTextBox.ChangeEventHandler(AddressOf actb_Change)
        Controls.Add(actb)
        hLID.ID = "hLID"
        hLID.Value = "-1"
        Me.Controls.Add(hLID)
        imgAdd.ID = "imgadd"
        imgAdd.Redirect = True
        imgAdd.AutoPostBack = False
        imgAdd.IsPopup = True
        imgAdd.Resizable = True
        imgAdd.Scrollable = True
        imgAdd.Statusbar = True
        ' The add button starts hidden by an inline style, and nothing in this class removes it.
        imgAdd.Style.Add("display", "none")
        imgAdd.CausesValidation = False
        Me.Controls.Add(imgAdd)
        imgView.ID = "imgview"
        imgView.Redirect = True
        imgView.AutoPostBack = False
        imgView.IsPopup = True
        imgView.Resizable = True
        imgView.Scrollable = True
        imgView.Statusbar = True
        imgView.CausesValidation = False
        Me.Controls.Add(imgView)
    End Sub

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)

        ' Any error while building the script or rendering is skipped, and execution continues
        ' with the next statement.
        On Error Resume Next
        EnsureChildControls()
        ' Rebuilt on every render: the client object named by JsID gets AddNewBtn and ViewBtn set
        ' to the two buttons' elements, and MatchType set to Match's numeric value, e.g.
        ' "x.MatchType = 1;".
        actb.AppendScript = actb.JsID & ".AddNewBtn = document.getElementById('" & imgAdd.ClientID & "');" & actb.JsID & ".ViewBtn = document.getElementById('" & imgView.ClientID & "');" & actb.JsID & ".MatchType = " & Me.Match & ";"
        ' The view button is shown only when at least one tagname is held; an empty key field
        ' hides it.
        imgView.Style("display") = IIf(Len(Tagnames) > 0, "", "none")
        MyBase.Render(output)

    End Sub
    Private Function PopUpQueryString() As String
        EnsureChildControls()
        Dim strQS As String
        ' Builds the popup parameters tid, hid, PB (only with AutoPostBack), type, ret, shid (1 or
        ' 0), cid and lid. DName closes a quoted script string and appends the textbox's live
        ' client value, so the result is meant to sit inside a single-quoted JavaScript literal,
        ' e.g. "...&type=0&ret=0&shid=0&cid=Picker1...".
        strQS = "tid=" & Me.TextboxClientID & "&hid=" & Me.HiddenFieldClientID & IIf(Me.AutoPostBack = True, "&PB=y:" & Me.actb.PBbtn_ClientID, "") & "&type=" & Me.Type & "&ret=" & Me.RetType & "&shid=" & IIf(Me.ShowID = True, 1, 0) & "&cid=" & Me.CookieID & "&lid=" & hLID.ClientID & "&DName='+" & Me.actb.Actb_ClientID & ".value+'"

        Return strQS
    End Function

    ''' <summary>
    ''' Markup attributes are applied before Init, so declared Type, TableName and DisplayField are
    ''' visible here. Values set later in code do not reshape the query.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        EnsureChildControls()
        actb.ScriptPath = "~/Scripts/iCtcACTB.js"
        actb.connStr = connStr
        ' Custom mode validates its required settings, then aliases the table as PR, which the
        ' security join and the key field rely on.
        If Me.Type = PickerType.PickCustom Then
            If Len(actb.strDisplay) = 0 Then
                Throw (New Exception("DisplayField is required when draraVelPickerGroupRole type is set to custom"))
            End If
            If Len(TableName) = 0 Then
                Throw (New Exception("TableName is required when draraVelPickerGroupRole type is set to custom"))
            End If
            actb.strDirectAssignFrom = TableName & " PR"
            actb.strFrom = TableName & " PR"
        Else
            ' Non-custom types force the stored table name, which the security FROM clause on the
            ' enforcement path reuses.
            Me.ViewState("tblName") = "vwCtcGroupRoles"
            actb.strDirectAssignFrom = "vwCtcGroupRoles PR"
            If Me.Type = PickerType.PickGroup Then
                If Len(actb.strDisplay) = 0 Then
                    actb.strDisplay = "Label"
                End If
                actb.strFrom = "vwCtcGroupRoles PR"
            End If
        End If
        ' Enforcement replaces strFrom with left joins to the permission and tag-security tables.
        ' A row is kept when the current login's RoleBitMask has bit 4 or 8 set (e.g. 12 & 4 = 4),
        ' when LoginID is -1, or when the recipient condition on TNS.Target matches.
        If EnforceSecurity = SecurityOptions.EnforceContactPermissions Then
            actb.strFrom = TableName & " PR LEFT OUTER JOIN tblCtcGroupRolesPermissions GRP ON PR.TagName=GRP.TagName LEFT OUTER JOIN tblCtcTagNamesSecurity TNS ON PR.TagName=TNS.TagName"
            actb.strWhere = "(GRP.LoginID = " & GetCurrentLoginID() & " AND (GRP.RoleBitMask &4=4 OR GRP.RoleBitMask &8=8)) OR GRP.LoginID=-1 OR (" & GenerateRecipientQueryStringForLoginID(GetCurrentLoginID, "TNS.Target") & ")"
        End If
        ' Sets the key column to the aliased tagname; ReturnTagname is the only return type.
        If RetType = PickerReturnType.ReturnTagname Then
            actb.strKeyField = "PR.Tagname"
        End If
        imgAdd.CausesValidation = False
        ' With no HttpContext, fixed default image paths are used; otherwise images come from the
        ' session's SkinPath. Either way, only an empty ImageUrl is filled in.
        If HttpContext.Current Is Nothing Then
            If Len(imgAdd.ImageUrl) = 0 Then
                imgAdd.ImageUrl = "~/styles/default/images/addplus.gif"
            End If
            If Len(imgView.ImageUrl) = 0 Then
                imgView.ImageUrl = "~/styles/default/images/find.gif"
            End If
        Else
            If Len(imgAdd.ImageUrl) = 0 Then
                imgAdd.ImageUrl = Me.ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/addplus.gif")
            End If
            If Len(imgView.ImageUrl) = 0 Then
                imgView.ImageUrl = Me.ResolveUrl(HttpContext.Current.Session("SkinPath") & "/images/find.gif")
            End If
        End If
        ' A popup dimension of 0 is treated as unset and replaced with a default.
        If PickerAddPHeight = 0 Then
            PickerAddPHeight = 570
        End If
        If PickerAddPWidth = 0 Then
            PickerAddPWidth = 915
        End If
        If PickerViewPHeight = 0 Then
            PickerViewPHeight = 600
        End If
        If PickerViewPWidth = 0 Then
            PickerViewPWidth = 915
        End If

    End Sub
    Private Sub SetActbAdditionalRow()

    End Sub


    ''' <summary>
    ''' Children are ensured before the base PreRender runs, so they exist for the render pass.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        EnsureChildControls()
        MyBase.OnPreRender(e)
    End Sub


End Class

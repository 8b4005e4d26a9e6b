' A server control for picking a contact role. The chosen RoleID sits in a hidden textbox, a
' read-only textbox shows a readable name, and client script built from the control's properties
' opens a search page in a popup or a shared iframe. Setting RoleID calls GetDispData, which looks
' up the role and fills the display text and the login hidden field. When DataTextBoxID links a
' page textbox, the search button can post back so _DoSearch runs on the server. It fills a
' per-login shortlist table and either selects the single match or opens the results page.
' Settings persist in ViewState, and OnChange fires when a new value arrives by postback or from a
' single search hit.
Option Explicit On
Imports iControls
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext
Imports System.ComponentModel

<DefaultProperty("RoleID"), ToolboxData("<{0}:draraVelPickerFBTB Runat=Server></{0}:draraVelPickerFBTB>")> Public Class draraVelPickerFBTB
    Inherits WebControls.WebControl
    Implements Web.UI.INamingContainer

    ''' <summary>
    ''' Holds the selected RoleID as text, with "-1" meaning nothing is selected. It is hidden by
    ''' style and written by the search page through the hid parameter. WithEvents lets its
    ''' TextChanged event raise OnChange on postback.
    ''' </summary>
    Private WithEvents hfld As New WebControls.TextBox
    Private txtDisplay As New WebControls.TextBox
    ''' <summary>
    ''' Cache for the page textbox found by DataTextBox; the DataTextBoxID setter resets it to
    ''' Nothing so the next lookup searches again.
    ''' </summary>
    Private txtDTB As WebControls.TextBox
    ''' <summary>
    ''' Flag set to 1 by the linked textbox's onKeyUp and reset to 0 on load, on change and after a
    ''' single search hit. The search button's click script reads it to decide between a server
    ''' postback and the popup.
    ''' </summary>
    Private hDTBOC As New System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds the LoginID of the selected role; GetDispData fills it, the search page receives its
    ''' client id as lid, and the clear button resets it to -1.
    ''' </summary>
    Private hLID As New System.Web.UI.HtmlControls.HtmlInputHidden
    Private WithEvents img As New WebControls.ImageButton
    Private imgClear As New WebControls.ImageButton

    ''' <summary>
    ''' Read once per instance from the application's configuration, so a missing entry fails when
    ''' the control is constructed.
    ''' </summary>
    Private connStr As String = System.Configuration.ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

#Region " Events "
    Event OnChange As EventHandler
#End Region

#Region " Properties "
#Region " Data Properties "
    ''' <summary>
    ''' Reading converts the hidden text with NZInt and falls back to -1. Setting a positive value
    ''' keeps it only if GetDispData succeeds, otherwise -1 is stored. Zero or a negative value
    ''' clears the display text and stores -1.
    ''' </summary>
    <Bindable(True), Category("Data")> Property RoleID() As Integer
        Get
            On Error Resume Next
            EnsureChildControls()
            Return modData.NZInt(hfld.Text, -1)
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            EnsureChildControls()

            If Value > 0 Then
                ' The display textbox's Text is passed ByRef, so GetDispData writes the formatted
                ' name straight into it.
                If Me.GetDispData(Value, Me.txtDisplay.Text) Then
                    hfld.Text = Value
                Else
                    hfld.Text = -1
                End If
            Else
                txtDisplay.Text = ""
                hfld.Text = -1
            End If
        End Set
    End Property ' RoleID

    <Bindable(False), Category("Data")> ReadOnly Property LoginID() As Integer
        Get
            On Error Resume Next
            EnsureChildControls()
            Return modData.NZInt(hLID.Value, -1)
        End Get
    End Property ' LoginID

    <Bindable(True), Category("Misc")> Property CookieID() As String
        Get
            On Error Resume Next
            EnsureChildControls()

            ' An unset or empty value falls back to the control's own ID, which is sent to the
            ' search page as cid.
            If ViewState("CID") Is Nothing Then Return Me.ID
            If ViewState("CID") = "" Then Return Me.ID

            Return ViewState("CID")
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            ViewState("CID") = Value
        End Set
    End Property ' CookieID

    <Bindable(True), Category("Data")> Property Type() As PickerType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Nothing from an empty ViewState converts to 0, so an unset picker behaves as
            ' PickPerson.
            Return ViewState("PickerType")

            Return PickerType.PickPerson
        End Get
        Set(ByVal Value As PickerType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerType") = Value
        End Set
    End Property ' Type

    <Bindable(True), Category("Data")> Property RetType() As PickerReturnType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' When unset this converts to 0, which is ReturnRoleID. ReturnLoginID adds "LoginID IS
            ' NOT NULL" filters in _DoSearch and is sent to the search page as ret.
            Return ViewState("PickerReturnType")

            Return PickerReturnType.ReturnRoleID
        End Get
        Set(ByVal Value As PickerReturnType)
            On Error Resume Next
            EnsureChildControls()
            ViewState("PickerReturnType") = Value
        End Set
    End Property ' RetType
#End Region

#Region " Appearance Properties "
    <Bindable(False), Category("Appearance")> ReadOnly Property HiddenFieldClientID() As String
        Get
            EnsureChildControls()
            Return Me.hfld.ClientID
        End Get
    End Property ' HiddenFieldClientID

    <Bindable(True), Category("Appearance")> ReadOnly Property Text() As String
        Get
            EnsureChildControls()
            Return Me.txtDisplay.Text
        End Get
    End Property ' Text

    <Bindable(False), Category("Appearance")> Property WindowStyle() As WindowType
        Get
            EnsureChildControls()
            ' An unset value converts to 0, which is iFrame, so OnPreRender emits the iframe
            ' script and PopUpCode appends ShowFrame() unless Popup is set.
            Return ViewState("WindowStyle")
        End Get
        Set(ByVal Value As WindowType)
            ViewState("WindowStyle") = Value
        End Set
    End Property ' WindowStyle

    <Bindable(False), Category("Appearance")> Property FrameHeight() As Integer
        Get
            EnsureChildControls()
            ' Unset sizes convert to 0 and are used as-is for both the iframe and the popup window
            ' size.
            Return ViewState("FrameHeight")
        End Get
        Set(ByVal Value As Integer)
            ViewState("FrameHeight") = Value
        End Set
    End Property ' FrameHeight

    <Bindable(False), Category("Appearance")> Property FrameWidth() As Integer
        Get
            EnsureChildControls()
            Return ViewState("FrameWidth")
        End Get
        Set(ByVal Value As Integer)
            ViewState("FrameWidth") = Value
        End Set
    End Property ' FrameWidth

    <Bindable(True), Category("Behavior")> Property ShowTextbox() As Boolean
        Get
            On Error Resume Next
            ' When unset, this returns True, and Render shows the display textbox.
            If ViewState("ShowTextbox") Is Nothing Then Return True
            Return ViewState("ShowTextbox")

            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowTextbox") = Value
        End Set
    End Property ' ShowTextbox

    <Bindable(True), Category("Behavior")> Property ShowID() As Boolean
        Get
            On Error Resume Next
            ' Unset reads as False, so " (id)" is appended to the display text and shid=1 is sent
            ' only when this is set to True.
            Return ViewState("ShowID")

            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("ShowID") = Value
        End Set
    End Property ' ShowID

    <Bindable(False), Category("Appearance")> ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return txtDisplay.ClientID
        End Get
    End Property ' TextboxClientID

    ' THESE ARE FOR IMAGE
    <Bindable(True), Category("Appearance")> Property PickerImageVisible() As Boolean
        Get
            ' The image properties skip EnsureChildControls because img and imgClear are created
            ' with the instance, before CreateChildControls adds them.
            Return img.Visible
        End Get
        Set(ByVal Value As Boolean)
            img.Visible = Value
        End Set
    End Property ' PickerImageVisible

    <Bindable(True), Category("Appearance")> Property PickerImageUrl() As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal Value As String)
            img.ImageUrl = Value
        End Set
    End Property ' PickerImageUrl

    <Bindable(True), Category("Appearance")> Property PickerImageCssClass() As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal Value As String)
            img.CssClass = Value
        End Set
    End Property ' PickerImageCssClass

    <Bindable(True), Category("Appearance")> Property PickerClearUrl() As String
        Get
            Return imgClear.ImageUrl
        End Get
        Set(ByVal Value As String)
            imgClear.ImageUrl = Value
        End Set
    End Property ' PickerClearUrl

    <Bindable(True), Category("Appearance")> Property PickerClearCssClass() As String
        Get
            Return imgClear.CssClass
        End Get
        Set(ByVal Value As String)
            imgClear.CssClass = Value
        End Set
    End Property ' PickerClearCssClass
#End Region

#Region " ViewStateProperties "
    <Bindable(True), Category("Behavior")> Property AutoPostBack() As Boolean
        Get
            ' With a linked textbox this reports True regardless of the display textbox's own
            ' setting.
            Return IIf(DataTextBox Is Nothing, txtDisplay.AutoPostBack, True)
        End Get
        Set(ByVal Value As Boolean)
            ' Turning postback off while linked forces it back on before throwing, so the control
            ' keeps posting back even if the caller catches the exception.
            If Not DataTextBox Is Nothing And Not Value Then
                txtDisplay.AutoPostBack = True
                Throw New Exception("When picker is link with a textbox, AutoPostBack must always be true")
            Else
                txtDisplay.AutoPostBack = Value
            End If
        End Set
    End Property ' AutoPostBack

    <Bindable(True), Category("Behavior")> Overrides Property Enabled() As Boolean
        Get
            ' The control reports itself as always enabled; blocking input is done through
            ' ReadOnly instead.
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Throw New Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property ' Enabled

    <Bindable(True), Category("Behavior")> Property [ReadOnly]() As Boolean
        Get
            On Error Resume Next
            ' Unset converts to False, so the picker is editable by default; Render disables the
            ' textbox and hides both buttons when this is True.
            Return ViewState("RO")

            Return True
        End Get
        Set(ByVal value As Boolean)
            ViewState("RO") = value
        End Set
    End Property ' [ReadOnly]

    ''' <summary>
    ''' Visibility is carried by the CSS display style rather than by server-side Visible, so the
    ''' markup and its hidden inputs still render and post back while hidden.
    ''' </summary>
    <Bindable(True), Category("Behavior")> Property Visible() As Boolean
        Get
            ' NOTE: Need to Override to make visible work... :S
            Return IIf(Me.Style("Display") = "none", False, True)
        End Get
        Set(ByVal value As Boolean)
            Me.Style("Display") = IIf(value, "", "none")
        End Set
    End Property ' Visible
#End Region

#Region " Search Options"
    <Bindable(True), Category("SearchOptions"), Description("Raise onChange Event upon single result return matching textbox.text")> Property DataTextBoxID() As String
        Get
            On Error Resume Next
            Return Me.ViewState("dtbID")

            Return ""
        End Get
        Set(ByVal Value As String)
            ' Clearing the cache before touching DataTextBox makes the lookup use the new ID.
            Me.ViewState("dtbID") = Value
            txtDTB = Nothing
            If Not Me.DataTextBox Is Nothing Then Me.AutoPostBack = True ' Force AutoPostback to true if searching is linked to datatestbox
        End Set
    End Property ' DataTextBoxID

    <Bindable(False), Category("SearchOptions")> ReadOnly Property DataTextBox() As WebControls.TextBox
        Get

            ' The walk moves from Parent up through each ancestor, calling FindControl at every
            ' level. Past the top, ctl becomes Nothing and the call raises an error, which jumps
            ' to StopLoop and returns Nothing. A successful find renames hDTBOC to "h" plus the
            ' textbox ID.
            On Error GoTo StopLoop

            Dim ctl As Web.UI.Control
            ctl = Me.Parent
            Do While txtDTB Is Nothing
                txtDTB = ctl.FindControl(Me.DataTextBoxID)
                ctl = ctl.Parent
                If Not txtDTB Is Nothing Then hDTBOC.ID = "h" & txtDTB.ID
            Loop
StopLoop:
            Return txtDTB
        End Get
    End Property ' DataTextBox

    <Bindable(True), Category("SearchOptions")> Property FieldName() As String
        Get
            On Error Resume Next

            ' Field names are separated by "|" and passed to _DoSearch as Field.
            Return ViewState("FN")

            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("FN") = Value
        End Set
    End Property ' FieldName

    <Bindable(True), Category("SearchOptions")> Property TableName() As tblName
        Get
            On Error Resume Next

            ' When unset this converts to 0, which is vwCtcPRoles.
            Return ViewState("TN")

            Return tblName.vwCtcPRoles
        End Get
        Set(ByVal Value As tblName)
            ViewState("TN") = Value
        End Set
    End Property ' TableName

    <Bindable(True), Category("SearchOptions")> Property CondOperator() As Matching
        Get
            On Error Resume Next

            ' When unset this converts to 0, which is LikeMatch.
            Return ViewState("CO")

            Return Matching.LikeMatch
        End Get
        Set(ByVal Value As Matching)
            ViewState("CO") = Value
        End Set
    End Property ' CondOperator

    <Bindable(True), Category("SearchOptions")> Property AutoWildCard() As Boolean
        Get
            On Error Resume Next
            If ViewState("AWC") Is Nothing Then Return True
            Return ViewState("AWC")

            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("AWC") = Value
        End Set
    End Property ' AutoWildCard

    <Bindable(True), Category("SearchOptions")> Property GroupBySearchField() As Boolean
        Get
            On Error Resume Next
            If ViewState("GBSF") Is Nothing Then Return True
            Return ViewState("GBSF")

            Return True
        End Get
        Set(ByVal Value As Boolean)
            ViewState("GBSF") = Value
        End Set
    End Property ' GroupBySearchField

    <Bindable(False), Category("SearchOptions")> Property QueryString() As String
        Get
            On Error Resume Next

            ' Appended unencoded after "&" at the end of the search page's query string.
            Return ViewState("QString")

            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("QString") = Value
        End Set
    End Property ' QueryString

    <Bindable(False), Category("SearchOptions")> Property SearchURL() As String
        Get
            On Error Resume Next

            ' Defaulted in OnInit and sent URL-encoded as Tp; ResultURL goes the same way as Bp.
            Return ViewState("SearchURL")

            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("SearchURL") = Value
        End Set
    End Property ' SearchURL
    <Bindable(False), Category("SearchOptions")> Property ResultURL() As String
        Get
            On Error Resume Next

            Return ViewState("ResultURL")

            Return ""
        End Get
        Set(ByVal Value As String)
            ViewState("ResultURL") = Value
        End Set
    End Property ' ResultURL
#End Region

#End Region

#Region " Methods "
    ''' <summary>
    ''' The script goes into the response through Response.Write at the moment of the call, not
    ''' through the page's script registration.
    ''' </summary>
    Public Sub PopUpSelection()
        _PopUpSelection()
    End Sub
    ''' <summary>
    ''' The optional defaults match the defaults of the TableName, CondOperator, AutoWildCard and
    ''' GroupBySearchField properties.
    ''' </summary>
    Public Sub DoSearch(ByVal Data As String, Optional ByVal Field As String = Nothing, Optional ByVal Table As tblName = tblName.vwCtcPRoles, Optional ByVal CondMatch As Matching = Matching.LikeMatch, Optional ByVal AddWildCard As Boolean = True, Optional ByVal GroupByField As Boolean = True)
        _DoSearch(Data, Field, Table, CondMatch, AddWildCard, GroupByField)
    End Sub

    ''' <summary>
    ''' Returns True only when iRoleID is positive and every step completes. Any error jumps to
    ''' StopCheck, leaving the result False. PickPerson shows "last name, organisation", while
    ''' PickOrganisation shows the organisation, or the last name when that is empty. ShowID appends
    ''' the id. Example: lname "Doe", orgname "Sales", id 7, ShowID True, PickPerson gives "Doe,
    ''' Sales (7)".
    ''' </summary>
    Private Function GetDispData(ByRef iRoleID As Integer, ByRef DispOutput As String) As Boolean
        Dim lname As String = ""
        Dim strLoginID As String = ""
        Dim orgname As String = ""

        On Error GoTo StopCheck

        If iRoleID > 0 Then
            connStr = connStr
            ' GetRoleDetails fills lname, strLoginID and orgname through its positional ByRef
            ' arguments.
            GetRoleDetails(iRoleID, , , , , , lname, , , , , , strLoginID, orgname)
            lname = Trim(lname)
            orgname = Trim(orgname)

            DispOutput = Trim(IIf(Type = PickerType.PickPerson, _
                    lname & IIf(Len(orgname) > 0, ", " & orgname, ""), _
                    IIf(Len(orgname) > 0, orgname, lname)) & _
                    IIf(ShowID, " (" & iRoleID & ")", ""))
            ' Get LoginID value
            hLID.Value = NZInt(strLoginID, 0)
            ' An empty login converts to 0 here, unlike the -1 used for "none" elsewhere in the
            ' control.
            GetDispData = True
            ' Keeps the linked search textbox showing the same text as the picker.
            If Not DataTextBox Is Nothing Then Me.DataTextBox.Text = DispOutput
        End If
StopCheck:
    End Function ' GetDispData
#End Region

#Region " Sub "
    ' PRE RENDER TO GO HERE AS SHOULD NOT BE CALLED EVERYTIME !!!
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        ' The script and iframe are registered under one key, and RegisterStartupScript keeps one
        ' script per type and key. As a result, several pickers on a page share one iframe, sized
        ' by the first picker's FrameHeight and FrameWidth. ShowFrame centres it: for a body
        ' height of 800 and FrameHeight 400, top is (800-400)/2 = 200.
        If Me.WindowStyle = WindowType.iFrame Then
            If Not Page.ClientScript.IsClientScriptBlockRegistered("iCtcFBTBJS") Then
                Dim strScript As String = "<script>" & _
                    "function ShowFrame() {" & _
                    "var ifr = document.getElementById('draraVelPicker');" & _
                    "ifr.style.display = 'block';" & _
                    "ifr.style.top = (document.body.clientHeight - " & Me.FrameHeight & ")/2;" & _
                    "ifr.style.left = (document.body.clientWidth - " & Me.FrameWidth & ")/2;" & _
                "}" & _
                "function HideFrame() {" & _
                    "var ifr = document.getElementById('draraVelPicker');" & _
                    "ifr.src = 'about:blank';" & _
                    "ifr.style.display = 'none';" & _
                    "ifr.style.top = -" & Me.FrameHeight & ";" & _
                    "ifr.style.left = -" & Me.FrameWidth & ";" & _
                "}</script><iframe src='about:blank' id='draraVelPicker' name='draraVelPicker' " & _
                    "height='" & Me.FrameHeight & "' " & _
                    "width='" & Me.FrameWidth & "' style='position:absolute;display:none;' frameborder='yes' scrolling='no'></iframe>"
                Page.ClientScript.RegisterStartupScript(Me.GetType, "iCtcFBTBJS", strScript)
            End If
        End If
        MyBase.OnPreRender(e)
    End Sub
    ' Width of the textbox leaves room for the picker buttons
    Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
        Dim jScript As String
        On Error Resume Next

        EnsureChildControls()

        ' Example: a Width of 300px gives a 240px textbox; percentage or other units are copied
        ' unchanged.
        If Not Me.Width.IsEmpty Then
            Select Case Me.Width.Type
                Case UnitType.Pixel
                    txtDisplay.Width = Unit.Pixel(Me.Width.Value - 60)
                Case Else
                    txtDisplay.Width = Me.Width
            End Select
        Else
            txtDisplay.Width = Me.Width
        End If
        txtDisplay.Height = Me.Height
        txtDisplay.CssClass = Me.CssClass
        If ShowTextbox Then
            txtDisplay.Style.Remove("Display")
        Else
            txtDisplay.Style.Add("Display", "None")
        End If

        If Not [ReadOnly] Then
            txtDisplay.Enabled = True

            ' object references correction for textbox link.....
            If DataTextBox Is Nothing Then
                img.ToolTip = "Click here to select a Contact"
                ' Without a linked textbox the button only opens the search window and returns
                ' false, so it never posts back.
                img.Attributes.Add("OnClick", PopUpCode() & "return false;")
            Else
                img.ToolTip = "Click here to perform search"
                ' When the linked textbox has text and the user typed since the last reset, the
                ' script returns true and the click posts back, so imgSearch_Clicked searches on
                ' the server. Otherwise it opens the search window.
                img.Attributes.Add("OnClick", "if (document.getElementById('" & _
                                   DataTextBox.ClientID & "').value != '' && document.getElementById('" & _
                                   hDTBOC.ClientID & "').value == 1) {return true;}" & PopUpCode() & "return false;")
            End If

            ' The clear button is hidden when nothing is selected or no image is set.
            If RoleID = -1 Or imgClear.ImageUrl = "" Then
                imgClear.Style.Add("Display", "None")
            Else
                imgClear.Style.Remove("Display")
            End If

            imgClear.ToolTip = "Click here to clear the textbox"
            ' Saves the old id, resets both hidden fields to -1, empties the display and hides the
            ' clear button itself.
            jScript = "var oldid = " & hfld.ClientID & ".value;" & hfld.ClientID & ".value=-1;" & _
                    txtDisplay.ClientID & ".value='';" & hLID.ClientID & ".value=-1;this.style.display='none';"
            If Not DataTextBox Is Nothing Then jScript = jScript & "document.getElementById('" & DataTextBox.ClientID & "').value='';"
            ' Posts back only when a value was really cleared. On that postback hfld differs from
            ' its previous value, so TextChanged raises OnChange.
            jScript = jScript & _
                IIf(AutoPostBack, "if (oldid != -1) {__doPostBack('" & Me.ClientID & "','');}", "") & "return false;"
            imgClear.Attributes.Add("OnClick", jScript)
        Else
            ' Setting Visible to False means neither button is rendered at all.
            txtDisplay.Enabled = False
            ' hide search button
            img.Visible = False
            imgClear.Visible = False
        End If

        MyBase.Render(output)
    End Sub ' Render

    ''' <summary>
    ''' The add order fixes the rendered order of the children. hfld and hLID start at "-1" to match
    ''' the "nothing selected" value used elsewhere. imgClear and hDTBOC get automatic IDs unless
    ''' DataTextBox renames hDTBOC.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        ' hidden field
        hfld.ID = "hfld"
        hfld.Text = "-1"
        hfld.Style.Add("Display", "None")
        Controls.Add(hfld)

        ' display text
        txtDisplay.ID = "txtDisplay"
        Controls.Add(txtDisplay)

        ' login id
        hLID.ID = "hLID"
        hLID.Value = "-1"
        Controls.Add(hLID)

        ' search image
        img.ID = "img"
        Controls.Add(img)

        Controls.Add(imgClear)

        Controls.Add(hDTBOC)
    End Sub ' CreateChildControls

    Private Sub _PopUpSelection()
        Page.Response.Write("<script>" & PopUpCode() & "</script>")
    End Sub ' PopUpSelection

    Private Function PopUpCode() As String
        ' The window name matches the iframe's name and id, draraVelPicker.
        Dim serPath As String = Current.Request.ApplicationPath.TrimEnd("/"c) & "/draraVel/Contacts/Search/FBSearch.aspx?" & PopUpQueryString()
        PopUpCode = IGWebAppSecure.Main.JSPopupWindowCall(serPath, "draraVelPicker", FrameWidth, FrameHeight, True, True, True, True)
        ' ShowFrame comes from the script emitted in OnPreRender and shows the shared iframe that
        ' the popup call targets by name.
        If WindowStyle = WindowType.iFrame Then PopUpCode &= "ShowFrame();"
    End Function ' PopUpCode

    Private Function PopUpQueryString() As String
        ' Enum values concatenate as numbers, so PickOrganisation is sent as type=1. PB=y appears
        ' only when AutoPostBack is on, and dtb is added only when a linked textbox exists.
        PopUpQueryString = _
            "tid=" & TextboxClientID & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y", "") & "&type=" & Me.Type & "&ret=" & Me.RetType & "&shid=" & IIf(ShowID, 1, 0) & "&cid=" & CookieID & "&lid=" & hLID.ClientID & "&Tp=" & HttpUtility.UrlEncode(Me.SearchURL) & "&Bp=" & HttpUtility.UrlEncode(Me.ResultURL) & _
            "&" & Me.QueryString
        If Not DataTextBox Is Nothing Then PopUpQueryString = PopUpQueryString & "&dtb=" & DataTextBox.ClientID
    End Function ' PopUpQueryString

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        ' readonly stops typing while still letting the browser post the field, which a disabled
        ' field would not.
        txtDisplay.Attributes("readonly") = "readonly"
        If Not DataTextBox Is Nothing Then
            ' The typing flag restarts at 0 on each load, so a search postback needs a fresh
            ' keystroke in the linked textbox.
            hDTBOC.Value = 0
            ' Enter in the linked textbox clicks the search button and cancels the key, so the
            ' form's default submit does not run.
            DataTextBox.Attributes.Add("onKeyDown", "if (event.keyCode == 13) {document.getElementById('" & img.ClientID & "').click();return false;}")
            DataTextBox.Attributes.Add("onKeyUp", "document.getElementById('" & hDTBOC.ClientID & "').value=1;")
        End If
    End Sub ' OnLoad

    ''' <summary>
    ''' Despite its name, this handles the hidden RoleID field, whose posted value changes after the
    ''' search page or the clear button writes to it.
    ''' </summary>
    Private Sub txtDisplay_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles hfld.TextChanged
        hDTBOC.Value = 0
        RaiseEvent OnChange(Me, e)
    End Sub ' txtDisplay_TextChanged

    Private Sub imgSearch_Clicked(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles img.Click
        If Not Me.DataTextBox Is Nothing Then
            ' CHECK FOR LENGTH
            Dim txtData As String = Me.DataTextBox.Text
            ' An empty linked textbox does nothing here; the click script opens the search window
            ' in that case.
            If Len(txtData) > 0 Then
                DoSearch(txtData, FieldName, TableName, CondOperator, AutoWildCard, GroupBySearchField)
            End If
        End If
    End Sub ' imgSearch_Clicked

    ''' <summary>
    ''' With LIKE and wildcards, tblCtcRoleData search data is wrapped in % signs. For the
    ''' other tables, each "|"-separated field name goes through MakeFieldNameSafe. With an
    ''' exact match or no wildcard, Field is used unchanged.
    ''' </summary>
    Private Sub _DoSearch(ByVal Data As String, ByVal Field As String, ByVal Table As tblName, ByVal CondMatch As Matching, ByVal AddWildCard As Boolean, ByVal GroupByField As Boolean)
        Dim sWhere As String = ""
        Dim operator1 As String = "="
        Dim fldName As String
        Dim fldNos As String
        Dim iNo As Integer
        Dim strSQL As String
        Dim strQString As String

        ' ExactMatch keeps "="; only LikeMatch switches to LIKE, and only LIKE with wildcards
        ' applies the rewrites below.
        If CondMatch = Matching.LikeMatch Then
            operator1 = "LIKE"
            If AddWildCard Then
                If Table = tblName.tblCtcRoleData Then
                    Data = "%" & Data & "%"
                Else
                    ' Make sure all the field names are safe
                    fldNos = ""
                    ' Example: "Name|City" builds "|Name'|City'" with each part passed through
                    ' MakeFieldNameSafe, and Mid from position 2 drops the leading "|".
                    For Each fldName In Split(Field, "|")
                        fldNos &= "|" & IGWebAppSecure.Main.MakeFieldNameSafe(fldName) ' APPEND THE MAIN FIELDS
                    Next
                    Field = Mid(fldNos, 2)
                End If
            End If
        End If

        Select Case Table
            Case tblName.vwCtcPRoles
                ' An empty Field leaves sWhere empty, so nothing is searched. GROUP BY uses the
                ' same field list with "|" turned into ", ".
                If Len(Field) > 0 Then
                    sWhere = GetStrWhere(Split(Field, "|"), Data, CondMatch, AddWildCard, True, DBType.DBStringN, False) & _
                                IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & _
                                IIf(GroupByField, " GROUP BY " & Replace(Field, "|", ", "), "") ' NOTE : MAKE SURE NOT COMBINING...
                End If
            Case tblName.tblCtcRoleData
                ' With GroupByField the sub-select keeps MAX(RoleID) for each matching field name
                ' and data pair.
                sWhere = _
                    "vwCtcPRoles.RoleID IN " & _
                    "(SELECT " & IIf(GroupByField, "MAX(RoleID)", "RoleID") & " " & _
                        "FROM tblCtcRoleData " & _
                        "WHERE FieldName " & operator1 & " " & SQLQuotes2(Field, DBType.DBStringN) & " " & _
                        "AND FieldData " & operator1 & " " & SQLQuotes2(Data, DBType.DBStringN) & _
                        IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & _
                        IIf(GroupByField, " GROUP BY FieldName, FieldData", "") & _
                ")"
            Case tblName.tblCtcRoleTags
                ' Tags are matched on Data alone; Field is not used for this table.
                sWhere = _
                    "vwCtcPRoles.RoleID IN " & _
                    "(SELECT " & IIf(GroupByField, "MAX(RoleID)", "RoleID") & " " & _
                        "FROM tblCtcRoleTags " & _
                        "WHERE TagName " & operator1 & " " & SQLQuotes2(Data, DBType.DBStringN) & _
                        IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & _
                        IIf(GroupByField, " GROUP BY TagName", "") & _
                    ")"

        End Select
        ' Only a built condition reaches the database.
        If Len(sWhere) > 0 Then
            ' GO THROUGH SQL
            ' clear the shortlist
            ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID() & " AND (SearchID > 0 OR SearchID = -1)", 240, False, "")
            ' see if only one record returned...
            strSQL = _
                "INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID) " & _
                "(SELECT " & IGWebAppSecure.Main.GetCurrentLoginID() & ", " & IIf(Table = tblName.vwCtcPRoles And GroupByField, "MAX(vwCtcPRoles.RoleID)", "vwCtcPRoles.RoleID") & ", 1 FROM vwCtcPRoles WHERE " & sWhere & ")"
            ' The new rows get SearchID 1, and iNo is taken as the number of rows the insert
            ' affected.
            iNo = ExecSQLNonQuery(strSQL, 240, False, "")
            If iNo = 1 Then
                ' if 1 record, get value
                Me.hDTBOC.Value = 0
                ' GetNextNo2's result minus one is used as the single matching RoleID. Assigning
                ' RoleID runs the setter, which calls GetDispData to fill the display.
                RoleID = GetNextNo2("RoleID", "tblCtcShortlist", "WHERE SearchID = 1 AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID()) - 1
                ' remove from shortlist as no longer needed
                ExecSQLNonQuery("DELETE FROM tblCtcShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID(), 240, False, "")
                ' A server-side assignment to hfld does not raise TextChanged, so OnChange is
                ' raised directly here.
                RaiseEvent OnChange(Me, System.EventArgs.Empty)
            Else
                ' otherwise display search results
                strQString = Current.Request.ApplicationPath.TrimEnd("/"c) & "/draraVel/Contacts/Search/FBSearch.aspx?tp=SearchURL.aspx&bp=ResultURL.aspx&gsid=1&" & PopUpQueryString()
                Current.Response.Write("<script>" & IGWebAppSecure.Main.JSPopupWindowCall(strQString, "draraVelPicker", FrameWidth, FrameHeight, True, True, True, True) & "</script>")
            End If
        End If
    End Sub ' DoSearch

#End Region

#Region "events"
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        ' Child controls are created here, before ViewState and postback data load.
        ' CausesValidation is off so the picker buttons do not trigger page validators.
        EnsureChildControls()
        img.CausesValidation = False
        imgClear.CausesValidation = False

        If Not System.Web.HttpContext.Current Is Nothing Then
            ' SET PROPERTIES TO DEFAULT
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = Current.Session("SkinPath") & "/images/find.gif"
            If Len(imgClear.ImageUrl) = 0 Then imgClear.ImageUrl = Current.Session("SkinPath") & "/images/closex.gif"
        Else
            If Len(img.ImageUrl) = 0 Then img.ImageUrl = "~/styles/default/images/find.gif"
            If Len(imgClear.ImageUrl) = 0 Then imgClear.ImageUrl = "~/styles/default/images/closex.gif"
        End If

        ' Fills defaults only when nothing was set, so markup values win.
        If Len(Me.SearchURL) = 0 Then Me.SearchURL = "SearchURL.aspx"
        If Len(Me.ResultURL) = 0 Then Me.ResultURL = "ResultURL.aspx"
    End Sub
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Chooses the search source in _DoSearch; the first member, 0, is what an unset TableName
    ''' reads as.
    ''' </summary>
    Public Enum tblName
        vwCtcPRoles
        tblCtcRoleData
        tblCtcRoleTags
    End Enum ' tblName

    Public Enum Matching
        LikeMatch
        ExactMatch
    End Enum ' Matching

    ''' <summary>
    ''' Governs the display order in GetDispData and is sent to the search page as type.
    ''' </summary>
    Public Enum PickerType As Integer
        PickPerson
        PickOrganisation
    End Enum ' PickerType

    Public Enum PickerReturnType As Integer
        ReturnRoleID
        ReturnLoginID
    End Enum ' PickerReturnType

    ''' <summary>
    ''' iFrame shows the shared frame from OnPreRender; Popup skips ShowFrame and the frame script.
    ''' </summary>
    Public Enum WindowType As Integer
        iFrame
        Popup
    End Enum ' WindowType
#End Region

End Class ' draraVelPickerFBTB

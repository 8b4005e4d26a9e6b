Imports System.Web.UI, System.Web.UI.WebControls, System.Web.UI.HtmlControls
Imports System.ComponentModel
Imports System.Web, IGWebAppSecure, IGWebAppSecure.Main, draraVel.Main
Imports System.Configuration

''' <summary>
''' Composite picker control. The hidden text box hfld holds the selected RoleID, with "-1" meaning
''' nothing is selected. txtDisplay shows the readable name, and hLID holds the login id. img either
''' opens the search popup or runs a server search. imgClear resets the selection in the browser.
''' imgAdd opens the add-contact page. When DataTextBoxID names a text box elsewhere on the page,
''' typing there and pressing Enter or clicking img runs _DoSearch. One match is selected directly,
''' and otherwise the popup opens.
''' </summary>
<DefaultProperty("RoleID"), ToolboxData("<{0}:draraVelPickerTextBox Runat=Server></{0}:draraVelPickerTextBox>")> _
Public Class draraVelPickerTextBox : Inherits WebControl : Implements INamingContainer

    ' public variables
    Public Enum PickerType
        ''' <summary>
        ''' Sent to the popup as its integer value in the type parameter, so PickPerson is 0 and
        ''' PickOrganisation is 1. It also decides which name comes first in GetDispData.
        ''' </summary>
        PickPerson
        PickOrganisation
    End Enum

    ''' <summary>
    ''' Sent to the popup as the ret parameter. ReturnLoginID hides the add button and limits server
    ''' searches to rows whose LoginID is not NULL.
    ''' </summary>
    Public Enum PickerReturnType
        ReturnRoleID
        ReturnLoginID
    End Enum

    ''' <summary>
    ''' LikeMatch builds SQL LIKE conditions and allows wildcards. ExactMatch builds "=" conditions.
    ''' </summary>
    Public Enum Matching
        LikeMatch
        ExactMatch
    End Enum

    ''' <summary>
    ''' Each value selects one branch of the WHERE clause built in _DoSearch.
    ''' </summary>
    Public Enum tblName
        vwCtcPRoles
        tblCtcRoleData
        tblCtcRoleTags
    End Enum

    ' private variables
    Private WithEvents hfld As New TextBox()
    ''' <summary>
    ''' Shows the selected contact's text. OnLoad sets a readonly HTML attribute on it, so only code
    ''' or the popup fills it.
    ''' </summary>
    Private txtDisplay As New TextBox()
    ''' <summary>
    ''' Cache for the DataTextBox lookup. Setting DataTextBoxID clears it so the lookup runs again.
    ''' </summary>
    Private txtDTB As TextBox
    ''' <summary>
    ''' Typed-since-last-search flag. Key-up in the linked text box sets it to 1 in the browser. The
    ''' server resets it to 0 on load, after a selection change and after a single-match search.
    ''' img's click script posts back only while it is 1.
    ''' </summary>
    Private hDTBOC As New HtmlInputHidden()

    ''' <summary>
    ''' Login id of the selected contact, with "-1" meaning none. GetDispData fills it, and the
    ''' popup receives its client ID as lid.
    ''' </summary>
    Private hLID As New HtmlInputHidden()

    ''' <summary>
    ''' Declared WithEvents so imgSearch_Clicked receives its server Click after the click script
    ''' lets the postback through.
    ''' </summary>
    Private WithEvents img As New ImageButton()
    Private imgClear As New ImageButton()
    ''' <summary>
    ''' Add-contact button. Render makes it open AddNewPerson.aspx as a popup, with the same query
    ''' string the search popup receives.
    ''' </summary>
    Private imgAdd As New RedirectImageButton()

    ''' <summary>
    ''' Read when the control is constructed, so a missing BizSense connection string entry makes
    ''' construction fail.
    ''' </summary>
    Private connStr As String = ConfigurationManager.ConnectionStrings("BizSense").ConnectionString

    ' events
    Public Event OnChange As EventHandler

    ' DATA BOUND PROPERTIES

    <Bindable(True), Category("Data")>
    Public Property RoleID() As Integer
        Get
            ' Errors are ignored. If the Return expression itself raises, execution resumes past
            ' it and the getter yields 0, the Integer default.
            On Error Resume Next
            EnsureChildControls()
            Return NZInt(hfld.Text, -1)
        End Get
        Set(ByVal Value As Integer)
            On Error Resume Next
            EnsureChildControls()
            ' Any value of 0 or below clears the display and stores -1. For example, RoleID = -5
            ' leaves hfld at "-1" and the text box empty.
            If Value > 0 Then
                ' txtDisplay.Text is passed ByRef, so VB copies the text built by GetDispData back
                ' into the property. A failed lookup stores -1 but can leave the previous display
                ' text.
                If GetDispData(Value, txtDisplay.Text) Then
                    ' Storing a value that differs from the posted one makes hfld raise
                    ' TextChanged on the next postback, which becomes OnChange.
                    hfld.Text = Value
                Else
                    hfld.Text = -1
                End If
            Else
                txtDisplay.Text = ""
                hfld.Text = -1
            End If
        End Set
    End Property

    <Bindable(False), Category("Data")>
    Public ReadOnly Property LoginID() As Integer
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Reads the hidden input that GetDispData or the popup script last wrote. "-1" means
            ' no contact is selected.
            Return NZInt(hLID.Value, -1)
        End Get
    End Property

    <Bindable(True), Category("Misc")>
    Public Property CookieID() As String
        Get
            On Error Resume Next
            EnsureChildControls()
            ' Falls back to the control's ID when no value is stored or the stored value is empty.
            ' The result is sent to the popup as cid.
            If Me.ViewState("CID") Is Nothing Then
                Return Me.ID
            ElseIf Me.ViewState("CID") = "" Then
                Return Me.ID
            Else
                Return Me.ViewState("CID")
            End If
        End Get
        Set(ByVal Value As String)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("CID") = Value
        End Set
    End Property

    <Bindable(True), Category("Data")>
    Public Property Type() As PickerType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset ViewState entry converts to the enum's zero value, so the default is
            ' PickPerson.
            Return Me.ViewState("PickerType")
            Return PickerType.PickPerson
        End Get
        Set(ByVal Value As PickerType)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("PickerType") = Value
        End Set
    End Property

    <Bindable(True), Category("Data")>
    Public Property RetType() As PickerReturnType
        Get
            On Error Resume Next
            EnsureChildControls()
            ' An unset entry converts to zero, so the default is ReturnRoleID.
            Return Me.ViewState("PickerReturnType")
            Return PickerReturnType.ReturnRoleID
        End Get
        Set(ByVal Value As PickerReturnType)
            On Error Resume Next
            EnsureChildControls()
            Me.ViewState("PickerReturnType") = Value
        End Set
    End Property

    <Bindable(False), Category("Appearance")>
    Public ReadOnly Property HiddenFieldClientID() As String
        Get
            ' Passed to the popup as hid, so the popup can find the field to write the chosen
            ' RoleID into.
            EnsureChildControls()
            Return hfld.ClientID
        End Get
    End Property

    <Bindable(True), Category("Appearance")>
    Public ReadOnly Property Text() As String
        Get
            EnsureChildControls()
            Return txtDisplay.Text
        End Get
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property ShowTextbox() As Boolean
        Get
            On Error Resume Next
            ' Defaults to True when never set. Hiding uses CSS in Render, so the box still posts
            ' its value.
            If ViewState("ShowTextbox") Is Nothing Then Return True
            Return ViewState("ShowTextbox")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowTextbox") = Value
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property ShowID() As Boolean
        Get
            On Error Resume Next
            ' An unset entry converts to False, so the "(id)" suffix appears only when ShowID is
            ' set explicitly.
            Return ViewState("ShowID")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("ShowID") = Value
        End Set
    End Property

    <Bindable(False), Category("Appearance")>
    Public ReadOnly Property TextboxClientID() As String
        Get
            EnsureChildControls()
            Return txtDisplay.ClientID
        End Get
    End Property

    ' Display Picker (selected item) Properties
    <Bindable(True), Category("Appearance")>
    Public Property PickerImageVisible() As Boolean
        Get
            Return img.Visible
        End Get
        Set(ByVal Value As Boolean)
            img.Visible = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerImageUrl() As String
        Get
            Return img.ImageUrl
        End Get
        Set(ByVal Value As String)
            img.ImageUrl = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerImageCssClass() As String
        Get
            Return img.CssClass
        End Get
        Set(ByVal Value As String)
            img.CssClass = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerClearUrl() As String
        Get
            Return imgClear.ImageUrl
        End Get
        Set(ByVal Value As String)
            imgClear.ImageUrl = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerClearCssClass() As String
        Get
            Return imgClear.CssClass
        End Get
        Set(ByVal Value As String)
            imgClear.CssClass = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerAddUrl() As String
        Get
            Return imgAdd.ImageUrl
        End Get
        Set(ByVal Value As String)
            imgAdd.ImageUrl = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerAddCssClass() As String
        Get
            Return imgAdd.CssClass
        End Get
        Set(ByVal Value As String)
            imgAdd.CssClass = Value
        End Set
    End Property

    <Bindable(True), Category("Appearance")>
    Public Property PickerAddVisible() As Boolean
        Get
            ' Reports False whenever RetType is ReturnLoginID, whatever was assigned. Render reads
            ' this getter to decide whether to wire the add popup.
            Return IIf(RetType = PickerReturnType.ReturnLoginID, False, imgAdd.Visible)
        End Get
        Set(ByVal Value As Boolean)
            imgAdd.Visible = Value
        End Set
    End Property

    <Bindable(False), Category("Appearance")>
    Public Property PickerAddPHeight() As Integer
        Get
            ' Zero means not set. OnInit then supplies 570 for the height and 915 for the width.
            Return imgAdd.PHeight
        End Get
        Set(ByVal Value As Integer)
            imgAdd.PHeight = Value
        End Set
    End Property

    <Bindable(False), Category("Appearance")>
    Public Property PickerAddPWidth() As Integer
        Get
            Return imgAdd.PWidth
        End Get
        Set(ByVal Value As Integer)
            imgAdd.PWidth = Value
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property AutoPostBack() As Boolean
        Get
            ' Reports True whenever a linked DataTextBox is found, because the search result has
            ' to come back through a postback.
            Return IIf(DataTextBox Is Nothing, txtDisplay.AutoPostBack, True)
        End Get
        Set(ByVal Value As Boolean)
            ' Both operands of And are evaluated, so DataTextBox is resolved on every assignment.
            ' Assigning False while a text box is linked forces True and then throws.
            If DataTextBox IsNot Nothing And Value = False Then
                txtDisplay.AutoPostBack = True
                Throw New System.Exception("When picker is link with a textbox, AutoPostBack must always be true")
            Else
                txtDisplay.AutoPostBack = Value
            End If
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Overrides Property Enabled() As Boolean
        Get
            ' Always True. The ReadOnly property is used to lock the control instead.
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Throw New System.Exception("Cannot disable control - this behaviour is by design")
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Property [ReadOnly]() As Boolean
        Get
            On Error Resume Next
            ' An unset entry converts to False, so the control is editable by default.
            Return ViewState("RO")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("RO") = Value
        End Set
    End Property

    <Bindable(True), Category("Behavior")>
    Public Overloads Property Visible() As Boolean
        Get
            ' Shadows the base Visible and hides the control with CSS display only, so it still
            ' renders and posts back. Code that holds the control as a WebControl still reaches
            ' the base property.
            Return IIf(Style("Display") = "none", False, True)
        End Get
        Set(ByVal Value As Boolean)
            Style("Display") = IIf(Value, "", "none")
        End Set
    End Property

    ' search options
    <Bindable(True), Category("SearchOptions"), Description("Raise onChange Event upon single result return matching textbox.text")>
    Public Property DataTextBoxID() As String
        Get
            On Error Resume Next
            Return ViewState("dtbID")
            Return ""
        End Get
        Set(ByVal Value As String)
            ' Clearing the cache makes the next DataTextBox read search again. If a text box is
            ' found, AutoPostBack is forced on.
            Me.ViewState("dtbID") = Value
            txtDTB = Nothing
            If DataTextBox IsNot Nothing Then
                AutoPostBack = True
            End If
        End Set
    End Property

    <Bindable(False), Category("SearchOptions")>
    Public ReadOnly Property DataTextBox As TextBox
        Get
            ' Calls FindControl on each ancestor in turn until the text box is found. When the
            ' walk passes the top, ctrlP is Nothing and the next call raises, so the error handler
            ' returns Nothing. When found, the flag input is named "h" plus the text box's ID, for
            ' example "htxtName".
            On Error GoTo L0
            Dim ctrlP As Control = Parent
            While txtDTB Is Nothing
                txtDTB = CType(ctrlP.FindControl(DataTextBoxID), TextBox)
                ctrlP = ctrlP.Parent

                If txtDTB IsNot Nothing Then
                    hDTBOC.ID = "h" & txtDTB.ID
                End If
            End While
L0:
            Return txtDTB
        End Get
    End Property

    <Bindable(True), Category("SearchOptions")>
    Public Property FieldName() As String
        Get
            On Error Resume Next
            ' Pipe-separated list of column names, such as "FirstName|Surname". _DoSearch splits
            ' it on "|".
            Return ViewState("FN")
            Return ""
        End Get
        Set(ByVal Value As String)
            Me.ViewState("FN") = Value
        End Set
    End Property

    <Bindable(True), Category("SearchOptions")>
    Public Property TableName() As tblName
        Get
            On Error Resume Next
            ' An unset entry converts to vwCtcPRoles.
            Return ViewState("TN")
            Return tblName.vwCtcPRoles
        End Get
        Set(ByVal Value As tblName)
            Me.ViewState("TN") = Value
        End Set
    End Property

    <Bindable(True), Category("SearchOptions")>
    Public Property CondOperator() As Matching
        Get
            On Error Resume Next
            Return ViewState("CO")
            Return Matching.LikeMatch
        End Get
        Set(ByVal Value As Matching)
            Me.ViewState("CO") = Value
        End Set
    End Property

    <Bindable(True), Category("SearchOptions")>
    Public Property AutoWildCard() As Boolean
        Get
            On Error Resume Next
            ' Defaults to True when never set.
            If ViewState("AWC") Is Nothing Then Return True
            Return ViewState("AWC")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("AWC") = Value
        End Set
    End Property

    <Bindable(True), Category("SearchOptions")>
    Public Property GroupBySearchField() As Boolean
        Get
            On Error Resume Next
            ' Defaults to True when never set.
            If ViewState("GBSF") Is Nothing Then Return True
            Return ViewState("GBSF")
            Return True
        End Get
        Set(ByVal Value As Boolean)
            Me.ViewState("GBSF") = Value
        End Set
    End Property

    <Bindable(False), Category("SearchOptions")>
    Public Property QueryString() As String
        Get
            On Error Resume Next
            Return ViewState("QString")
            Return ""
        End Get
        Set(ByVal Value As String)
            Me.ViewState("QString") = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the popup script straight into the response, outside the control's rendered markup.
    ''' </summary>
    Public Sub PopUpSelection()
        _PopUpSelection()
    End Sub
    ''' <summary>
    ''' Public entry point with its own defaults. imgSearch_Clicked instead passes the control's
    ''' search properties.
    ''' </summary>
    Public Sub DoSearch(ByVal Data As String, Optional ByVal Field As String = Nothing, Optional ByVal Table As tblName = tblName.vwCtcPRoles, Optional ByVal CondMatch As Matching = Matching.LikeMatch, Optional ByVal AddWildCard As Boolean = True, Optional ByVal GroupByField As Boolean = True)
        _DoSearch(Data, Field, Table, CondMatch, AddWildCard, GroupByField)
    End Sub

    ''' <summary>
    ''' Returns True once the display text and login id are set. It returns False when iRoleID is 0
    ''' or below, and also when an error occurs first, since the handler exits with the default
    ''' result.
    ''' </summary>
    Private Function GetDispData(ByRef iRoleID As Integer, ByRef DispOutput As String) As Boolean
        On Error GoTo L0
        If iRoleID <= 0 Then
            Exit Function
        End If
        Dim sPerson As String = ""
        Dim strLID As String = ""
        Dim sOrg As String = ""

        ' Only the person name, login id and organisation outputs of GetRoleDetails are used here.
        GetRoleDetails(iRoleID, , , , , , sPerson, , , , , , strLID, sOrg)
        sPerson = Trim(sPerson)
        sOrg = Trim(sOrg)
        ' Worked example with person "P", organisation "O" and ShowID on for role 42. PickPerson
        ' gives "P, O (42)". PickOrganisation gives "O (42)", falling back to "P (42)" when the
        ' organisation is empty.
        DispOutput = Trim(IIf(Me.Type = PickerType.PickPerson, sPerson & IIf(Len(sOrg) > 0, ", " & sOrg, ""), IIf(Len(sOrg) > 0, sOrg, sPerson)) & IIf(ShowID, " (" & iRoleID & ")", ""))

        ' assign lid
        hLID.Value = NZInt(strLID)

        ' success
        GetDispData = True

        ' Mirrors the chosen contact into the linked search box, so the box shows what was
        ' selected.
        If Me.DataTextBox IsNot Nothing Then
            Me.DataTextBox.Text = DispOutput
        End If
L0:
        Exit Function
    End Function

    Protected Overrides Sub Render(ByVal output As HtmlTextWriter)
        On Error Resume Next
        EnsureChildControls()

        ' width for picker is calculated as total width = picker's width
        Dim onclick As String
        ' Width covers the whole picker. For pixel widths the text box gets 60px less to leave
        ' room for the buttons, so 300px becomes 240px. Other unit types pass through unchanged.
        If Not Width.IsEmpty Then
            Select Case Width.Type()
                Case UnitType.Pixel
                    txtDisplay.Width = Unit.Pixel(CInt(Width.Value - 60))
                Case Else
                    txtDisplay.Width = Width
            End Select
        Else
            txtDisplay.Width = Width
        End If
        txtDisplay.Height = Height
        txtDisplay.CssClass = CssClass

        ' show/hide textbox
        If ShowTextbox Then
            ' Hidden with CSS rather than Visible, so the value is still rendered and posted.
            txtDisplay.Style.Remove("Display")
        Else
            txtDisplay.Style.Add("Display", "None")
        End If

        ' disable textbox or change to hyperlink
        If Me.ReadOnly = False Then
            ' allow textbox to receive focus even if disabled for key shortcuts
            txtDisplay.Enabled = True

            ' imgSearch
            If DataTextBox Is Nothing Then
                ' Without a linked text box, the click only opens the popup in the browser, and
                ' "return false" cancels the postback.
                img.ToolTip = "Click here to select a Contact"
                img.Attributes.Add("OnClick", PopUpCode() & "return false;")
            Else
                img.ToolTip = "Click here to perform search"
                ' Posts back to run the server search only when the linked box is non-empty and
                ' its flag input reads 1. Otherwise it opens the popup as usual.
                img.Attributes.Add("OnClick", "if (" & "document.getElementById('" & DataTextBox.ClientID & "'" & ").value != '' && " & "document.getElementById('" & hDTBOC.ClientID & "'" & ").value == 1) {return true;}" & PopUpCode() & "return false;")
            End If

            ' imgAdd
            imgAdd.ToolTip = "Click here to add new contact"
            ' Reads the getter, so the add popup is never wired when RetType is ReturnLoginID.
            If PickerAddVisible = True Then
                imgAdd.Redirect = True
                imgAdd.AutoPostBack = False
                ' Gets the same query string as the search popup, so the add page receives the
                ' same field IDs.
                imgAdd.URL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/draraVel/Contacts/AddNewPerson.aspx?" & PopUpQueryString()
                imgAdd.IsPopup = True
                imgAdd.Resizable = True
                imgAdd.Scrollable = True
                imgAdd.Statusbar = True
            End If

            ' imgClear
            If RoleID = -1 Or imgClear.ImageUrl = "" Then
                ' Nothing to clear when no role is selected, and nothing to show when there is no
                ' image.
                imgClear.Style.Add("Display", "None")
            Else
                imgClear.Style.Remove("Display")
            End If
            imgClear.ToolTip = "Click here to clear the textbox"
            ' Runs entirely in the browser. It keeps the old id, resets hfld and hLID to -1,
            ' empties the display and hides the clear button. The bare ClientID names depend on
            ' the browser resolving element IDs as global names.
            onclick = "var oldid = " & hfld.ClientID & ".value;" & hfld.ClientID & ".value=-1;" & txtDisplay.ClientID & ".value='';" & hLID.ClientID & ".value=-1;this.style.display='none';"

            ' clear datatextbox
            If DataTextBox IsNot Nothing Then
                onclick &= "document.getElementById('" & DataTextBox.ClientID & "').value='';"
            End If

            ' postback (impt for datasource to change)
            onclick &= IIf(AutoPostBack, "if (oldid != -1) {__doPostBack('" & Me.ClientID & "','');}", "") & "return false;"
            ' The script posts back only when AutoPostBack is on and something was selected
            ' before. Because hfld's posted value then differs, its TextChanged handler raises
            ' OnChange on the server.
            imgClear.Attributes.Add("OnClick", onclick)
        Else
            ' disable textbox and display corresponding links
            txtDisplay.Enabled = False
            ' Only the search and clear buttons are hidden. The add button keeps whatever Visible
            ' setting it has.
            img.Visible = False
            imgClear.Visible = False
        End If

        MyBase.Render(output)
    End Sub

    ' OVERRIDES
    Protected Overrides Sub CreateChildControls()
        ' hfld
        hfld.ID = "hfld"
        ' A CSS-hidden TextBox is used so that ASP.NET raises TextChanged when the popup or the
        ' clear script changes its value. "-1" is the no-selection value that RoleID reads back.
        hfld.Text = "-1"
        hfld.Style.Add("Display", "None")
        Me.Controls.Add(hfld)

        ' txtdisplay
        txtDisplay.ID = "txtDisplay"
        ' Added before the buttons, so it renders ahead of them.
        Me.Controls.Add(txtDisplay)

        ' hLID
        hLID.ID = "hLID"
        ' Starts at "-1" to match hfld until a contact is chosen.
        hLID.Value = "-1"
        Me.Controls.Add(hLID)

        ' img
        img.ID = "img"

        ' imgAdd
        imgAdd.ID = "imgadd"

        ' add controls
        Me.Controls.Add(img)
        ' imgAdd and imgClear are added unconditionally. Visibility and styling are applied later
        ' in Render and OnInit.
        Me.Controls.Add(imgAdd)
        Me.Controls.Add(imgClear)
        ' Added last. Its ID is only assigned when DataTextBox first resolves the linked text box.
        Me.Controls.Add(hDTBOC)
    End Sub

    ' FUNCTION
    Private Sub _PopUpSelection()
        ' Response.Write sends the script at the moment of the call, ahead of the rendered page,
        ' so the popup opens as the page loads.
        Page.Response.Write("<script>" & PopUpCode() & "</script>")
    End Sub

    Private Function PopUpCode() As String
        Dim url As String
        Dim code As String
        ' The add button's client ID is passed as addid, alongside the fields from
        ' PopUpQueryString.
        url = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/draraVel/Contacts/Search/Search.aspx?tp=LSPicker.aspx&bp=LSResult.aspx&" & PopUpQueryString() & "&addid=" & imgAdd.ClientID
        ' Opens an 800 by 550 window named draraVelPicker.
        code = JSPopupWindowCall(url, "draraVelPicker", 800, 550, True, True, True, True)
        Return code
    End Function

    Private Function PopUpQueryString() As String
        ' Enums are written as integers. For example, PickOrganisation with ReturnLoginID gives
        ' "&type=1&ret=1". ShowID becomes shid=1 or 0, and PB=y appears only while AutoPostBack is
        ' True.
        PopUpQueryString = "tid=" & TextboxClientID & "&hid=" & HiddenFieldClientID & IIf(AutoPostBack, "&PB=y", "") & "&type=" & Type & "&ret=" & RetType & "&shid=" & IIf(ShowID, 1, 0) & "&cid=" & CookieID & "&lid=" & hLID.ClientID
        If DataTextBox IsNot Nothing Then
            PopUpQueryString &= "&dtb=" & DataTextBox.ClientID
        End If
    End Function

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        MyBase.OnLoad(e)
        ' An HTML readonly attribute blocks typing but keeps the posted value. The ASP.NET
        ' ReadOnly property would discard values that the popup script writes.
        txtDisplay.Attributes("readonly") = "readonly"

        ' DATATEXTBOX EVENTS
        If DataTextBox IsNot Nothing Then
            ' Resets the typed flag on every load. Key-up sets it to 1 again, and Enter clicks img
            ' instead of submitting the form.
            hDTBOC.Value = 0
            DataTextBox.Attributes.Add("onKeyDown", "if (event.keyCode == 13) {document.getElementById('" & img.ClientID & "').click();return false;}")
            DataTextBox.Attributes.Add("onKeyUp", "document.getElementById('" & hDTBOC.ClientID & "').value=1;")
        End If
    End Sub

    ''' <summary>
    ''' Despite its name, this handles hfld's TextChanged, which fires when the selected RoleID
    ''' changed in the browser. It clears the typed flag and raises OnChange.
    ''' </summary>
    Private Sub txtDisplay_TextChanged(sender As Object, e As EventArgs) Handles hfld.TextChanged
        hDTBOC.Value = 0
        RaiseEvent OnChange(Me, e)
    End Sub

    ''' <summary>
    ''' A server search runs only for a linked text box that contains text. Empty input does
    ''' nothing.
    ''' </summary>
    Private Sub imgSearch_Clicked(sender As Object, e As ImageClickEventArgs) Handles img.Click
        If DataTextBox IsNot Nothing Then
            Dim strData As String = DataTextBox.Text
            If Len(strData) > 0 Then
                DoSearch(strData, FieldName, TableName, CondOperator, AutoWildCard, GroupBySearchField)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds a WHERE clause over vwCtcPRoles and fills tblCtcShortlist with the current login's
    ''' matches. One match is selected directly, and otherwise the popup opens on that shortlist.
    ''' </summary>
    Private Sub _DoSearch(ByVal strData As String, ByVal strField As String, ByVal eTable As tblName, ByVal eCondMatch As Matching, ByVal bAddWildCard As Boolean, ByVal bGroupByField As Boolean)
        Dim strWhere As String = ""

        ' prepare where clause
        Dim strOperator As String = "="
        Dim iGetRet, i As Integer
        Dim strSQLNonQuery, strURL As String
        ' Wildcards apply only to LIKE searches. For tblCtcRoleData the value is wrapped in "%",
        ' for example "smi" becomes "%smi%". For other tables, each pipe part of the field list
        ' goes through MakeFieldNameSafe and the parts are rejoined. Mid drops the leading "|".
        If eCondMatch = Matching.LikeMatch Then
            strOperator = "LIKE"
            If bAddWildCard Then
                If eTable = tblName.tblCtcRoleData Then
                    strData = "%" & strData & "%"
                Else
                    Dim strSplit As String, strTempField As String = ""
                    Dim sSplit() As String = Split(strField, "|")
                    For Each strSplit In sSplit
                        strTempField &= "|" & MakeFieldNameSafe(strSplit)
                    Next
                    strField = Mid(strTempField, 2)
                End If
            End If
        End If

        ' prepare tquery
        Select Case eTable
            ' An empty field list leaves strWhere empty, so the search does nothing. Grouping
            ' appends " GROUP BY A, B" for fields "A|B", and the INSERT then selects MAX(RoleID)
            ' per group.
            Case tblName.vwCtcPRoles
                If Len(strField) > 0 Then
                    strWhere = GetStrWhere(Split(strField, "|"), strData, eCondMatch, bAddWildCard, True, modData.DBType.DBStringN, False) & IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & IIf(bGroupByField, " GROUP BY " & Replace(strField, "|", ", "), "")
                End If
            Case tblName.tblCtcRoleData
                ' FieldName and FieldData are compared with the same operator. With grouping,
                ' MAX(RoleID) keeps one role per distinct name and value pair.
                strWhere = "vwCtcPRoles.RoleID IN (SELECT " & IIf(bGroupByField, "MAX(RoleID)", "RoleID") & " FROM tblCtcRoleData WHERE FieldName " & strOperator & " " & SQLQuotes2(strField, modData.DBType.DBStringN) & " AND FieldData " & strOperator & " " & SQLQuotes2(strData, modData.DBType.DBStringN) & IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & IIf(bGroupByField, " GROUP BY FieldName, FieldData", "") & ")"
            Case tblName.tblCtcRoleTags
                ' Matches tag names. With grouping, one role is kept per distinct tag.
                strWhere = "vwCtcPRoles.RoleID IN (SELECT " & IIf(bGroupByField, "MAX(RoleID)", "RoleID") & " FROM tblCtcRoleTags WHERE TagName " & strOperator & " " & SQLQuotes2(strData, modData.DBType.DBStringN) & IIf(RetType = PickerReturnType.ReturnLoginID, " AND vwCtcPRoles.LoginID IS NOT NULL", "") & IIf(bGroupByField, " GROUP BY TagName", "") & ")"
        End Select

        ' create temp data search
        If Len(strWhere) Then
            ' clear current shortlist
            strSQLNonQuery = "DELETE FROM tblCtcShortlist WHERE LoginID = " & GetCurrentLoginID() & " AND (SearchID > 0 OR SearchID = -1)"
            ' Clears this login's earlier rows with SearchID above 0 or equal to -1 first. The
            ' insert count and GetNextNo2 below then see only this search's rows.
            i = ExecSQLNonQuery(strSQLNonQuery, , )

            ' fill shortlist with matching records
            strSQLNonQuery = "INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID) (SELECT " & GetCurrentLoginID() & ", " & IIf(eTable = tblName.vwCtcPRoles And bGroupByField, "MAX(vwCtcPRoles.RoleID)", "vwCtcPRoles.RoleID") & ", 1 FROM vwCtcPRoles WHERE " & strWhere & ")"
            ' Rows are written with SearchID 1. The affected-row count decides which branch runs
            ' next.
            iGetRet = ExecSQLNonQuery(strSQLNonQuery, , )

            ' single match: select it; otherwise open search popup
            If iGetRet = 1 Then
                ' Setting RoleID through the property also fills the display, hLID and the linked
                ' box. The id is GetNextNo2's result minus one, so a result of 43 selects 42.
                hDTBOC.Value = 0
                Me.RoleID = GetNextNo2("RoleID", "tblCtcShortlist", "WHERE SearchID = 1 AND LoginID = " & GetCurrentLoginID()) - 1

                ' remove records from shortlist
                strSQLNonQuery = "DELETE FROM tblCtcShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & GetCurrentLoginID()
                ' The shortlist is cleared again once the single match has been taken.
                i = ExecSQLNonQuery(strSQLNonQuery, , )

                ' raise onchange event
                RaiseEvent OnChange(Me, EventArgs.Empty)
            Else
                ' Zero or several matches open the popup. gsid=1 is the same value written as
                ' SearchID for the rows just inserted.
                strURL = HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c) & "/draraVel/Contacts/Search/Search.aspx?tp=LSPicker.aspx&bp=LSResult.aspx&gsid=1&" & PopUpQueryString() & "&addid=" & imgAdd.ClientID
                HttpContext.Current.Response.Write("<script>" & JSPopupWindowCall(strURL, "draraVelPicker", 800, 550, True, True, True, True) & "</script>")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates the child controls during Init, so hfld exists to load its posted value and raise
    ''' TextChanged.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        'we don't wannt to validate the button (for being clicked when page is invalid)
        EnsureChildControls()
        img.CausesValidation = False
        imgAdd.CausesValidation = False
        imgClear.CausesValidation = False

        ' set default urls
        If HttpContext.Current Is Nothing Then
            ' Without an HttpContext, fixed default image paths are used. Otherwise the session's
            ' SkinPath is used. In both cases only empty URLs are filled, so URLs set in markup
            ' are kept.
            If Len(img.ImageUrl) = 0 Then
                img.ImageUrl = "~/styles/default/images/find.gif"
            End If
            If Len(imgAdd.ImageUrl) = 0 Then
                imgAdd.ImageUrl = "~/styles/default/images/addplus.gif"
            End If
            If Len(imgClear.ImageUrl) = 0 Then
                imgClear.ImageUrl = "~/styles/default/images/closex.gif"
            End If
        Else
            If Len(img.ImageUrl) = 0 Then
                img.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/find.gif"
            End If
            If Len(imgAdd.ImageUrl) = 0 Then
                imgAdd.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/addplus.gif"
            End If
            If Len(imgClear.ImageUrl) = 0 Then
                imgClear.ImageUrl = HttpContext.Current.Session("SkinPath") & "/images/closex.gif"
            End If
        End If

        ' set addcontact popup window size
        If PickerAddPHeight = 0 Then
            ' Default add-popup size when none was set: 570 high and 915 wide.
            PickerAddPHeight = 570
        End If

        If PickerAddPWidth = 0 Then
            PickerAddPWidth = 915
        End If
    End Sub
End Class

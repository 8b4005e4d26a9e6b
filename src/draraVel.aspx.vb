Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports iKnowledgeBase
Imports iKnowledgeBase.KBAPI
Imports System.Text.RegularExpressions
Imports IGWebAppSecure

Partial Class PRoleDetails2
    Inherits System.Web.UI.Page

    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Holds the tag rows for dgTag. Instance fields are lost between requests, so LoadTag also
    ''' stores the table in ViewState("dttag"). The tag delete and tag add handlers read it back
    ''' from there instead of querying again.
    ''' </summary>
    Private dtTag As New DataTable

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' On the first request this checks permissions, caches query-string values, wires client-side
    ''' change tracking and finds or creates the person's personal role. After that, the hidden
    ''' hRefresh value decides how much is reloaded on each postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        lblError.Text = ""

        If Not IsPostBack Then
            ' Without view permission, the page only registers an alert that closes the top
            ' window. It then leaves before any role or data is loaded.
            If Not CanAccessPerson(NZInt(GetCurrentLoginID, 0), NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If
            ' Edit permission is computed once and cached as a Boolean. EnableRoleControls reads
            ' it on every full reload.
            ViewState("CanEdit") = CanAccessPerson(NZInt(GetCurrentLoginID, 0), NZInt(Request.QueryString("PID"), 0), Permission.Edit)

            ' Tel is used by LoadRoles to prefill the first empty phone box. A non-empty CIID
            ' makes btnSave also call DoUpdateContactInfo.
            ViewState("Tel") = Request.QueryString("Tel")
            ViewState("CIID") = Request.QueryString("CIID")

            ' Each edit sets the hidden hHaveChanged flag to 1 so client script can tell there are
            ' unsaved changes. txtPostalCode gets the same handler only in
            ' txtPostalCode_TextChanged.
            txtAddrP1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP3.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtAddrP4.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtCity.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtState.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ddlCountry.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtFax.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtTel2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            ' The mobile box also sets hMobileChange. DoUpdateRole requires that flag before it
            ' pushes the number to the login record.
            txtMobile.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;document.getElementById('hMobileChange').value=1;")
            txtEmail1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtEmail2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite2.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            txtWebsite1.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
            btnSave.Attributes.Add("onClick", "closing=0;")

            ' This stores the empty table as a placeholder. LoadTag replaces it with the real tag
            ' rows a few lines later.
            ViewState("dttag") = dtTag

            ' A value of zero or less means no personal role exists yet. The error text written by
            ' the lookup is cleared, and a role is created from the person ID alone. If creation
            ' also fails, the page stops with that error shown and nothing is loaded.
            ViewState("RID") = GetPersonalRoleID(NZInt(Request.QueryString("PID"), 0), lblError.Text)

            If ViewState("RID") <= 0 Then
                lblError.Text = ""
                ViewState("RID") = CreateRoleContact2(NZInt(Request.QueryString("PID"), 0), Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, lblError.Text)
                If ViewState("RID") <= 0 Then Exit Sub
            End If

            rbnAddField.URL = "NewField.aspx?RoleID=" & ViewState("RID")

            ' The list gets a leading "-- Select --" item whose value is the empty string.
            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")

        End If
        ' hRefresh selects the reload scope. The first load or 3 reloads everything, 1 reloads
        ' fields only, 2 reloads fields and tags, and any other value keeps posted values via
        ' MaintainFields. It is reset to 0 first so the same reload is not repeated on the next
        ' postback. DoUpdateContactInfo shows the pattern: it sets an opener's hRefresh to 1 and
        ' submits it.
        If Not IsPostBack Or hRefresh.Value = 3 Then
            hRefresh.Value = 0
            LoadRoles(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))

            LoadField(NZInt(ViewState("RID"), 0))
            LoadTag(NZInt(ViewState("RID"), 0))
            EnableRoleControls()
        Else
            If hRefresh.Value = 1 Then
                hRefresh.Value = 0
                LoadField(NZInt(ViewState("RID"), 0))
            ElseIf hRefresh.Value = 2 Then
                hRefresh.Value = 0
                LoadField(NZInt(ViewState("RID"), 0))
                LoadTag(NZInt(ViewState("RID"), 0))
            Else
                MaintainFields()
            End If
        End If

        ' Makes sure the page emits the client postback script for btnSave. The returned reference
        ' string is discarded.
        ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString)

    End Sub

    ''' <summary>
    ''' On ordinary postbacks, each row's date picker is shown only when its text box, list and
    ''' read-only label are all hidden. So exactly one editor remains if the other three are hidden.
    ''' </summary>
    Private Sub MaintainFields()
        For Each dgi As DataGridItem In dgField.Items
            Dim tx As Telerik.Web.UI.RadDatePicker = CType(dgi.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
            tx.Visible = Not dgi.FindControl("txtTxt").Visible And Not dgi.FindControl("ddllv").Visible And Not dgi.FindControl("lblData").Visible
        Next
    End Sub

    ''' <summary>
    ''' Applies the cached CanEdit flag to the address and contact inputs, the attachment control
    ''' and the action buttons. Because Page_Load calls this after LoadField, on a full reload the
    ''' field Save/Revert visibility set in the grid footer is overwritten here.
    ''' </summary>
    Private Sub EnableRoleControls()
        txtAddrP1.Enabled = ViewState("CanEdit")
        txtAddrP2.Enabled = ViewState("CanEdit")
        txtAddrP3.Enabled = ViewState("CanEdit")
        txtAddrP4.Enabled = ViewState("CanEdit")
        txtCity.Enabled = ViewState("CanEdit")
        txtState.Enabled = ViewState("CanEdit")
        ddlCountry.Enabled = ViewState("CanEdit")
        txtPostalCode.Enabled = ViewState("CanEdit")
        txtTel1.Enabled = ViewState("CanEdit")
        txtTel2.Enabled = ViewState("CanEdit")
        txtFax.Enabled = ViewState("CanEdit")
        txtMobile.Enabled = ViewState("CanEdit")
        txtEmail1.Enabled = ViewState("CanEdit")
        txtEmail2.Enabled = ViewState("CanEdit")
        txtWebsite1.Enabled = ViewState("CanEdit")
        txtWebsite2.Enabled = ViewState("CanEdit")

        ' Editors get read-write-archive access and a "Manage" caption. Everyone else gets
        ' read-only access and "View".
        qafFiles.AttachmentAccess = IIf(ViewState("CanEdit"), QuickAttachFile.AttAccess.ReadWriteArchive, QuickAttachFile.AttAccess.ReadOnly)
        qafFiles.Text = IIf(ViewState("CanEdit"), "Manage", "View")

        btnRevert.Visible = ViewState("CanEdit")

        btnSave.Visible = ViewState("CanEdit")
        btnsaveroles.Visible = ViewState("CanEdit")

        btnFieldSave.Visible = ViewState("CanEdit")
        btnFieldRevert.Visible = ViewState("CanEdit")
        rbnAddField.Visible = ViewState("CanEdit")
    End Sub


    ''' <summary>
    ''' GetRoleDetails2 writes its results back through its arguments, filling the text boxes and
    ''' the local strings. sCon, lID and the audit strings are then used below. Only iRoleID is
    ''' passed to the lookup.
    ''' </summary>
    Private Sub LoadRoles(ByVal iPersonID As Integer, Optional ByVal iRoleID As Integer = -1)
        Dim sCon As String = ""
        Dim lID, sCreated As String
        Dim rdrRoles As SqlDataReader
        Dim sSalute, sFullName, sJobTitle, sFName, sLName, sTitle, sMName, sConSal As String
        Dim sDept As String
        Dim sCreatedBy, sModifiedBy, sModDate, sMailingAddress As String

        lID = ""
        sCreated = ""
        sCreatedBy = ""
        sModifiedBy = ""
        sModDate = ""
        sMailingAddress = ""

        draraVel.GetRoleDetails2(iRoleID, sSalute, sConSal, sFullName, sFName, sMName, sLName, sTitle, sJobTitle, sDept, Nothing, Nothing, sCon, Nothing, Nothing, Nothing, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, Nothing, txtCity.Text, txtState.Text, sMailingAddress, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail1.Text, txtEmail2.Text, txtWebsite1.Text, txtWebsite2.Text, sCreatedBy, sCreated, sModifiedBy, sModDate, lID, Nothing)

        ' The attachment control is bound only when the role already has a positive info ID.
        If NZInt(lID, 0) > 0 Then
            qafFiles.InfoID = NZInt(lID, 0)
        End If

        ' When sModDate parses as a date the text reads "Modified by … dtd sModDate", otherwise
        ' "Created by … dtd sCreated". The name comes from sModifiedBy whenever that is numeric,
        ' independently of the date test. Example: sModDate "" and sCreatedBy "12" give "Created
        ' by <display name of 12> dtd <sCreated>".
        hChangeLog.Value = IIf(IsDate(sModDate), "Modifi", "Creat") & "ed by " & GetDisplayName(IIf(IsNumeric(sModifiedBy), NZInt(sModifiedBy, 0), NZInt(sCreatedBy, 0))) & " dtd " & IIf(IsDate(sModDate), sModDate, sCreated)

        ' Login ID linked to the role. DoUpdateRole needs it above zero to sync the mobile number.
        ViewState("LID") = NZInt(sCon, 0)

        ' The country list is selected from the value returned in sMailingAddress.
        AssignDDLValue(sMailingAddress, ddlCountry, True, "", 0, True)

        ibnQuickSMS.URL = "QuickSMS.aspx?RID=" & iRoleID
        ' The SMS button is shown only when a non-blank mobile number is loaded.
        ibnQuickSMS.Visible = Len(Trim(txtMobile.Text)) > 0
        ibnQuickSMS.ImageUrl = Session("SkinPath") & "/images/draraVel/phone.gif"

        ' A phone number passed in the query string fills the first empty slot in the order Tel1,
        ' Tel2, Mobile, Fax. Example: Tel1 filled and Tel2 empty puts it in Tel2. If all four are
        ' filled it is dropped, but hHaveChanged is still set. This repeats on every LoadRoles
        ' until DoUpdateContactInfo removes Tel.
        If ViewState("Tel") <> "" Then
            If txtTel1.Text = "" Then
                txtTel1.Text = ViewState("Tel")
            ElseIf txtTel2.Text = "" Then
                txtTel2.Text = ViewState("Tel")
            ElseIf txtMobile.Text = "" Then
                txtMobile.Text = ViewState("Tel")
            ElseIf txtFax.Text = "" Then
                txtFax.Text = ViewState("Tel")
            End If
            hHaveChanged.Value = 1
        End If

    End Sub

    ''' <summary>
    ''' Loads only fields the current login may view, through the inner join on view security.
    ''' CanEdit is non-empty only when a matching edit security row exists. Sorting by backslash
    ''' position descending puts "Parent\Child" names before plain names, and names with the same
    ''' parent stay adjacent.
    ''' </summary>
    Private Sub LoadField(ByVal iRoleID As Integer)
        Dim sSQL As String = "SELECT CHARINDEX('\',RD.FieldName) AS SlashPos, RD.FieldName, RD.FieldData, FN.FieldType, ISNULL(FNSE.FieldName,'') AS CanEdit, RD.FieldName AS FullFieldName" & _
        " FROM tblCtcRoleData RD INNER JOIN tblCtcFieldNames FN ON RD.FieldName = FN.FieldName" & _
        " INNER JOIN tblCtcFieldNamesSecurity FNSV ON FN.FieldName = FNSV.FieldName AND FNSV.Permission = " & Permission.View & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "FNSV.Target") & _
        " LEFT OUTER JOIN tblCtcFieldNamesSecurity FNSE ON FN.FieldName = FNSE.FieldName AND FNSE.Permission = " & Permission.Edit & " AND " & IGWebAppSecure.Main.GenerateRecipientQueryStringForLoginID(IGWebAppSecure.Main.GetCurrentLoginID, "FNSE.Target") & _
        " WHERE RoleID = " & iRoleID & _
        " ORDER BY CHARINDEX('\',RD.FieldName) DESC, RD.FieldName"
        Dim dt As New DataTable
        ' When the query returns no rows, the empty table is still bound and the grid is hidden
        ' below.
        If modData.ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then

            Dim c As Integer = 0


            Dim drNew As DataRow
            Dim iSlashPos As Integer
            Dim sParentField As String = String.Empty
            ' This walks the rows by index while inserting header rows into the same table.
            ' Example: "Addr\Street", "Addr\Unit", "Notes" become header "Addr", "Street", "Unit",
            ' header "Uncategorised", "Notes". The loop body runs before its test, which is why it
            ' sits inside the row-count check.
            Do
                Dim dr As DataRow = dt.Rows(c)

                'check slashPos
                iSlashPos = NZInt(dr("SlashPos"), 0)
                ' A backslash at position 1 is treated the same as no backslash.
                If iSlashPos > 1 Then

                    'check parent DNE
                    If sParentField <> Left(NZStr(dr("FieldName"), ""), iSlashPos - 1) Then
                        sParentField = Left(NZStr(dr("FieldName"), ""), iSlashPos - 1)
                        'add header
                        drNew = dt.NewRow()
                        drNew("FieldName") = sParentField
                        ' Header rows are marked with SlashPos -1, FieldType 0 and empty CanEdit.
                        ' So they bind as text rows and do not count toward FieldCanEdit.
                        drNew("SlashPos") = -1
                        drNew("FieldType") = 0
                        drNew("CanEdit") = ""
                        drNew("FullFieldName") = ""
                        ' Inserting at c pushes the current row down one place. The extra
                        ' increment keeps c on it.
                        dt.Rows.InsertAt(drNew, c)
                        drNew = Nothing
                        c += 1

                    End If


                    ' Only the display name loses its parent prefix. FullFieldName keeps the
                    ' complete name for the list-value lookup.
                    dr.BeginEdit()
                    dr("FieldName") = Mid(NZStr(dr("FieldName"), ""), iSlashPos + 1)
                    dr.EndEdit()
                    dr.AcceptChanges()
                Else 'no slash

                    ' "Uncategorised" is inserted only after a parent group. If no row has a
                    ' parent, no header appears.
                    If sParentField <> "" Then
                        sParentField = ""
                        drNew = dt.NewRow()
                        drNew("FieldName") = "Uncategorised"
                        drNew("SlashPos") = -1
                        drNew("FieldType") = 0
                        drNew("CanEdit") = ""
                        drNew("FullFieldName") = ""
                        dt.Rows.InsertAt(drNew, c)
                        drNew = Nothing
                        c += 1

                    End If

                End If

                dr = Nothing
                c = c + 1
            Loop Until c >= dt.Rows.Count
        End If
        dgField.DataSource = dt
        dgField.DataBind()
        dgField.Visible = Not (dt.Rows.Count = 0)
    End Sub

    ''' <summary>
    ''' The TagNameMask lookup decides whether a masked display name replaces the real tag name
    ''' where one exists. FullTagName always keeps the real name. Rows are ordered by backslash
    ''' position, then DispOrder, then name, and the result is saved to ViewState for the delete and
    ''' add handlers.
    ''' </summary>
    Private Sub LoadTag(ByVal iRoleID As Integer)
        dtTag = Nothing
        Dim bUseMask As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)
        Dim sSQL As String
        If bUseMask Then
            sSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,RT.TagName) as TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(GetCurrentLoginID, 0) & ",RT.TagName,2)  AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,RT.TagName)) DESC, TN.DispOrder, ISNULL(MaskRoleTagName,RT.TagName)"
        Else
            sSQL = "SELECT CHARINDEX('\',RT.TagName) AS SlashPos, RT.TagName, RT.ModifiedDate, TN.DispOrder, [dbo].[fnCtc_CanAccessTagname](" & NZInt(GetCurrentLoginID, 0) & ",RT.TagName,2) AS CanEdit, RT.TagName AS FullTagName FROM tblCtcRoleTags RT INNER JOIN tblCtcTagNames TN ON TN.TagName = RT.TagName WHERE RoleID = " & iRoleID & " ORDER BY CHARINDEX('\',RT.TagName) DESC, TN.DispOrder, RT.TagName"
        End If

        ExecSQLDR(sSQL, dtTag, 240, False, "")
        dgTag.DataSource = dtTag
        dgTag.DataBind()
        dgTag.Visible = Not (dtTag.Rows.Count = 0)
        ViewState("dttag") = dtTag

    End Sub

    ''' <summary>
    ''' The header resets FieldCanEdit to False. Any data row with a non-empty CanEdit sets it to
    ''' True. The footer applies it to the field Save/Revert buttons and removes the key, so those
    ''' buttons show only if at least one field is editable.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If Len(NZStr(e.Item.DataItem("CanEdit"), "")) > 0 And Not ViewState("FieldCanEdit") Then
                ViewState("FieldCanEdit") = True
            End If
            Dim tx As Telerik.Web.UI.RadDatePicker = CType(e.Item.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
            Dim tt As TextBox = CType(e.Item.FindControl("txtTxt"), TextBox)
            Dim ttd As TextBox = CType(e.Item.FindControl("txtTxt"), TextBox)
            Dim ttm As TextBox = CType(e.Item.FindControl("txtTxt"), TextBox)
            Dim l As Label = CType(e.Item.FindControl("lblData"), Label)
            Dim dd As DropDownList = CType(e.Item.FindControl("ddllv"), DropDownList)

            ' Field types are 1 date, 2 numeric, 3 currency, 6 list, and anything else text. Each
            ' case fills both the editor and lblData, so the read-only label shows the same value.
            Select Case NZInt(e.Item.DataItem("FieldType"), 0)

                Case 1 'date
                    ' A value that is not a date leaves the picker empty and the label blank.
                    If IsDate(e.Item.DataItem("FieldData")) Then
                        tx.SelectedDate = CDate(e.Item.DataItem("FieldData"))
                        l.Text = Format(tx.SelectedDate, "d MMM yyyy")
                    End If

                Case 2 'numeric
                    tt = CType(e.Item.FindControl("txtTxt"), TextBox)
                    tt.CssClass = "RightAlignText"
                    tt.Text = NZDec(e.Item.DataItem("FieldData"))
                    l.CssClass = "RightAlignText"
                    l.Text = tt.Text

                Case 3 'currency
                    ttd = CType(e.Item.FindControl("txtTxt"), TextBox)
                    ttd.CssClass = "RightAlignText"
                    ' The "Currency" format follows the current culture. Under en-US, 1234.5 shows
                    ' as "$1,234.50".
                    ttd.Text = Format(NZDec(e.Item.DataItem("FieldData")), "Currency")
                    l.CssClass = "RightAlignText"
                    l.Text = ttd.Text


                Case 6 'listvalue
                    dd = CType(e.Item.FindControl("ddllv"), DropDownList)
                    ' The allowed values come back as one pipe-separated string. FullFieldName is
                    ' used because FieldName may have lost its parent prefix. Example: "Red|Green"
                    ' gives "-- Select --", "Red", "Green".
                    dd.DataSource = Split(GetFieldValueList(ConnStr, NZStr(e.Item.DataItem("FullFieldName"), "")), "|")
                    dd.DataBind()
                    dd.Items.Insert(0, New ListItem("-- Select --", ""))
                    AssignDDLValue(NZStr(e.Item.DataItem("FieldData"), ""), dd, True)
                    ' The placeholder guarantees at least one item, and a DropDownList with items
                    ' reports index 0 when nothing else is selected. So SelectedItem has a value
                    ' here.
                    l.Text = dd.SelectedItem.Text

                Case Else 'alphanumeric or text
                    tt = CType(e.Item.FindControl("txtTxt"), TextBox)
                    tt.Text = NZStr(e.Item.DataItem("FieldData"), "")
                    ' Free text that looks numeric is right-aligned like the numeric types.
                    If IsNumeric(tt.Text) Then
                        tt.CssClass = "RightAlignText"
                        l.CssClass = "RightAlignText"
                    End If
                    l.Text = tt.Text
            End Select
        ElseIf e.Item.ItemType = ListItemType.Header Then
            ViewState("FieldCanEdit") = False
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            btnFieldRevert.Visible = ViewState("FieldCanEdit")
            btnFieldSave.Visible = ViewState("FieldCanEdit")
            ViewState.Remove("FieldCanEdit")
        End If

    End Sub


    Private Sub dgField_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgField.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"

                ' Deletes the row by its data key and reloads the grid only when the delete
                ' reports more than zero. Otherwise the error stays in lblError.
                If DeleteRoleData(NZInt(ViewState("RID"), 0), NZStr(dgField.DataKeys(e.Item.ItemIndex), ""), lblError.Text) > 0 Then
                    LoadField(NZInt(ViewState("RID"), 0))
                End If

        End Select
    End Sub

    ''' <summary>
    ''' Saves in a fixed order: role details, then custom fields, then the optional contact-info
    ''' link. After that it clears the unsaved-changes flag and emits any pending hScript content,
    ''' JavaScript-encoded as a double-quoted string.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Me.Validate()
        If Not Me.IsValid Then Exit Sub

        DoUpdateRole()

        DoUpdateField()


        ' A missing CIID is Nothing, which VB compares equal to "", so the link step is skipped.
        If ViewState("CIID") <> "" Then DoUpdateContactInfo(NZInt(ViewState("RID"), 0))

        hHaveChanged.Value = 0

        If hScript.Value <> "" Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "doscript", "<script>" & HttpUtility.JavaScriptStringEncode(hScript.Value, True) & "</script>")
            hScript.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Links contact info CIID to the role. On success, the opening window's hRefresh is set to 1
    ''' and its first form is submitted, or an alert appears when there is no opener. Removing CIID
    ''' and Tel stops later saves from relinking or prefilling again.
    ''' </summary>
    Private Sub DoUpdateContactInfo(ByVal iRoleID As Integer)
        If UpdateContactInfo2(CInt(ViewState("CIID")), iRoleID, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then

            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>if (window.opener && !window.opener.closed) { if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value=1;window.opener.document.forms[0].submit(); }} else {alert('unable to postback');}</script>")
            ViewState.Remove("CIID")
            ViewState.Remove("Tel")

        End If
    End Sub

    Private Sub DoUpdateRole()

        ' Salutation, full name and job title are sent as empty strings. Only address, phone,
        ' email, website and attachment values come from the page.
        Dim iRID As Integer = NZInt(ViewState("RID"), 0)
        Dim sSalute As String = ""
        Dim sFullName As String = ""
        Dim sJobTitle As String = ""

        Dim sAddr1, sAddr2, sAddr3, sAddr4, sCity, sState, sCountry, sPostalCode As String
        sAddr1 = Trim(txtAddrP1.Text)
        sAddr2 = Trim(txtAddrP2.Text)
        sAddr3 = Trim(txtAddrP3.Text)
        sAddr4 = Trim(txtAddrP4.Text)
        sCity = Trim(txtCity.Text)
        sState = Trim(txtState.Text)
        sCountry = Trim(ddlCountry.SelectedValue)
        sPostalCode = Trim(txtPostalCode.Text)

        Dim sTel1, sTel2, sFax, sMobile, sMobile2, sEmail1, sEmail2, sWebsite1, sWebsite2 As String
        sTel1 = Trim(txtTel1.Text)
        sTel2 = Trim(txtTel2.Text)
        sFax = Trim(txtFax.Text)
        sMobile = Trim(txtMobile.Text)
        sEmail1 = Trim(txtEmail1.Text)
        sEmail2 = Trim(txtEmail2.Text)
        sWebsite1 = Trim(txtWebsite1.Text)
        sWebsite2 = Trim(txtWebsite2.Text)

        Dim sInfoID As String = NZStr(qafFiles.InfoID, "")

        If UpdateRoleContact3(iRID, sSalute, sFullName, sJobTitle, sAddr1, sAddr2, sAddr3, sAddr4, Nothing, sCity, sState, sCountry, sPostalCode, sTel1, sTel2, sFax, sMobile, sEmail1, sEmail2, sWebsite1, sWebsite2, sInfoID, lblError.Text) > 0 Then

            ' The login record's mobile number is updated only when the box is non-blank, a
            ' positive login ID exists and the client marked the mobile as changed. The flag is
            ' cleared only on success, so a failed update is tried again on the next save.
            If Len(Trim(txtMobile.Text)) > 0 And NZInt(ViewState("LID"), 0) > 0 And NZInt(hMobileChange.Value, 0) = 1 Then
                If Not IGWebAppSecure.Main.UpdateUser(ViewState("LID"), txtMobile.Text) Then
                    lblError.Text &= "Error updating tblSecLogins records.<br>"
                Else
                    hMobileChange.Value = "0"
                End If

            End If

            ClientScript.RegisterClientScriptBlock(Me.GetType(), "Succ", "<script>alert('Record updated successfully.');</script>")

            ' Reloading after a successful save refreshes the change-log text and the SMS button.
            LoadRoles(NZInt(Request.QueryString("PID"), 0), NZInt(ViewState("RID"), 0))
        End If

    End Sub

    Private Sub btnFieldRevert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldRevert.Click
        ' Rebinding from the database discards unsaved grid edits.
        LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub btnFieldSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFieldSave.Click
        Me.Validate()
        If Not Me.IsValid Then Exit Sub

        DoUpdateField()

    End Sub

    ''' <summary>
    ''' Saves each editable row's value, converted per field type. Rows whose read-only label is
    ''' visible are skipped. A reload follows unless every row is counted as handled.
    ''' </summary>
    Private Sub DoUpdateField()
        Dim iSuccessCount As Integer = 0
        For Each dgi As DataGridItem In dgField.Items
            If dgi.FindControl("lblData").Visible Then Continue For
            Dim bGo As Boolean = True
            Dim sFData As String = ""
            ' The field type is read from the fourth cell's text, and the field name from the
            ' row's data key.
            Dim iFTID As Integer = NZInt(dgi.Cells(3).Text, 0)
            Dim sFName As String = NZStr(dgField.DataKeys(dgi.ItemIndex), "")
            Select Case iFTID
                Case 1  'date
                    Dim tx As Telerik.Web.UI.RadDatePicker = CType(dgi.FindControl("txtDte"), Telerik.Web.UI.RadDatePicker)
                    ' An empty date picker saves "". Otherwise the date is stored as text such as
                    ' "5 Mar 2021".
                    If Not tx.IsEmpty Then sFData = Format(tx.SelectedDate, "d MMM yyyy")

                Case 6
                    Dim tt As DropDownList = CType(dgi.FindControl("ddllv"), DropDownList)
                    sFData = tt.SelectedValue

                Case Else
                    Dim tt As TextBox = CType(dgi.FindControl("txtTxt"), TextBox)
                    sFData = Trim(tt.Text)
                    Select Case iFTID
                        Case 2  'integer
                            bGo = IsNumeric(sFData) Or sFData = ""
                        Case 3  'currency
                            bGo = IsNumeric(sFData) Or sFData = ""
                            ' Valid currency input is normalised. For example, "1234.5" is saved
                            ' as "$1,234.50", and blank stays blank.
                            If IsNumeric(sFData) Then sFData = Format(NZDec(sFData, 0), "$#,##0.00")
                        Case 5 'nric
                            bGo = CheckID(sFData)
                            ' After CheckID accepts the value, backslashes, slashes, asterisks and
                            ' whitespace are removed and the result is upper-cased. So "s 123/a"
                            ' becomes "S123A".
                            If bGo Then sFData = UCase(Regex.Replace(sFData, "[\\\/\*]|\s", ""))

                    End Select

            End Select


            If bGo Then
                ' Success for UpdateRoleData is a return of 0, unlike the other update calls here,
                ' which test for more than zero.
                If UpdateRoleData(NZInt(ViewState("RID"), 0), sFName, sFData, lblError.Text) = 0 Then
                    iSuccessCount += 1
                End If
            Else
                ' An invalid value is counted as handled so it alone does not force a reload, and
                ' its message names the expected type. Type 2 shows Numeric, 3 Currency, and
                ' anything else NRIC/FIN.
                iSuccessCount += 1 'prevent the System from going back to save stage
                lblError.Text &= "Invalid " & sFName & " Data Type(" & IIf(iFTID = 2, "Numeric", IIf(iFTID = 3, "Currency", "NRIC/FIN")) & " expected).<br>"
            End If
        Next
        ' Skipped read-only rows and failed updates are not counted, so either one triggers a
        ' reload. Example: 5 rows, 1 skipped and 4 saved gives 4 ≠ 5, and the grid reloads.
        If iSuccessCount <> dgField.Items.Count Then LoadField(NZInt(ViewState("RID"), 0))
    End Sub

    Private Sub dgTag_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgTag.ItemCommand
        Select Case UCase(e.CommandName)
            Case "DELETE"
                ' On success the grid is rebuilt from the cached table without querying. Removing
                ' by item index relies on dgTag being bound straight to that table, so item and
                ' row positions match.
                If DeleteRoleTags2(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(e.Item.ItemIndex), ""), lblError.Text, Nothing) > 0 Then
                    dtTag = ViewState("dttag")
                    dtTag.Rows.RemoveAt(e.Item.ItemIndex)
                    dgTag.DataSource = dtTag
                    dgTag.DataBind()


                End If
        End Select
    End Sub

    Private Sub qafFiles_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafFiles.OnInfoIDChange
        ' An InfoID of -1 means no attachment container, so nothing is linked.
        If qafFiles.InfoID = -1 Then Exit Sub
        If UpdateRoleContact2(ViewState("RID"), InfoID:=qafFiles.InfoID, strError:=lblError.Text) > 0 Then
            Dim dt As New DataTable
            GetNuggetFilesDT(qafFiles.InfoID, dt)
            Dim sFiles As String = ""
            ' Builds a list like ", a.pdf (details), b.doc". Mid from position 3 drops the leading
            ' ", " and caps the text at 1500 characters.
            For Each dr As DataRow In dt.Rows
                sFiles &= ", " & dr("FileName")
                If Len(NZStr(dr("Details"), "")) > 0 Then sFiles &= " (" & NZStr(dr("Details"), "") & ")"
            Next

            ' Names longer than 40 characters are cut to 37 plus "...", then " (Personal)" is
            ' appended. A 45-character name becomes 37 characters + "... (Personal)".
            Dim sRName As String = NZStr(ExecSQLScalar("SELECT CASE WHEN LEN(DisplayName) > 40 THEN LEFT(DisplayName,37) + '...' ELSE DisplayName END + ' (Personal)' FROM vwCtcPRoles WHERE RoleID = " & ViewState("RID")), "")
            UpdateNugget(qafFiles.InfoID, "Files for " & sRName, sRName, Mid(sFiles, 3, 1500), lblError.Text)
        End If

    End Sub


    ''' <summary>
    ''' Adds the chosen group as a tag unless a row with the same display name already exists. That
    ''' early exit also leaves grouproles.Text uncleared. The grid is rebound first, and then every
    ''' row's key, not only the new one, is sent to AddRoleTags.
    ''' </summary>
    Private Sub btnsaveroles_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnsaveroles.Click
        If Len(grouproles.Text) > 0 Then
            Dim sError As String = ""
            dtTag = ViewState("dttag")
            For Each dr2 As DataRow In dtTag.Rows
                If NZStr(dr2("TagName"), "") = grouproles.Text Then Exit Sub
            Next
            Dim dr As DataRow = dtTag.NewRow()
            dr("TagName") = grouproles.Text
            dr("FullTagName") = grouproles.Tagnames
            dtTag.Rows.Add(dr)
            dgTag.DataSource = dtTag
            dgTag.DataBind()

            For Each dg As DataGridItem In dgTag.Items
                If AddRoleTags(NZInt(ViewState("RID"), 0), NZStr(dgTag.DataKeys(dg.ItemIndex), ""), Nothing) <= 0 Then
                    ' Failures are gathered into one alert, joined by "\n". The "\'" sequences
                    ' stay escaped quotes inside the single-quoted script string.
                    sError &= IIf(sError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dg.Cells(0).Text, "")) & "\' contact group."
                End If

            Next
            If sError <> "" Then ClientScript.RegisterClientScriptBlock(Me.GetType(), "tagerror", "<script>alert('" & sError & "');</script>")

            ' The grid may have been hidden when the role had no tags.
            dgTag.Visible = True

        End If
        grouproles.Text = ""
    End Sub

    Private Sub txtPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPostalCode.TextChanged
        ' VB treats an empty string as equal to Nothing. So both no selection and the "-- Select
        ' --" placeholder fall back to "Singapore".
        If ddlCountry.SelectedValue = Nothing Then 'singapore is default for country
            ddlCountry.SelectedValue = "Singapore"
        End If
        ' Fills the address lines from the country and postal code through the text properties
        ' passed in, then moves focus to the second address line.
        GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, txtPostalCode.Text, txtAddrP1.Text, txtAddrP2.Text, txtAddrP3.Text, txtAddrP4.Text, "")
        txtPostalCode.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
        txtAddrP2.Focus()
    End Sub
End Class

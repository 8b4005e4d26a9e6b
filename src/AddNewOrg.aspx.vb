' Serves a form for adding an organisation with a main, ship-to and bill-to address, custom field
' values and tag selections, and can create a login for it. On first load it fills the country
' lists and builds the tag and field grids, grouping names that contain a backslash under inserted
' header rows; postbacks only reconfigure the date controls. Saving runs server validation, a
' format check and a duplicate check, then either inserts or locks the form and lists possible
' duplicates. From that list the user can save anyway, cancel or pick an existing record. Results
' reach the browser as registered script, which may write the chosen name and ID into the opener
' window's form and close this one.
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data.SqlClient
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure

Public Class AddNewOrg
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

	Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            ddlMCountry.ConnectionString = ConnStr
            ' Each country list gets a blank-valued "-- Select --" entry first, so no country is
            ' chosen until the user picks one.
            ddlMCountry.Populate(True, "-- Select --", "")

            ddlBCountry.ConnectionString = ConnStr
            ddlBCountry.Populate(True, "-- Select --", "")

            ddlSCountry.ConnectionString = ConnStr
            ddlSCountry.Populate(True, "-- Select --", "")

            cbxLogin.Attributes.Add("onClick", "SetLogin();")

            ' The client click runs client validation and checkGroups, and returning false cancels
            ' the submit. Otherwise it disables the button and posts back through the postback
            ' reference, so the server still raises btnSave_Click even though a disabled button
            ' submits no value.
            btnSave.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} if (checkGroups()) {this.value = 'Please wait...';this.disabled = true;" & ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString) & ";} else {return false;}")

            LoadTags()
            LoadFields()

            ' DName and Tel query values let a caller prefill the organisation name and main
            ' telephone.
            If Request.QueryString("DName") <> "" Then
                txtOrganisation.Text = Request.QueryString("DName")
            End If
            If Request.QueryString("Tel") <> "" Then
                txtMTel1.Text = Request.QueryString("Tel")
            ElseIf Request.QueryString("Mobile") <> "" Then
            End If

        Else
            MaintainFields()
        End If
        ' Runs on every request, so client script always sees TagIndex as the current tag grid row
        ' count, header rows included.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "TagCount", "<script>var TagIndex = " & dgTags.Items.Count & ";</script>")
	End Sub

	Private Sub LoadTags()
		'Load the Tags DataGrid
		Dim strSQL As String
		Dim sqlDT As DataTable
		Dim sqlDR As DataRow
		Dim sqlInt As Integer
		Dim SlashPos As Integer
		Dim strPrevTagNamePart As String

		strSQL = "SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'"
		' The TagNameMask lookup decides whether tags are listed under their role-masked names; a
		' missing or null value counts as False.
		Dim bUseMask As Boolean = NZBool(ExecSQLScalar(strSQL, 240, False, ""), False)
		strSQL = Nothing

		If bUseMask Then
			' FullTagName always holds the real tag name while TagName may be the mask. Ordering
			' by slash position descending puts every categorised tag before the uncategorised
			' ones (position 0), so one pass can insert group headers.
			strSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) AS SlashPos, TN.TagName as T1,ISNULL(MaskRoleTagName,TN.TagName) as TagName, TN.TagName AS FullTagName " & _
			"FROM tblCtcTagNames TN " & _
			"INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & Permission.Allow & " AND " & Session("recipientstring") & _
			" LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName" &
			" ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) DESC, DispOrder, ISNULL(MaskRoleTagName,TN.TagName)"
		Else
			strSQL = "SELECT CHARINDEX('\',TN.TagName) AS SlashPos, TN.TagName, TN.TagName as T1, TN.TagName AS FullTagName " &
			"FROM tblCtcTagNames TN " & _
			"INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & Permission.Allow & " AND " & Session("recipientstring") & _
			" ORDER BY CHARINDEX('\',TN.TagName) DESC, DispOrder, TN.TagName"
		End If

		sqlDT = New DataTable

		If ExecSQLDR(strSQL, sqlDT, 240, False, "") > 0 Then
			strPrevTagNamePart = ""
			sqlInt = 0
			' Example: rows "Region\North", "Region\South", "VIP" become "Region" (header),
			' "North", "South", "Uncategorised" (header), "VIP". Header rows carry SlashPos -1 and
			' no FullTagName.
			Do While sqlInt < sqlDT.Rows.Count
				With sqlDT.Rows(sqlInt)
					SlashPos = NZInt(.Item("SlashPos"), 0)
					' A SlashPos of 1 (a leading backslash) is treated like no slash, so such
					' names fall under Uncategorised.
					If SlashPos > 1 Then
						If strPrevTagNamePart <> Left(NZStr(.Item("TagName"), ""), SlashPos - 1) Then
							strPrevTagNamePart = Left(NZStr(.Item("TagName"), ""), SlashPos - 1)
							sqlDR = sqlDT.NewRow
							sqlDR.Item("TagName") = strPrevTagNamePart
							sqlDR.Item("SlashPos") = -1
							' Inserting at the current index pushes the real row down one place,
							' so the counter is advanced here and again at the loop end to move
							' past it.
							sqlDT.Rows.InsertAt(sqlDR, sqlInt)
							sqlDR = Nothing
							sqlInt = sqlInt + 1
						End If
						.BeginEdit()
						' Left and Mid are 1-based like CHARINDEX, so the prefix is everything
						' before the slash and the shown name everything after it.
						.Item("TagName") = Mid(NZStr(.Item("TagName"), ""), SlashPos + 1)
						.EndEdit()
						.AcceptChanges()
					Else
						' The Uncategorised header is inserted only when a category came before;
						' if no tag has a category, no headers appear at all.
						If strPrevTagNamePart <> "" Then
							strPrevTagNamePart = ""
							sqlDR = sqlDT.NewRow
							sqlDR.Item("TagName") = "Uncategorised"
							sqlDR.Item("SlashPos") = -1
							sqlDT.Rows.InsertAt(sqlDR, sqlInt)
							sqlDR = Nothing
							sqlInt = sqlInt + 1
						End If
					End If
				End With
				sqlInt = sqlInt + 1
			Loop
		End If

		dgTags.DataSource = sqlDT
		dgTags.DataBind()
		sqlDT = Nothing

	End Sub

	''' <summary>
	''' Uses the same grouping pass as LoadTags, but header rows are marked with FieldType Folder
	''' instead of SlashPos -1. Sorting is by DispOrder first, so a category whose fields are
	''' separated by display order gets a header each time it reappears.
	''' </summary>
	Private Sub LoadFields()
		'Load the Fields DataGrid
		Dim strSQL As String = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName " & _
		"FROM tblCtcFieldNames FN " & _
		"INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.Allow & " AND " & Session("recipientstring") & _
		" ORDER BY FN.DispOrder, CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"
		Dim sqlDT As DataTable
		Dim sqlDR As DataRow
		Dim sqlInt As Integer
		Dim SlashPos As Integer
		Dim strPrevFieldNamePart As String

		sqlDT = New DataTable

		If ExecSQLDR(strSQL, sqlDT, 240, False, "") > 0 Then
			strPrevFieldNamePart = ""
			sqlInt = 0
			Do While sqlInt < sqlDT.Rows.Count
				With sqlDT.Rows(sqlInt)
					SlashPos = NZInt(.Item("SlashPos"), 0)
					If SlashPos > 1 Then
						If strPrevFieldNamePart <> Left(NZStr(.Item("FieldName"), ""), SlashPos - 1) Then
							strPrevFieldNamePart = Left(NZStr(.Item("FieldName"), ""), SlashPos - 1)
							sqlDR = sqlDT.NewRow
							sqlDR.Item("FieldName") = strPrevFieldNamePart
							sqlDR.Item("FieldType") = Field_Type.Folder
							sqlDT.Rows.InsertAt(sqlDR, sqlInt)
							sqlDR = Nothing
							sqlInt = sqlInt + 1
						End If
						.BeginEdit()
						.Item("FieldName") = Mid(NZStr(.Item("FieldName"), ""), SlashPos + 1)
						.EndEdit()
						.AcceptChanges()
					Else
						If strPrevFieldNamePart <> "" Then
							strPrevFieldNamePart = ""
							sqlDR = sqlDT.NewRow
							sqlDR.Item("FieldName") = "Uncategorised"
							sqlDR.Item("FieldType") = Field_Type.Folder
							sqlDT.Rows.InsertAt(sqlDR, sqlInt)
							sqlDR = Nothing
							sqlInt = sqlInt + 1
						End If
					End If
				End With
				sqlInt = sqlInt + 1
			Loop
		End If

		dgField.DataSource = sqlDT
		dgField.DataBind()
		sqlDT = Nothing
	End Sub

	Private Sub dgField_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgField.ItemDataBound
		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
			Dim drv As Object = e.Item.DataItem
			' The field type picks the editor. Date rows get the shared date format and popup
			' calendar. List rows get GetFieldValueList values split on "|", with a blank "--
			' Select --" first.
			Select Case 	NZInt(drv("FieldType"), 0)
				Case Field_Type.Dte		'txtDte
					Dim txtDte As DateTextBox = e.Item.FindControl("txtDte")
					txtDte.xDateTimeFormatInfo = DTFI
					' The first date box bound is kept in view state, and each later one reuses
					' its popup calendar, so all date boxes share one calendar.
					If Not ViewState("1sttxtDte") Is Nothing Then
						txtDte.xPopupCalendar.xSharedCalendarDateTextBox = ViewState("1sttxtDte")
					Else
						ViewState("1sttxtDte") = txtDte
					End If
				Case Field_Type.LOV		'ddllv
					Dim ddllv As DropDownList = e.Item.FindControl("ddllv")
					ddllv.DataSource = Split(GetFieldValueList(ConnStr, NZStr(dgField.DataKeys.Item(e.Item.ItemIndex), "")), "|")
					ddllv.DataBind()
					ddllv.Items.Insert(0, New System.Web.UI.WebControls.ListItem("-- Select --", ""))
			End Select
		ElseIf e.Item.ItemType = ListItemType.Footer Then
			' Clearing at the footer lets the next bind, or MaintainFields, start again with a new
			' first date box.
			ViewState.Remove("1sttxtDte")
		End If
	End Sub

	'Initialise the Field Controls
    Private Sub MaintainFields()
        ' On postback the grid is rebuilt from view state without ItemDataBound, so date
        ' visibility, format and calendar sharing are applied again here; cell 2 holds the field
        ' type.
        For Each gi As DataGridItem In dgField.Items
            Dim txtDte As DateTextBox = CType(dgField.Items(gi.ItemIndex).FindControl("txtDte"), DateTextBox)
            txtDte.Visible = (NZInt(dgField.Items(gi.ItemIndex).Cells(2).Text, 0) = Field_Type.Dte)
            If txtDte.Visible Then
                txtDte.xDateTimeFormatInfo = DTFI
                If Not ViewState("1sttxtDte") Is Nothing Then
                    txtDte.xPopupCalendar.xSharedCalendarDateTextBox = ViewState("1sttxtDte")
                Else
                    ViewState("1sttxtDte") = txtDte
                End If
            End If
        Next
        ViewState.Remove("1sttxtDte")
    End Sub

    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Page.Validate()
        ' The validation summary is shown only when something failed.
        vsThisPage.ShowSummary = Not Page.IsValid
        If Not Page.IsValid Then Exit Sub

        If DataOk() = False Then Exit Sub

        ' A True result from SaveOk lets the insert go straight ahead; otherwise the form is
        ' locked and possible duplicates are listed for the user to decide.
        If SaveOk() Then
            DoInsert()
        Else
            'show potential dup
            EnableControls(False)
            LoadPotentialDup()
        End If
    End Sub

    ''' <summary>
    ''' False locks every input and hides both grids while showing Cancel and Save Anyway; True
    ''' restores the normal form.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)
        btnCancel.Visible = Not bEnable
        btnSaveAnyway.Visible = Not bEnable
        btnSave.Enabled = bEnable
        dgField.Visible = bEnable
        dgTags.Visible = bEnable
        txtOrganisation.Enabled = bEnable
        txtMCity.Enabled = bEnable
        txtMState.Enabled = bEnable
		ddlMCountry.Enabled = bEnable
		txtMPostalCode.Enabled = bEnable
        txtMEmail.Enabled = bEnable
        txtMWebsite.Enabled = bEnable
        txtMTel1.Enabled = bEnable
        txtMTel2.Enabled = bEnable
        txtMFax.Enabled = bEnable
        txtMHouseNo.Enabled = bEnable
        txtMUnitNo.Enabled = bEnable
        txtMStreet.Enabled = bEnable
        txtMBuilding.Enabled = bEnable
        txtSCity.Enabled = bEnable
        txtSState.Enabled = bEnable
		ddlSCountry.Enabled = bEnable
		txtSPostalCode.Enabled = bEnable
        txtSEmail.Enabled = bEnable
        txtSWebsite.Enabled = bEnable
        txtSTel1.Enabled = bEnable
        txtSTel2.Enabled = bEnable
        txtSFax.Enabled = bEnable
        txtSHouseNo.Enabled = bEnable
        txtSUnitNo.Enabled = bEnable
        txtSStreet.Enabled = bEnable
        txtSBuilding.Enabled = bEnable
        txtBCity.Enabled = bEnable
        txtBState.Enabled = bEnable
		ddlBCountry.Enabled = bEnable
		txtBPostalCode.Enabled = bEnable
        txtBEmail.Enabled = bEnable
        txtBWebsite.Enabled = bEnable
        txtBTel1.Enabled = bEnable
        txtBTel2.Enabled = bEnable
        txtBFax.Enabled = bEnable
        txtBHouseNo.Enabled = bEnable
        txtBUnitNo.Enabled = bEnable
        txtBStreet.Enabled = bEnable
        txtBBuilding.Enabled = bEnable
    End Sub

    Private Function DataOk() As Boolean
        'Validates the fields are of valid formatting and type
        Dim bDataOk As Boolean = True
        Dim strMsg As String = ""

        ' The username check runs only when a login is requested.
        If cbxLogin.Checked AndAlso Not Main.IsValidUsername(txtUsername.Text, -1) Then
            bDataOk = False
            ' Messages are joined with the script escape \n, so each shows on its own line in the
            ' browser alert.
            strMsg &= IIf(strMsg <> "", "\n", "") & "Username is already in use."
        End If

        For Each gi As DataGridItem In dgField.Items
            ' Non-date rows are checked only when filled and only for the Numeric and Currency
            ' types; any other text passes.
            If dgField.Items(gi.ItemIndex).Cells(2).Text <> Field_Type.Dte Then
                Dim txtTxt As TextBox = CType(dgField.Items(gi.ItemIndex).FindControl("txtTxt"), TextBox)
                If txtTxt.Text <> "" Then
                    Select Case dgField.Items(gi.ItemIndex).Cells(2).Text
                        Case Field_Type.Num, Field_Type.Cur
                            If Not IsNumeric(txtTxt.Text) Then
                                bDataOk = False
                                strMsg &= IIf(strMsg <> "", "\n", "") & "Invalid " & ScriptQuotes(dgField.Items(gi.ItemIndex).Cells(0).Text) & " Data Type(" & IIf(dgField.Items(gi.ItemIndex).Cells(2).Text = Field_Type.Num, "Numeric", "Currency") & " expected)."
                            End If
                    End Select
                End If
            Else
                Dim txtDte As DateTextBox = CType(dgField.Items(gi.ItemIndex).FindControl("txtDte"), DateTextBox)
                If Not txtDte.xIsEmpty AndAlso Not IsDate(txtDte.Text) Then
                    bDataOk = False
                    strMsg &= IIf(strMsg <> "", "\n", "") & "Invalid " & ScriptQuotes(dgField.Items(gi.ItemIndex).Cells(0).Text) & " Data Type(Date expected)."
                End If
            End If
        Next

        ' The alert is registered whenever a message exists, so the user sees every problem found
        ' at once.
        If strMsg <> "" Then ClientScript.RegisterClientScriptBlock(Me.GetType, "FieldError", "<script>alert('" & strMsg & "');</script>")
        Return bDataOk
    End Function

    ''' <summary>
    ''' Only the organisation name and main-address contact details take part in the duplicate
    ''' check; ship-to and bill-to values are not passed.
    ''' </summary>
    Private Function SaveOk() As Boolean
        'When adding a Record, check for duplicates
        Return IsPotentialDup2(txtOrganisation.Text, txtMHouseNo.Text, txtMUnitNo.Text, txtMStreet.Text, txtMBuilding.Text, txtMTel1.Text, txtMTel2.Text, txtMFax.Text, Nothing, txtMEmail.Text, txtMWebsite.Text)
    End Function

    Private Sub DoInsert()
        Dim strMsg As String = ""
        Dim sLID As String = Nothing
        Dim iOID As Integer = 0
        Dim iRID As Integer

		' The login account is made first, so its ID can be stored on the organisation and on each
		' role.
		If cbxLogin.Checked Then
			sLID = CStr(Main.AddNewUser(txtUsername.Text, txtOrganisation.Text, "A", txtPwd.Text, ""))
		End If
		' And binds tighter than Or: go ahead when a login was asked for and got a positive ID, or
		' when none was asked for. With no login, sLID stays Nothing and CInt turns it into 0.
		If cbxLogin.Checked And NZInt(sLID, 0) > 0 Or Not cbxLogin.Checked And sLID Is Nothing Then
			iOID = CreateOrganisationEntity("", txtOrganisation.Text, Nothing, CInt(sLID), False, "Default", strMsg)
		Else
			strMsg &= IIf(strMsg <> "", "\n", "") & "Error creating login account."
		End If

		If iOID > 0 Then
			' Only the Main role's ID is kept; custom fields and tags below are attached to that
			' role alone.
			iRID = CreateRoleEntity(iOID, "Main", Nothing, Nothing, Nothing, txtMCity.Text, txtMState.Text, ddlMCountry.SelectedValue, txtMPostalCode.Text, txtMTel1.Text, txtMTel2.Text, txtMFax.Text, Nothing, txtMEmail.Text, Nothing, txtMWebsite.Text, Nothing, 0, txtMHouseNo.Text, txtMUnitNo.Text, txtMStreet.Text, txtMBuilding.Text, Nothing, "Main", CInt(sLID), False, strMsg)
			CreateRoleEntity(iOID, "Ship To", Nothing, Nothing, Nothing, txtSCity.Text, txtSState.Text, ddlSCountry.SelectedValue, txtSPostalCode.Text, txtSTel1.Text, txtSTel2.Text, txtSFax.Text, Nothing, txtSEmail.Text, Nothing, txtSWebsite.Text, Nothing, 0, txtSHouseNo.Text, txtSUnitNo.Text, txtSStreet.Text, txtSBuilding.Text, Nothing, "Ship To", CInt(sLID), False, strMsg)
			CreateRoleEntity(iOID, "Bill To", Nothing, Nothing, Nothing, txtBCity.Text, txtBState.Text, ddlBCountry.SelectedValue, txtBPostalCode.Text, txtBTel1.Text, txtBTel2.Text, txtBFax.Text, Nothing, txtBEmail.Text, Nothing, txtBWebsite.Text, Nothing, 0, txtBHouseNo.Text, txtBUnitNo.Text, txtBStreet.Text, txtBBuilding.Text, Nothing, "Bill To", CInt(sLID), False, strMsg)

			' If the Main role was not created, no field values or tags are stored.
			If iRID > 0 Then
				For Each gi As DataGridItem In dgField.Items
					Dim sVal As String = ""
					Dim iFID As Integer = NZInt(dgField.Items(gi.ItemIndex).Cells(2).Text, 0)
					Select Case iFID
						Case Field_Type.Dte
							Dim txtDte As DateTextBox = CType(dgField.Items(gi.ItemIndex).FindControl("txtDte"), DateTextBox)
							' Dates are stored as text in "d MMM yyyy" form, with no leading zero
							' on the day.
							If Not txtDte.xIsEmpty Then sVal = Format(txtDte.xDate, "d MMM yyyy")
						Case Field_Type.LOV
							Dim ddllv As DropDownList = CType(dgField.Items(gi.ItemIndex).FindControl("ddllv"), DropDownList)
							sVal = ddllv.SelectedValue
						Case Else
							Dim txtTxt As TextBox = CType(dgField.Items(gi.ItemIndex).FindControl("txtTxt"), TextBox)
							sVal = txtTxt.Text
							If sVal <> "" Then
								' Currency text such as 1234.5 is stored as "$1,234.50", and
								' non-numeric text is stored as typed. State values are stored in
								' upper case.
								Select Case (iFID)
									Case Field_Type.Cur
										If IsNumeric(sVal) Then sVal = Format(NZDec(sVal, 0), "$#,##0.00")
									Case Field_Type.State
										sVal = UCase(sVal)
								End Select
							End If
					End Select
					' Empty values are skipped, so nothing is stored for blank fields or an
					' unselected list.
					If sVal <> "" Then
						If AddRoleData(iRID, NZStr(dgField.DataKeys.Item(gi.ItemIndex), ""), sVal, Nothing) <= 0 Then
							strMsg &= IIf(strMsg <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgField.DataKeys.Item(gi.ItemIndex), "")) & "\' into other details field."
						End If
					End If
				Next

				For Each gi As DataGridItem In dgTags.Items
					Dim cbxTag As CheckBox = CType(dgTags.Items(gi.ItemIndex).FindControl("cbxTag"), CheckBox)
					' Only visible, checked boxes count; the row's grid data key is the tag passed
					' to AddRoleTags.
					If cbxTag.Visible AndAlso cbxTag.Checked Then
						If AddRoleTags(iRID, NZStr(dgTags.DataKeys.Item(gi.ItemIndex), ""), Nothing) <= 0 Then
							strMsg &= IIf(strMsg <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgTags.DataKeys.Item(gi.ItemIndex), "")) & "\' contact group."
						End If
					End If
				Next

			End If
		End If

		' Any collected error is shown in one alert and none of the success scripts run.
		If Len(strMsg) > 0 Then
			ClientScript.RegisterClientScriptBlock(Me.GetType, "SomeError", "<script>alert('" & strMsg & "');</script>")
		Else
			'If adding a Record from ParticularsSummary window popup then Do
			If Request.QueryString("tid") <> "" And Request.QueryString("hid") <> "" And Request.QueryString("type") <> "" Then
				' Popup case: when tid, hid and type are all given, the new record's name and role
				' ID are written into the form of the parent window's opener, and the popup
				' closes.
				Dim Name1 As String = Trim(txtOrganisation.Text)
				Dim Name2 As String = Trim(txtOrganisation.Text)
				Dim iLast As Integer = iRID
				' When shid is 1 the role ID is appended in brackets, e.g. "Acme (42)".
				Dim sName1 As String = ScriptQuotes(Trim(IIf(CInt(Request.QueryString("type")) = Contact_Type.Person, Name1 & IIf(Len(Name2) > 0, ", " & Name2, ""), IIf(Len(Name2) > 0, Name2, Name1)) & IIf(Request.QueryString("shid") = 1, " (" & iLast & ")", "")))

				strMsg = "<script>"
				strMsg &= "if (window.parent.opener.document.forms[0]" & JSFormField(Request.QueryString("Tid")) & " != null) {window.parent.opener.document.forms[0]" & JSFormField(Request.QueryString("Tid")) & ".value = '" & sName1 & "';"
				strMsg &= "window.parent.opener.document.forms[0]" & JSFormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(iLast) & "';"
				If Len(Request.QueryString("dtb")) > 0 Then strMsg &= "window.parent.opener.document.forms[0]" & JSFormField(Request.QueryString("dtb")) & ".value='" & sName1 & "';"
				' PB starting with "y" asks for a refresh of the opener. For "y|btnRefresh", Mid
				' from position 3 gives "btnRefresh", which is clicked; a bare "y" posts back with
				' Tid as the target.
				If Left(Request.QueryString("PB"), 1) = "y" Then
					Dim strPBT As String = Mid(Request.QueryString("PB"), 3)
					If Len(strPBT) > 0 Then
						strMsg &= " window.parent.opener.document.forms[0]" & JSFormField(strPBT) & ".click();"
					Else
						strMsg &= " window.parent.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
					End If
				End If
				strMsg &= "}window.parent.close();"
				strMsg &= "</script>"
			ElseIf NZInt(Request.QueryString("DE"), 0) = 1 Then
				' DE=1 reloads this page for another entry after the alert.
				strMsg = "<script>alert('Record successfully saved.');window.location = window.location;</script>"
			Else
				' Otherwise the user may open the new organisation in ContactViewer before this
				' window closes.
				strMsg = "<script>if (confirm('Record successfully saved.\nDo you wish to continue to edit this record?')) {" & Main.JSPopupWindowCall("ContactViewer.htm?PID=" & iOID, "Particular" & iOID, 915, 600, True, True, True, True) & "} self.close();</script>"
			End If
			Response.Clear()
			ClientScript.RegisterClientScriptBlock(Me.GetType, "SuccessIn", strMsg)
		End If
	End Sub

	Private Sub LoadPotentialDup()
		Dim dt As New DataTable
		GetPotentialDup(dt)
		' The first column is shown only when the page was opened as a picker with a Tid target.
		dgDupRec.Columns(0).Visible = (Request.QueryString("Tid") <> "")
		dgDupRec.DataSource = dt
		dgDupRec.DataBind()
		' Adds hover row highlighting to the duplicates grid for this page.
		HighlightRowOnHover(Page, dgDupRec)
		ClearDupRec()
	End Sub

	''' <summary>
	''' Save Anyway skips the format and duplicate checks and inserts straight away.
	''' </summary>
	Private Sub btnSaveAnyway_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAnyway.Click
		EnableControls(True)
		DoInsert()
	End Sub

	Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
		EnableControls(True)
	End Sub

	Private Sub cvOrganisation_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvOrganisation.ServerValidate
		' Whitespace-only names fail, since the text is trimmed first.
		args.IsValid = (Trim(txtOrganisation.Text) <> "")
	End Sub

	Private Sub dgDupRec_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgDupRec.ItemDataBound
		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
			Dim drv As Object = e.Item.DataItem
			' Records the user may not view appear as greyed text instead of a ParticularsSummary
			' link; in both cases the name is HTML-encoded and the PersonID follows in brackets.
			Dim CanView As Boolean = (drv("CanView") > 0)
			Dim litDispName As Literal = e.Item.FindControl("litDispName")
			litDispName.Text = IIf(CanView, Main.JSPopupWindowHTML("ParticularsSummary.aspx?PID=" & drv("PersonID"), "InfoSummary" & drv("RoleID"), System.Web.HttpUtility.HtmlEncode(NZStr(drv("DisplayName"), "")) & " (" & drv("PersonID") & ")", 420, 300, True, True, True, True, ""), "<span class='DisableStyle'>" & System.Web.HttpUtility.HtmlEncode(NZStr(drv("DisplayName"), "")) & " (" & drv("PersonID") & ")</span>")
		End If
	End Sub

	Private Sub dgDupRec_ItemCreated(sender As Object, e As DataGridItemEventArgs) Handles dgDupRec.ItemCreated
		If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
			Dim cbxPick As CheckBox = e.Item.FindControl("cbxPick")
            ' ItemCreated fires on postback as well as on bind, so the handler is attached each
            ' time and CheckedChanged can reach CheckChange.
            AddHandler cbxPick.CheckedChanged, AddressOf CheckChange
        End If
	End Sub

	Private Sub CheckChange(ByVal sender As Object, ByVal e As System.EventArgs)
		' The checkbox's parent is the table cell, and the cell's parent is the grid row that
		' supplies the index.
		ReturnPickerValue(CType(CType(DirectCast(sender, CheckBox).Parent, Control).Parent, DataGridItem).ItemIndex)
	End Sub

	Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
		Dim strDispName As String = CType(dgDupRec.Items(dgIndex).FindControl("hDispName"), HtmlInputHidden).Value
		Dim strPType As String = dgDupRec.Items(dgIndex).Cells(2).Text
		Dim iLoginID As Integer = NZInt(CType(dgDupRec.Items(dgIndex).FindControl("hLoginID"), HtmlInputHidden).Value, -1)
		' Empty DataGrid values come through as "&nbsp;" and are treated as blank.
		Dim strName1 As String = ScriptQuotes(Trim(IIf(NZInt(Request.QueryString("type"), 0) = Contact_Type.Person, IIf(strDispName <> "&nbsp;", strDispName, "") & IIf(strPType <> "Individual", ", " & strPType, ""), IIf(strPType <> "Individual", strPType, IIf(strDispName <> "&nbsp;", strDispName, ""))) & IIf(Request.QueryString("shid") = 1, " (" & dgDupRec.DataKeys(dgIndex) & ")", "")))
		' For a Person type the name is "display name, type", e.g. "Ops Desk, Director", dropping
		' the type when it is Individual. Otherwise it is the type alone, or the display name when
		' the type is Individual.
		Dim strMsg As String = "<script>"

		' Unlike the save path, this writes to window.opener directly and also fills the lid field
		' with the login ID, -1 when none is set.
		strMsg &= "if (window.opener.document.forms[0]" & JSFormField(Request.QueryString("Tid")) & " != null) {window.opener.document.forms[0]" & JSFormField(Request.QueryString("Tid")) & ".value = '" & strName1 & "';"
		strMsg &= "window.opener.document.forms[0]" & JSFormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(dgDupRec.DataKeys(dgIndex)) & "';"
		strMsg &= "window.opener.document.forms[0]" & JSFormField(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(iLoginID) & "';"
		If Len(Request.QueryString("dtb")) > 0 Then strMsg &= "window.opener.document.forms[0]" & JSFormField(Request.QueryString("dtb")) & ".value='" & strName1 & "';"
		' PB must equal "y" exactly for the opener to post back with Tid as the target.
		If Request.QueryString("PB") = "y" Then strMsg &= " window.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
		strMsg &= "}window.close();"
		strMsg &= "</script>"
		Response.Clear()
		ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", strMsg)
	End Sub

	''' <summary>
	''' "txtName" becomes ["txtName"]; quotes or backslashes in the name are escaped, so it stays
	''' one string key in the script.
	''' </summary>
	Private Shared Function JSFormField(ByVal strName As String) As String
		'Builds a bracketed form element accessor from the given element name
		Return "[" & System.Web.HttpUtility.JavaScriptStringEncode(strName, True) & "]"
	End Function

	Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
		Response.Clear()
		' Closes the window through script, without returning anything to the opener.
		ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseME", "<script>self.close();</script>")
	End Sub

	Private Sub txtBPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtBPostalCode.TextChanged
		' An empty selection compares equal to Nothing in VB, so Singapore becomes the default
		' before the lookup.
		If ddlBCountry.SelectedValue = Nothing Then
			ddlBCountry.SelectedValue = "Singapore"
		End If
		' The lookup receives the country, the postal code and the current house number, street
		' and building text.
		GetAddressFromCountryPostalCode(ddlBCountry.SelectedValue, txtBPostalCode.Text, txtBHouseNo.Text, "", txtBStreet.Text, txtBBuilding.Text, "")
		' Focus moves to the unit number, the one address part the lookup is not given.
		txtBUnitNo.Focus()
	End Sub

	Private Sub txtMPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtMPostalCode.TextChanged
		' Works the same as the bill-to handler, for the main address.
		If ddlMCountry.SelectedValue = Nothing Then
			ddlMCountry.SelectedValue = "Singapore"
		End If
		GetAddressFromCountryPostalCode(ddlMCountry.SelectedValue, txtMPostalCode.Text, txtMHouseNo.Text, "", txtMStreet.Text, txtMBuilding.Text, "")
		txtMUnitNo.Focus()
	End Sub

	Private Sub txtSPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtSPostalCode.TextChanged
		' Works the same as the bill-to handler, for the ship-to address.
		If ddlSCountry.SelectedValue = Nothing Then
			ddlSCountry.SelectedValue = "Singapore"
		End If
		GetAddressFromCountryPostalCode(ddlSCountry.SelectedValue, txtSPostalCode.Text, txtSHouseNo.Text, "", txtSStreet.Text, txtSBuilding.Text, "")
		txtSUnitNo.Focus()
	End Sub

End Class

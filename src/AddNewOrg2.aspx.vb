' Code-behind for a form that creates an organisation. The organisation gets Main, Ship To and
' Bill To address roles, optional extra fields, contact groups and an optional login. On the first
' load it fills the country lists, builds the extra-field grid and prepares a view-state table for
' contact groups; each postback re-applies the date-box setup. Save runs page validation, then
' DataOk, then the duplicate check in SaveOk. From there it either calls DoInsert or switches to a
' duplicate-review mode, in which Save Anyway inserts regardless and a picked duplicate is written
' back to the opener window. On success, script registered on the response passes the new record
' to the opener window or closes the popup.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class AddNewOrg2
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents cvOrganisation As Global.System.Web.UI.WebControls.CustomValidator
    Protected WithEvents txtOrganisation As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnTabs As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents lbnMDetails As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnSDetails As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnBDetails As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnLDetails As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents pnMDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtMPostalCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlMCountry As Global.iControls.iDropDownList
    Protected WithEvents txtMHouseNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMUnitNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMStreet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMBuilding As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMTel1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMFax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtMTel2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revMMEmail As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtMEmail As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revMWebsite As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtMWebsite As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnSDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtSPostalCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlSCountry As Global.iControls.iDropDownList
    Protected WithEvents txtSHouseNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSUnitNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSStreet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSBuilding As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSTel1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSFax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtSTel2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revSEmail As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtSEmail As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revSWebsite As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtSWebsite As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnBDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents txtBPostalCode As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents ddlBCountry As Global.iControls.iDropDownList
    Protected WithEvents txtBHouseNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBUnitNo As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBCity As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBStreet As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBState As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBBuilding As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBTel1 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBFax As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtBTel2 As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revBEmail As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtBEmail As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents revBWebsite As Global.System.Web.UI.WebControls.RegularExpressionValidator
    Protected WithEvents txtBWebsite As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents pnLDetails As Global.System.Web.UI.WebControls.Panel
    Protected WithEvents cbxLogin As Global.System.Web.UI.WebControls.CheckBox
    Protected WithEvents txtUsername As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents cvPwd As Global.System.Web.UI.WebControls.CompareValidator
    Protected WithEvents txtPwd As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCfmPwd As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents grouproles As Global.draraVel.draraVelPickerGroupRole
    Protected WithEvents btnsaveroles As Global.System.Web.UI.WebControls.Button
    Protected WithEvents dgcontactgroup As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents dgField As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents vsThisPage As Global.System.Web.UI.WebControls.ValidationSummary
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnClose As Global.System.Web.UI.WebControls.Button
    Protected WithEvents dgDupRec As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnSaveAnyway As Global.System.Web.UI.WebControls.Button
    Protected WithEvents txtAddress As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtPAddress As Global.System.Web.UI.WebControls.TextBox

    ''' <summary>
    ''' Per-request holder for the contact-group table. The copy that survives between postbacks is
    ''' the one stored under ViewState("dtgrouproles"), and the handlers reload it from there before
    ''' changing it.
    ''' </summary>
    Private dtgrouproles As New DataTable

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

    ''' <summary>
    ''' Set-up that must survive postbacks, such as the view-state table, country lists and client
    ''' scripts, is done only on the first request. Later requests only redo the date-box wiring in
    ''' MaintainFields, because the extra-field grid is not rebound.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' The two columns hold a group-role value and its tag names. btnsaveroles_Click and
            ' dgcontactgroup_ItemCommand expect these exact column names.
            Dim dtcgrouproles As DataColumn = New DataColumn("clgrouproles")
            Dim dtctagnames As DataColumn = New DataColumn("cltagnames")
            dtgrouproles.Columns.Add(dtcgrouproles)
            dtgrouproles.Columns.Add(dtctagnames)
            ViewState("dtgrouproles") = dtgrouproles


            ' Each country list needs its connection string set before Populate. The "-- Select
            ' --" entry with an empty value is what the postal-code handlers later treat as no
            ' country chosen.
            ddlMCountry.ConnectionString = ConnStr

            ddlMCountry.Populate(True, "-- Select --", "")
            ddlBCountry.ConnectionString = ConnStr

            ddlBCountry.Populate(True, "-- Select --", "")
            ddlSCountry.ConnectionString = ConnStr

            ddlSCountry.Populate(True, "-- Select --", "")

            cbxLogin.Attributes.Add("onClick", "SetLogin();")
            ' The Save button's client click first runs client validation if it exists, then the
            ' page's checkGroups function. Only when both pass does it disable the button to block
            ' double submits and post back explicitly, naming btnSave so the server still raises
            ' its Click event.
            btnSave.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} if (checkGroups()) {this.value = 'Please wait...';this.disabled = true;" & ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString) & ";} else {return false;}")

            LoadFields()
            ' Query-string values can pre-fill the organisation name and the main telephone
            ' number.
            If Request.QueryString("DName") <> "" Then txtOrganisation.Text = Request.QueryString("DName")
            If Request.QueryString("Tel") <> "" Then
                txtMTel1.Text = Request.QueryString("Tel")
            ElseIf Request.QueryString("Mobile") <> "" Then
            End If
        Else
            MaintainFields()
        End If

    End Sub

    ''' <summary>
    ''' Binds the extra-field grid from field names the current session may write (Permission 2,
    ''' plus the condition held in Session("recipientstring")). A name containing a backslash is
    ''' split into a heading and a field, and a heading row with FieldType 0 is inserted before the
    ''' first field of each new heading. For example, "Bank\Account No" has SlashPos 5, so heading
    ''' "Bank" is inserted and the row's FieldName becomes "Account No".
    ''' </summary>
    Private Sub LoadFields()
        Dim strSQL As String
        Dim rowNew As DataRow
        Dim rowCur As DataRow
        Dim dt As DataTable
        Dim i As Integer
        Dim pos As Integer

        ' The ORDER BY puts names with a backslash ahead of plain names within each display order,
        ' so the plain names follow their headed neighbours. That lets the loop add a single
        ' "Uncategorised" heading when it moves from headed rows to plain ones.
        strSQL = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName FROM tblCtcFieldNames FN " &
                "INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & 2 & " AND " &
                Session("recipientstring") &
                " ORDER BY FN.DispOrder, CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"
        dt = New DataTable
        ' The Do loop reads row 0 before testing, so it only runs when the query returned at least
        ' one row; an empty result binds an empty table.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Dim curHeading As String = ""
            i = 0
            Do
                rowCur = dt.Rows(i)
                pos = NZInt(rowCur("SlashPos"), 0)
                ' CHARINDEX is 1-based and returns 0 when there is no backslash. So pos > 1 means
                ' a real heading exists, while a leading backslash (pos 1) is handled like a plain
                ' name.
                If pos > 1 Then
                    If curHeading <> Left(NZStr(rowCur("FieldName"), ""), pos - 1) Then
                        curHeading = Left(NZStr(rowCur("FieldName"), ""), pos - 1)
                        rowNew = dt.NewRow
                        rowNew("FieldName") = curHeading
                        rowNew("FieldType") = 0
                        ' Inserting at i pushes the current row to i + 1, so i is bumped once here
                        ' and once at the loop end. This keeps the next pass on the row after the
                        ' current field.
                        dt.Rows.InsertAt(rowNew, i)
                        rowNew = Nothing
                        i = i + 1
                    End If
                    rowCur.BeginEdit()
                    rowCur("FieldName") = Mid(NZStr(rowCur("FieldName"), ""), pos + 1)
                    rowCur.EndEdit()
                    ' AcceptChanges keeps the trimmed name as the row's current value, so the grid
                    ' shows "Account No" rather than the full path.
                    rowCur.AcceptChanges()
                Else
                    ' A plain name that follows headed rows gets an "Uncategorised" heading. Plain
                    ' names at the start of the list, before any heading, get none.
                    If curHeading <> "" Then
                        curHeading = ""
                        rowNew = dt.NewRow
                        rowNew("FieldName") = "Uncategorised"
                        rowNew("FieldType") = 0
                        dt.Rows.InsertAt(rowNew, i)
                        rowNew = Nothing
                        i = i + 1
                    End If
                End If
                rowCur = Nothing
                i = i + 1
            Loop While i < dt.Rows.Count
        End If

        dgField.DataSource = dt
        dgField.DataBind()

        dt = Nothing
    End Sub

    ''' <summary>
    ''' Sets up each data row's editor by its FieldType: 1 for a date box, 6 for a drop-down of list
    ''' values. Other types keep the template's text box.
    ''' </summary>
    Private Sub dgField_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim rowView = e.Item.DataItem
            Select Case NZInt(rowView("FieldType"), 0)
                Case 1
                    'Date
                    Dim dtePicker As PeterBlum.PetersDatePackage.DateTextBox
                    dtePicker = e.Item.FindControl("txtDte")
                    dtePicker.xDateTimeFormatInfo = DTFI
                    ' The first date box on the grid is stored in ViewState, and every later date
                    ' box shares its popup calendar. The footer row then removes the key, so it
                    ' does not leak into the next request.
                    If (ViewState("1sttxtDte") IsNot Nothing) Then
                        dtePicker.xPopupCalendar.xSharedCalendarDateTextBox = CType(ViewState("1sttxtDte"), Control)
                    Else
                        ViewState("1sttxtDte") = dtePicker
                    End If
                Case 6
                    'Lookup list
                    Dim ddlLV As DropDownList
                    ddlLV = e.Item.FindControl("ddllv")
                    ' The list values come back from the field's data key as one "|"-separated
                    ' string, and Split turns them into the drop-down items. An empty-value "--
                    ' Select --" item is then put first, so no choice saves nothing.
                    ddlLV.DataSource = Split(draraVel.GetFieldValueList(ConnStr, NZStr(dgField.DataKeys.Item(e.Item.ItemIndex), "")), "|")
                    ddlLV.DataBind()
                    ddlLV.Items.Insert(0, New ListItem("-- Select --", ""))
            End Select
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ViewState.Remove("1sttxtDte")
        End If
    End Sub

    ''' <summary>
    ''' Runs on every postback. The date box's visibility and date format are not restored on their
    ''' own, so each row re-derives them from the FieldType shown in cell 2. The shared-calendar
    ''' chain is rebuilt the same way as in dgField_ItemDataBound.
    ''' </summary>
    Private Sub MaintainFields()
        Dim dgItem As DataGridItem
        Dim dtePicker As PeterBlum.PetersDatePackage.DateTextBox
        For Each dgItem In dgField.Items
            dtePicker = dgItem.FindControl("txtDte")
            ' Only rows of type 1 show the date box. Headings (type 0) and all other types hide
            ' it.
            dtePicker.Visible = NZInt(dgItem.Cells(2).Text, 0) = 1
            If dtePicker.Visible Then
                dtePicker.xDateTimeFormatInfo = DTFI
                If ViewState("1sttxtDte") IsNot Nothing Then
                    dtePicker.xPopupCalendar.xSharedCalendarDateTextBox = CType(ViewState("1sttxtDte"), Control)
                Else
                    ViewState("1sttxtDte") = dtePicker
                End If
            End If
        Next
        ViewState.Remove("1sttxtDte")
    End Sub

    ''' <summary>
    ''' Server-side save. Validators are re-run here even though the client script already
    ''' validated, because a postback can arrive without client validation.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        'check for potential duplicates
        Page.Validate()
        ' The validation summary is shown only when something failed, so a clean save shows no
        ' empty summary box.
        vsThisPage.ShowSummary = Not (Page.IsValid)
        If Not Page.IsValid Then Exit Sub

        If Not DataOk() Then Exit Sub

        ' When SaveOk is True the record is inserted at once. Otherwise the form is locked and the
        ' list of possible duplicates is shown, and the user then chooses Save Anyway or Cancel.
        If SaveOk() Then
            DoInsert()
        Else
            EnableControls(False)
            LoadPotentialDup()
        End If
    End Sub

    ''' <summary>
    ''' Switches between editing (True) and duplicate review (False). Review mode shows Cancel and
    ''' Save Anyway, hides the extra-field and contact-group grids, and disables the address inputs.
    ''' The login fields are left unchanged.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)

        btnCancel.Visible = Not bEnable
        btnSaveAnyway.Visible = Not bEnable
        btnSave.Enabled = bEnable
        dgField.Visible = bEnable
        dgcontactgroup.Visible = bEnable

        'organisation
        txtOrganisation.Enabled = bEnable

        'main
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

        'shipto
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

        'billto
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

    ''' <summary>
    ''' Server-side checks the validators cannot do: that the username is free when a login is
    ''' wanted, and that each non-empty extra field fits its type. All failures are gathered into
    ''' one browser alert, and the result is False if any check failed.
    ''' </summary>
    Private Function DataOk() As Boolean
        Dim bReturn As Boolean = True
        Dim strErr As String = ""
        Dim dgItem As DataGridItem

        If cbxLogin.Checked Then
            If Not IGWebAppSecure.IsValidUsername(txtUsername.Text, -1) Then
                bReturn = False
                ' The "\n" is a JavaScript escape inside the alert's string literal. Each message
                ' after the first therefore appears on its own line.
                strErr = strErr & IIf(strErr <> "", "\n", "") & "Username is already in use."
            End If
        End If

        For Each dgItem In dgField.Items
            ' Cell 2 holds the row's field type. Date rows are checked through the date box; every
            ' other row is checked through its text box, and only number and currency types have a
            ' format rule.
            If dgItem.Cells(2).Text <> FieldTypeDate Then
                Dim txtTxt As TextBox
                txtTxt = dgItem.FindControl("txtTxt")
                If txtTxt.Text <> "" Then
                    Select Case dgItem.Cells(2).Text
                        Case FieldTypeNum, FieldTypeCur
                            If Not IsNumeric(txtTxt.Text) Then
                                bReturn = False
                                strErr = strErr & IIf(strErr <> "", "\n", "") & "Invalid " & ScriptQuotes(dgItem.Cells(0).Text) & " Data Type(" &
                                    IIf(dgItem.Cells(2).Text = FieldTypeNum, "Numeric", "Currency") & " expected)."
                            End If
                    End Select
                End If
            Else
                Dim dtePicker As PeterBlum.PetersDatePackage.DateTextBox
                dtePicker = dgItem.FindControl("txtDte")
                ' An empty date box is allowed. Only text that is present but does not parse as a
                ' date is rejected.
                If Not dtePicker.xIsEmpty Then
                    If Not IsDate(dtePicker.Text) Then
                        bReturn = False
                        strErr = strErr & IIf(strErr <> "", "\n", "") & "Invalid " & ScriptQuotes(dgItem.Cells(0).Text) & " Data Type(Date expected)."
                    End If
                End If
            End If
        Next

        If strErr <> "" Then
            'alert errors
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "FieldError", "<script>alert('" & strErr & "');</script>")
        End If

        Return bReturn
    End Function

    ''' <summary>
    ''' The result decides the branch in btnSave_Click: True goes straight to insert, False goes to
    ''' duplicate review. The matching uses the organisation name and the main address, phone, fax,
    ''' email and website values.
    ''' </summary>
    Private Function SaveOk() As Boolean
        'Check for potential duplicates
        Return IsPotentialDup2(txtOrganisation.Text, txtMHouseNo.Text, txtMUnitNo.Text, txtMStreet.Text, txtMBuilding.Text, txtMTel1.Text, txtMTel2.Text, txtMFax.Text, Nothing, txtMEmail.Text, txtMWebsite.Text)
    End Function

    ''' <summary>
    ''' Creates the optional login, the organisation, and its three roles. The extra-field values
    ''' and contact groups are then attached to the Main role. All errors collect into one string;
    ''' with none, it registers the script that returns the result to the calling window.
    ''' </summary>
    Private Sub DoInsert()
        'perform the insert and save contact group
        Dim strErr As String = ""
        ' Stays Nothing when no login is requested. CInt(Nothing) gives 0, so the role calls then
        ' receive login ID 0.
        Dim lLoginID As String = Nothing
        Dim PersonID As Integer = 0
        Dim DupPID As Integer

        'create the organisation
        If cbxLogin.Checked Then lLoginID = IGWebAppSecure.AddNewUser(txtUsername.Text, txtOrganisation.Text, "A", txtPwd.Text, "")

        ' The organisation is created only if a requested login came back with a positive ID, or
        ' if no login was requested at all. Otherwise PersonID stays 0 and no role is created.
        If (cbxLogin.Checked And NZInt(lLoginID, 0) > 0) Or (Not cbxLogin.Checked And lLoginID Is Nothing) Then
            PersonID = CreateOrganisationEntity("", txtOrganisation.Text, Nothing, CInt(lLoginID), False, "Default", strErr)
        Else
            strErr = strErr & IIf(strErr <> "", "\n", "") & "Error creating login account."
        End If

        ' The Main role's ID is kept in DupPID because the extra fields and contact groups hang
        ' off that role. The IDs of the Ship To and Bill To roles are not kept.
        If PersonID > 0 Then
            'insert the main role data
            DupPID = CreateRoleEntity(PersonID, "Main", Nothing, Nothing, Nothing,
                                      txtMCity.Text, txtMState.Text, ddlMCountry.SelectedValue,
                                      txtMPostalCode.Text, txtMTel1.Text, txtMTel2.Text,
                                      txtMFax.Text, Nothing, txtMEmail.Text, Nothing, txtMWebsite.Text, Nothing, 0,
                                      txtMHouseNo.Text, txtMUnitNo.Text, txtMStreet.Text, txtMBuilding.Text, Nothing,
                                      "Main", CInt(lLoginID), False, strErr)

            'create ship to role
            CreateRoleEntity(PersonID, "Ship To", Nothing, Nothing, Nothing,
                                      txtSCity.Text, txtSState.Text, ddlSCountry.SelectedValue,
                                      txtSPostalCode.Text, txtSTel1.Text, txtSTel2.Text,
                                      txtSFax.Text, Nothing, txtSEmail.Text, Nothing, txtSWebsite.Text, Nothing, 0,
                                      txtSHouseNo.Text, txtSUnitNo.Text, txtSStreet.Text, txtSBuilding.Text, Nothing,
                                      "Ship To", CInt(lLoginID), False, strErr)


            'create bill to role
            CreateRoleEntity(PersonID, "Bill To", Nothing, Nothing, Nothing,
                                      txtBCity.Text, txtBState.Text, ddlBCountry.SelectedValue,
                                      txtBPostalCode.Text, txtBTel1.Text, txtBTel2.Text,
                                      txtBFax.Text, Nothing, txtBEmail.Text, Nothing, txtBWebsite.Text, Nothing, 0,
                                      txtBHouseNo.Text, txtBUnitNo.Text, txtBStreet.Text, txtBBuilding.Text, Nothing,
                                      "Bill To", CInt(lLoginID), False, strErr)

            'Insert the other fields data
            If DupPID > 0 Then
                Dim dgItem As DataGridItem
                Dim strData As String
                Dim rowType As Integer
                Dim dtePicker As PeterBlum.PetersDatePackage.DateTextBox

                For Each dgItem In dgField.Items
                    strData = ""
                    rowType = NZInt(dgItem.Cells(2).Text, 0)
                    Select Case rowType
                        ' Values are stored as formatted text. Dates use the "d MMM yyyy" pattern,
                        ' and currency like "1234.5" becomes "$1,234.50".
                        Case FieldTypeDate
                            dtePicker = dgItem.FindControl("txtDte")
                            If Not dtePicker.xIsEmpty Then
                                strData = Format(dtePicker.xDate, "d MMM yyyy")
                            End If
                        Case FieldTypeListValue
                            Dim ddlLV As DropDownList
                            ddlLV = dgItem.FindControl("ddllv")
                            strData = ddlLV.SelectedValue
                        Case Else
                            Dim txtTxt As TextBox
                            txtTxt = dgItem.FindControl("txtTxt")
                            strData = txtTxt.Text
                            If strData <> "" Then
                                Select Case rowType
                                    Case FieldTypeCur
                                        If IsNumeric(strData) Then
                                            ' DataOk has already rejected non-numeric currency, so
                                            ' the Else branch only leaves any other text
                                            ' unformatted.
                                            strData = Format(NZDec(strData, 0), "$#,##0.00")
                                        Else
                                            Exit Select
                                        End If
                                    Case 5
                                        strData = UCase(strData)
                                End Select
                            End If
                    End Select

                    ' Empty values are skipped, so unfilled fields and heading rows add nothing.
                    ' Any failed insert is reported under the field's data key.
                    If strData <> "" Then
                        If draraVel.AddRoleData(DupPID, NZStr(dgField.DataKeys.Item(dgItem.ItemIndex), ""), strData, Nothing) <= 0 Then
                            strErr = strErr & IIf(strErr <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgField.DataKeys.Item(dgItem.ItemIndex), "")) & "\' into other details field."
                        End If
                    End If
                Next

                'save the org contact group
                For Each dgItem In dgcontactgroup.Items
                    ' Every row left in the contact-group grid is saved as a tag on the Main role,
                    ' keyed by the grid's data key for that row.
                    If draraVel.AddRoleTags(DupPID, NZStr(dgcontactgroup.DataKeys.Item(dgItem.ItemIndex), ""), Nothing) <= 0 Then
                        strErr = strErr & IIf(strErr <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgItem.Cells(0).Text, "")) & "\' contact group."
                    End If
                Next
            End If

        End If

        ' Any error means the window stays open with an alert. On success, the script chosen below
        ' replaces the page output.
        If Len(strErr) > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SomeError", "<script>alert('" & strErr & "');</script>")
        Else
            Dim strTmp As String

            'send javascript to return the selected school org id to the parent window
            If Request.QueryString("tid") <> "" And Request.QueryString("hid") <> "" And Request.QueryString("type") <> "" Then
                Dim strLName As String = Trim(txtOrganisation.Text)
                Dim strFName As String = Trim(txtOrganisation.Text)
                Dim RoleID As Integer = DupPID

                'for organisation, use
                Dim strString As String = ScriptQuotes(Trim(IIf(Request.QueryString("type") = RoleLink.ByOrganisation, strLName & IIf(Len(strFName) > 0, ", " & strFName, ""), IIf(Len(strFName) > 0, strFName, strLName)) & IIf(Request.QueryString("shid") = 1, " (" & RoleID & ")", "")))

                strTmp = "<script>"

                ' The whole assignment block sits inside a null check on the target field, so the
                ' calling form is left unchanged if it no longer has that field. The parent window
                ' is closed in every case.
                strTmp = strTmp & "if (window.parent.opener.document.forms[0]" & FormField(Request.QueryString("Tid")) & " != null) {" &
                    "window.parent.opener.document.forms[0]" & FormField(Request.QueryString("Tid")) & ".value = '" & strString & "';"

                strTmp = strTmp & "window.parent.opener.document.forms[0]" & FormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(RoleID) & "';"

                If Len(Request.QueryString("dtb")) > 0 Then
                    strTmp = strTmp & "window.parent.opener.document.forms[0]" & FormField(Request.QueryString("dtb")) & ".value='" & strString & "';"
                End If

                ' PB starting with "y" asks for a postback on the calling page. The text from the
                ' third character on names a button to click; for example "y_btnRefresh" gives
                ' "btnRefresh". If no name is given, __doPostBack is raised for the tid field.
                If Left(Request.QueryString("PB"), 1) = "y" Then
                    Dim strPostBackControl As String = Mid(Request.QueryString("PB"), 3)
                    If Len(strPostBackControl) > 0 Then
                        strTmp = strTmp & " window.parent.opener.document.forms[0]" & FormField(strPostBackControl) & ".click();"
                    Else
                        strTmp = strTmp & " window.parent.opener.__doPostBack('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
                    End If
                End If

                strTmp = strTmp & "}window.parent.close();"

                strTmp = strTmp & "</script>"
            ElseIf NZInt(Request.QueryString("DE"), 0) = 1 Then
                strTmp = "<script>alert('Record successfully saved.');window.location = window.location;</script>"
            Else
                strTmp = "<script>if (confirm('Record successfully saved.\nDo you wish to continue to edit this record?')) {" & JSPopupWindowCall("ContactViewer.htm?PID=" & PersonID, "Particular" & PersonID, 915, 600, True, True, True, True) & "} self.close();</script>"
            End If
            ' Response.Clear drops anything already buffered, leaving the registered script to run
            ' when the page renders.
            Response.Clear()
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SuccessIn", strTmp)
        End If
    End Sub

    ''' <summary>
    ''' Fills the duplicate grid. Its first column, the pick checkbox, is shown only in picker mode,
    ''' that is, when Tid is present, because picking a record only makes sense when there is a
    ''' calling field to fill.
    ''' </summary>
    Private Sub LoadPotentialDup()
        'load the potential duplicates
        Dim dt As New DataTable

        GetPotentialDup(dt)
        dgDupRec.Columns(0).Visible = (Request.QueryString("Tid") <> "")
        dgDupRec.DataSource = dt
        dgDupRec.DataBind()

        HighlightRowOnHover(Page, dgDupRec)
        ClearDupRec()
    End Sub

    Private Sub btnSaveAnyway_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveAnyway.Click
        EnableControls(True)
        DoInsert()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        EnableControls(True)
    End Sub

    Private Sub cvOrganisation_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvOrganisation.ServerValidate
        args.IsValid = (Trim(txtOrganisation.Text) <> "")
    End Sub

    ''' <summary>
    ''' Visible duplicates get a popup link to their summary; the others are shown greyed with no
    ''' link. The name is HTML-encoded in both cases and followed by the person ID.
    ''' </summary>
    Private Sub dgDupRec_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim rowView = e.Item.DataItem
            Dim bCanView As Boolean = rowView("CanView") > 0
            Dim litDispName As Literal = e.Item.FindControl("litDispName")

            litDispName.Text = IIf(bCanView, JSPopupWindowHTML("ParticularsSummary.aspx?PID=" & e.Item.DataItem("PersonID"), "InfoSummary" & e.Item.DataItem("RoleID"), HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"), "")) & " (" & e.Item.DataItem("PersonID") & ")", 420, 300, True, True, True, True, ""),
                                   "<span class='DisableStyle'>" & HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"), "")) & " (" & e.Item.DataItem("PersonID") & ")</span>")

        End If
    End Sub

    ''' <summary>
    ''' ItemCreated runs both on binding and when the grid is rebuilt from view state on postback.
    ''' Attaching the handler here lets CheckedChanged reach CheckChange on the request after the
    ''' pick.
    ''' </summary>
    Private Sub dgDupRec_ItemCreated(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            AddHandler CType(e.Item.FindControl("cbxPick"), CheckBox).CheckedChanged, AddressOf CheckChange
        End If
    End Sub

    ''' <summary>
    ''' The checkbox's parent is its table cell, and the cell's parent is the grid row, so two
    ''' Parent steps give the row index.
    ''' </summary>
    Private Sub CheckChange(ByVal sender As System.Object, ByVal e As System.EventArgs)
        'radio button was checked, capture the id and return the selected information
        ReturnPickerValue(CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex)
    End Sub

    ''' <summary>
    ''' Writes the chosen duplicate into the opener's tid, hid, lid and optional dtb fields, then
    ''' closes this window. The hid field gets the row's data key, and lid gets the hidden login ID,
    ''' or -1 if it is missing.
    ''' </summary>
    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        'return the selected school org id to the school org picker
        Dim strDisplayName As String = CType(dgDupRec.Items(dgIndex).FindControl("hDispName"), HtmlControls.HtmlInputHidden).Value
        Dim strRoleType As String = dgDupRec.Items(dgIndex).Cells(2).Text
        Dim intLoginID As Integer = NZInt(CType(dgDupRec.Items(dgIndex).FindControl("hLoginID"), HtmlControls.HtmlInputHidden).Value, -1)

        ''for organisation, use
        Dim strString As String = ScriptQuotes(Trim(IIf(Request.QueryString("type") = RoleLink.ByOrganisation, IIf(strDisplayName <> "&nbsp;", strDisplayName, "") & IIf(strRoleType <> "Individual", ", " & strRoleType, ""), IIf(strRoleType <> "Individual", strRoleType, IIf(strDisplayName <> "&nbsp;", strDisplayName, ""))) & IIf(Request.QueryString("shid") = 1, " (" & dgDupRec.DataKeys(dgIndex) & ")", "")))
        Dim strTmp As String

        strTmp = "<script>"
        strTmp = strTmp & "if (window.opener.document.forms[0]" & FormField(Request.QueryString("Tid")) & " != null) {" & _
            "window.opener.document.forms[0]" & FormField(Request.QueryString("Tid")) & ".value = '" & strString & "';"
        strTmp = strTmp & "window.opener.document.forms[0]" & FormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(dgDupRec.DataKeys(dgIndex)) & "';"
        strTmp = strTmp & "window.opener.document.forms[0]" & FormField(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(intLoginID) & "';"

        If Len(Request.QueryString("dtb")) > 0 Then
            strTmp = strTmp & "window.opener.document.forms[0]" & FormField(Request.QueryString("dtb")) &
                ".value='" & strString & "';"
        End If

        ' PB must equal exactly "y" here. Unlike DoInsert, no button name can follow it.
        If Request.QueryString("PB") = "y" Then
            strTmp = strTmp & " window.opener.__doPostBack('" & HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
        End If

        strTmp = strTmp & "}window.close();"
        strTmp = strTmp & "</script>"


        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", strTmp)

    End Sub

    ''' <summary>
    ''' Builds a bracket accessor for a named form field, so names with odd characters still work.
    ''' JavaScriptStringEncode escapes quotes and backslashes so the name cannot end the string
    ''' literal early; for example "txtName" becomes "['txtName']".
    ''' </summary>
    Private Shared Function FormField(ByVal strName As String) As String
        'bracket accessor for a named element of the opener's form
        Return "['" & HttpUtility.JavaScriptStringEncode(strName) & "']"
    End Function

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        'close the window without returning any values
        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseME", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' Adds the picked group role to the contact-group table unless that value is already listed.
    ''' An empty pick does nothing. The grid is rebound only when a row was added.
    ''' </summary>
    Private Sub btnsaveroles_Click(sender As Object, e As EventArgs) Handles btnsaveroles.Click
        Dim dr As DataRow
        If Len(grouproles.Text) > 0 Then
            ' The table object taken from ViewState is changed in place, so the added row is kept
            ' with it for the next postback.
            dtgrouproles = Me.ViewState("dtgrouproles")

            For Each dr In dtgrouproles.Rows
                If NZStr(dr("clgrouproles"), "") = grouproles.Text Then
                    Exit Sub
                End If
            Next

            dr = dtgrouproles.NewRow
            dr("clgrouproles") = grouproles.Text
            dr("cltagnames") = grouproles.Tagnames
            dtgrouproles.Rows.Add(dr)

            dgcontactgroup.DataSource = dtgrouproles
            dgcontactgroup.DataBind()
        End If
    End Sub

    Private Sub dgcontactgroup_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgcontactgroup.ItemCommand
        Dim strCmdName As String
        strCmdName = e.CommandName
        Select Case strCmdName
            Case "Delete"
                dtgrouproles = Me.ViewState("dtgrouproles")
                ' The grid row index is used as the table row index. This works only because the
                ' grid is always bound straight from this table, in the same order.
                dtgrouproles.Rows.RemoveAt(e.Item.ItemIndex)
                dgcontactgroup.DataSource = dtgrouproles
                dgcontactgroup.DataBind()
        End Select
    End Sub

    ''' <summary>
    ''' After a postal-code change, an empty country choice is set to a default value before the
    ''' address lookup runs for the bill-to fields. Focus then moves to the unit number, the next
    ''' field the user fills by hand.
    ''' </summary>
    Private Sub txtBPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtBPostalCode.TextChanged
        If ddlBCountry.SelectedValue = Nothing Then ddlBCountry.SelectedValue = "Singapore"
        GetAddressFromCountryPostalCode(ddlBCountry.SelectedValue, txtBPostalCode.Text, txtBHouseNo.Text, "", txtBStreet.Text, txtBBuilding.Text, "")
        txtBUnitNo.Focus()
    End Sub

    ''' <summary>
    ''' Same lookup as the bill-to handler, applied to the main address fields.
    ''' </summary>
    Private Sub txtMPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtMPostalCode.TextChanged
        If ddlMCountry.SelectedValue = Nothing Then ddlMCountry.SelectedValue = "Singapore"
        GetAddressFromCountryPostalCode(ddlMCountry.SelectedValue, txtMPostalCode.Text, txtMHouseNo.Text, "", txtMStreet.Text, txtMBuilding.Text, "")
        txtMUnitNo.Focus()
    End Sub

    ''' <summary>
    ''' Same lookup as the bill-to handler, applied to the ship-to address fields.
    ''' </summary>
    Private Sub txtSPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtSPostalCode.TextChanged
        If ddlSCountry.SelectedValue = Nothing Then ddlSCountry.SelectedValue = "Singapore"
        GetAddressFromCountryPostalCode(ddlSCountry.SelectedValue, txtSPostalCode.Text, txtSHouseNo.Text, "", txtSStreet.Text, txtSBuilding.Text, "")
        txtSUnitNo.Focus()
    End Sub
End Class

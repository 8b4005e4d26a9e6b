Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports PeterBlum.PetersDatePackage

Partial Public Class AddNewPerson2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Holds the contact groups picked for the new person, in the columns clgrouproles and
    ''' cltagnames. It is created on the first request and kept in ViewState. Handlers that change
    ''' it first reload it from ViewState, because this field is a new empty table on every request.
    ''' </summary>
    Private dtgrouproles As New DataTable

    ''' <summary>
    ''' The first request sets up lists, scripts and the field grid. On a postback the grid rows are
    ''' rebuilt from view state rather than rebound, so MaintainFields must reapply the date box
    ''' settings.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not IsPostBack Then
            Dim clgrouproles As DataColumn = New DataColumn("clgrouproles")
            Dim cltagnames As DataColumn = New DataColumn("cltagnames")

            dtgrouproles.Columns.Add(clgrouproles)
            dtgrouproles.Columns.Add(cltagnames)

            ViewState("dtgrouproles") = dtgrouproles
            ' The numeric "type" parameter is kept for ReturnPickerValue. There, 0 builds a "name,
            ' organisation" label and any other value prefers the organisation.
            ViewState("Type") = NZInt(Request.QueryString("type"))

            txtRoleID.PickerImageUrl = Session("SkinPath") & "/images/findmatch.gif"

            ddlTemplateID.ConnectionString = ConnStr
            ' Appends the session's recipient condition to the WHERE clause. The CASE ordering
            ' gives "Default" the key 0 and every other template 1, so Default is listed first.
            ddlTemplateID.SQLString = "SELECT TemplateID FROM tblCtcTemplateSecurity WHERE Type = N'Person' AND Permission = 2 AND " & Session("recipientstring") & " Group BY TemplateID ORDER BY CASE WHEN TemplateID = 'Default' THEN 0 ELSE 1 END"
            ddlTemplateID.Populate(False)

            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --")
            ddlPCountry.ConnectionString = ConnStr
            ddlPCountry.Populate(True, "-- Select --")

            modData.PG_TryPopulateList(rblTitle)

            Me.cbxLogin.Attributes.Add("onClick", "SetLogin();")

            ' Runs the client validators when the page has them, then checkGroups(). Only when
            ' both pass does the button disable itself, show "Please wait..." and raise its own
            ' postback through script. Since the button has just disabled itself, the postback is
            ' sent by script rather than by the click. Returning false cancels the click.
            Me.btnSave.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} if (checkGroups()) {this.value = 'Please wait...';this.disabled = true;" & Me.ClientScript.GetPostBackEventReference(Me.btnSave, Me.btnSave.ID.ToString) & ";} else {return false;}")

            ' The grid is bound before the query string prefill. Tel takes precedence over Mobile,
            ' so at most one of the two is filled.
            LoadFields()
            If Request.QueryString("DName") <> "" Then
                Me.txtDisplayName.Text = Request.QueryString("DName")
            End If
            If Request.QueryString("Tel") <> "" Then
                Me.txtTel1.Text = Request.QueryString("Tel")
            ElseIf Request.QueryString("Mobile") <> "" Then
                Me.txtMobile.Text = Request.QueryString("Mobile")
            End If
        Else
            MaintainFields()
        End If
    End Sub

#Region "Fields"
    ''' <summary>
    ''' Builds the "other details" grid from the field names the current user may edit. A field
    ''' named "Category\Field" is listed under a header row for its category, with the prefix
    ''' stripped from its name. Header rows have FieldType 0. For example, "Contact\Phone",
    ''' "Contact\Fax" and "Notes" become the rows Contact, Phone, Fax, Uncategorised, Notes.
    ''' </summary>
    Private Sub LoadFields()
        Dim sSQL As String
        Dim dt As DataTable
        Dim lCounter, lSlashPos As Integer, dr, drNew As DataRow
        Dim lastCat As String

        ' SlashPos is the 1-based position of the first backslash, or 0 when there is none. Within
        ' one DispOrder, categorised names sort before plain ones. FullFieldName keeps the
        ' unstripped name, because FieldName is rewritten below.
        sSQL = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = 2 AND " & Session("recipientstring") & " ORDER BY FN.DispOrder, CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"

        dt = New DataTable
        ' The loop body reads Rows(lCounter) before testing anything, so it only runs when the
        ' query returned at least one row.
        If ExecSQLDR(sSQL, dt, 240) > 0 Then
            lastCat = ""
            lCounter = 0
            Do
                dr = dt.Rows(lCounter)
                lSlashPos = NZInt(dr("SlashPos"))
                ' A backslash at position 1 leaves an empty category, so that row is treated as
                ' uncategorised.
                If lSlashPos > 1 Then
                    If lastCat <> Left(NZStr(dr("FieldName")), lSlashPos - 1) Then
                        lastCat = Left(NZStr(dr("FieldName")), lSlashPos - 1)
                        drNew = dt.NewRow
                        drNew("FieldName") = lastCat
                        drNew("FieldType") = 0
                        ' Inserting the header at lCounter pushes the current row down by one. The
                        ' extra increment keeps lCounter on dr, and the increment at the end of
                        ' the loop then moves past it. For example, "Contact\Phone" at index 0
                        ' gets the header at 0, moves to 1, and the next row read is index 2.
                        dt.Rows.InsertAt(drNew, lCounter)
                        drNew = Nothing
                        lCounter += 1
                    End If
                    dr.BeginEdit()
                    dr("FieldName") = Mid(NZStr(dr("FieldName")), lSlashPos + 1)
                    dr.EndEdit()
                    dr.AcceptChanges()
                ElseIf lastCat <> "" Then
                    lastCat = ""
                    drNew = dt.NewRow
                    drNew("FieldName") = "Uncategorised"
                    drNew("FieldType") = 0
                    dt.Rows.InsertAt(drNew, lCounter)
                    drNew = Nothing
                    lCounter += 1
                End If
                dr = Nothing
                ' The loop condition re-reads Rows.Count each pass, so inserted header rows extend
                ' the range instead of cutting off the last rows.
                lCounter += 1
            Loop While lCounter < dt.Rows.Count
        End If

        Me.dgField.DataSource = dt
        Me.dgField.DataBind()
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Type 1 rows get a date box and type 6 rows get a lookup list. The first date box is parked
    ''' in ViewState("1sttxtDte"), and every later date box shares its popup calendar. The footer
    ''' removes the key, so it only lives during this binding pass.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim drv As Object = e.Item.DataItem

            Select Case NZInt(drv("FieldType"))
                Case 1
                    Dim txtDte As DateTextBox
                    txtDte = e.Item.FindControl("txtDte")
                    txtDte.xDateTimeFormatInfo = DTFI

                    If Not Me.ViewState("1sttxtDte") Is Nothing Then
                        txtDte.xPopupCalendar.xSharedCalendarDateTextBox = Me.ViewState("1sttxtDte")
                    Else
                        Me.ViewState("1sttxtDte") = txtDte
                    End If

                Case 6
                    'Pop-up Lookup
                    Dim ddllv As DropDownList
                    ddllv = e.Item.FindControl("ddllv")
                    ' The value list comes back as one "|"-separated string and is split into
                    ' items. The blank "-- Select --" entry has an empty value, and DoInsert does
                    ' not store empty values.
                    ddllv.DataSource = Split(GetFieldValueList(ConnStr, NZStr(Me.dgField.DataKeys(e.Item.ItemIndex))), "|")
                    ddllv.DataBind()
                    ddllv.Items.Insert(0, New ListItem("-- Select --", ""))
            End Select
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            Me.ViewState.Remove("1sttxtDte")
        End If
    End Sub

    ''' <summary>
    ''' Cell 2 holds the row's FieldType. Each row must contain a txtDte control, because the result
    ''' of FindControl is used without a check. Only type 1 rows show the box, and they share the
    ''' first date box's calendar the same way binding does.
    ''' </summary>
    Private Sub MaintainFields()
        Dim x As DateTextBox, i As DataGridItem

        For Each i In Me.dgField.Items
            x = i.FindControl("txtDte")
            x.Visible = (NZInt(i.Cells(2).Text) = 1)
            If x.Visible Then
                x.xDateTimeFormatInfo = DTFI

                If Not Me.ViewState("1sttxtDte") Is Nothing Then
                    x.xPopupCalendar.xSharedCalendarDateTextBox = Me.ViewState("1sttxtDte")
                Else
                    Me.ViewState("1sttxtDte") = x
                End If
            End If
        Next
        Me.ViewState.Remove("1sttxtDte")
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Checks run in this order: page validators, then field data types, then the duplicate check.
    ''' When duplicates are found, the form is locked and the matches are listed. The user then
    ''' continues through Save Anyway or Cancel.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Me.Page.Validate()

        ' The validation summary shows only when a validator failed, so it stays hidden after a
        ' valid save.
        vsThisPage.ShowSummary = Not Me.Page.IsValid
        If Not Me.Page.IsValid Then
            Exit Sub
        End If

        If Not DataOk() Then Exit Sub

        If SaveOk() Then
            DoInsert()
        Else
            EnableControls(False)
            LoadPotentialDup()
        End If
    End Sub

    ''' <summary>
    ''' Collects every failure instead of stopping at the first one. Messages are joined with the
    ''' two characters "\n", which become line breaks inside the JavaScript alert string. Returns
    ''' False when any check failed.
    ''' </summary>
    Private Function DataOk() As Boolean
        Dim bPass As Boolean = True
        Dim strError As String = ""

        If Me.cbxLogin.Checked Then
            If Not IGWebAppSecure.Main.IsValidUsername(Me.txtUsername.Text) Then
                bPass = False
                strError &= IIf(strError <> "", "\n", "") & "Username is already in use."
            End If
        End If

        Dim i As DataGridItem, txtTxt As TextBox, txtDte As DateTextBox
        For Each i In Me.dgField.Items
            ' Header rows (type 0) also take the text branch, so those rows need a txtTxt control
            ' too. Empty inputs are skipped. Only types 2 (numeric) and 3 (currency) are checked
            ' with IsNumeric.
            If i.Cells(2).Text <> 1 Then
                txtTxt = i.FindControl("txtTxt")
                If txtTxt.Text <> "" Then
                    Select Case i.Cells(2).Text
                        Case 2, 3
                            If Not IsNumeric(txtTxt.Text) Then
                                bPass = False
                                strError &= IIf(strError <> "", "\n", "") & "Invalid " & ScriptQuotes(i.Cells(0).Text) & " Data Type(" & IIf(i.Cells(2).Text = 2, "Numeric", "Currency") & " expected)."
                            End If
                    End Select
                End If
            Else
                txtDte = i.FindControl("txtDte")
                If Not txtDte.xIsEmpty Then
                    If Not IsDate(txtDte.Text) Then
                        bPass = False
                        strError &= IIf(strError <> "", "\n", "") & "Invalid " & ScriptQuotes(i.Cells(0).Text) & " Data Type(Date expected)."
                    End If
                End If
            End If
        Next


        If strError <> "" Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "FieldError", "<script>alert('" & strError & "');</script>")
        End If
        Return bPass
    End Function

    ''' <summary>
    ''' An insert goes ahead when IsPotentialDup returns True; False leads to the duplicate list.
    ''' Personal contact values are passed first, then the organisation's, with Nothing in the
    ''' unused positions.
    ''' </summary>
    Private Function SaveOk() As Boolean
        Dim bResult As Boolean

        bResult = IsPotentialDup(Me.txtFirstName.Text, Me.txtMiddleName.Text, Me.txtLastName.Text, Me.txtDisplayName.Text, Me.txtPTel1.Text, Me.txtPTel2.Text, Me.txtPMobile.Text, Me.txtPFax.Text, Me.txtPEmail.Text, Nothing, Me.txtPWebsite.Text, Nothing, Me.txtOrganisation.Text, Me.txtDesignation.Text, Me.txtDepartment.Text, Me.txtTel1.Text, Me.txtTel2.Text, Me.txtMobile.Text, Me.txtFax.Text, Me.txtEmail.Text, Nothing, Me.txtWebsite.Text, Nothing)

        Return bResult
    End Function

    ''' <summary>
    ''' Passing False switches to duplicate-review mode. Cancel and Save Anyway appear, Save is
    ''' disabled, the field grid is hidden and the name, organisation and address inputs are locked.
    ''' Passing True reverses all of this.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)
        Me.btnCancel.Visible = Not bEnable
        Me.btnSaveAnyway.Visible = Not bEnable
        Me.btnSave.Enabled = bEnable
        Me.dgField.Visible = bEnable
        Me.rblTitle.Enabled = bEnable
        Me.txtFirstName.Enabled = bEnable
        Me.txtLastName.Enabled = bEnable
        Me.txtMiddleName.Enabled = bEnable
        Me.txtDisplayName.Enabled = bEnable
        Me.txtSuffix.Enabled = bEnable
        Me.txtOrganisation.Enabled = bEnable
        Me.txtDesignation.Enabled = bEnable
        Me.txtDepartment.Enabled = bEnable
        Me.txtAddress.Enabled = bEnable
        Me.txtCity.Enabled = bEnable
        Me.txtState.Enabled = bEnable
        Me.ddlCountry.Enabled = bEnable
        Me.txtPostalCode.Enabled = bEnable
        Me.txtEmail.Enabled = bEnable
        Me.txtWebsite.Enabled = bEnable
        Me.txtTel1.Enabled = bEnable
        Me.txtTel2.Enabled = bEnable
        Me.txtMobile.Enabled = bEnable
        Me.txtFax.Enabled = bEnable
        Me.rblSex.Enabled = bEnable
        Me.txtBirthdayYY.Enabled = bEnable
        Me.ddlBirthdayDD.Enabled = bEnable
        Me.ddlBirthdayMM.Enabled = bEnable
        Me.txtRemarks.Enabled = bEnable

        Me.txtPAddress.Enabled = bEnable
        Me.txtPCity.Enabled = bEnable
        Me.txtPState.Enabled = bEnable
        Me.ddlPCountry.Enabled = bEnable
        Me.txtPPostalCode.Enabled = bEnable
        Me.txtPEmail.Enabled = bEnable
        Me.txtPWebsite.Enabled = bEnable
        Me.txtPTel1.Enabled = bEnable
        Me.txtPTel2.Enabled = bEnable
        Me.txtPMobile.Enabled = bEnable
        Me.txtPFax.Enabled = bEnable

        Me.txtHouseNo.Enabled = bEnable
        Me.txtUnitNo.Enabled = bEnable
        Me.txtStreet.Enabled = bEnable
        Me.txtBuilding.Enabled = bEnable

        Me.txtPHouseNo.Enabled = bEnable
        Me.txtPUnitNo.Enabled = bEnable
        Me.txtPStreet.Enabled = bEnable
        Me.txtPBuilding.Enabled = bEnable

    End Sub

    ''' <summary>
    ''' Work is done in this order: the optional login, the person, a personal role, an organisation
    ''' role if one was given, the other details, the contact groups, then the role and permission
    ''' rebuilds. Errors from every step are gathered into one alert. The success script runs only
    ''' when no error was recorded.
    ''' </summary>
    Private Sub DoInsert()
        Dim strError As String = "", strLoginID As String = ""
        Dim intEntityID, newRoleID, ReturnID As Integer
        Dim strTitle As String
        Dim dt As New DataTable, strSQL As String = ""
        Dim i As DataGridItem, txtTxt As TextBox, txtDte As DateTextBox, ddllv As DropDownList, strValue As String
        Dim ii As DataGridItem

        strLoginID = Nothing
        intEntityID = 0

        If Me.cbxLogin.Checked Then
            ' AddNewUser returns the new login id as a string. A positive number means the account
            ' was created.
            strLoginID = IGWebAppSecure.Main.AddNewUser(Me.txtUsername.Text, Me.txtDisplayName.Text, "A", Me.txtPwd.Text)
        End If

        ' Continues only when a login was requested and created, or when none was requested and
        ' strLoginID is still Nothing. Otherwise no person is created and intEntityID stays 0.
        If (Me.cbxLogin.Checked And NZInt(strLoginID) > 0) Or (Not Me.cbxLogin.Checked And strLoginID Is Nothing) Then
            strTitle = NZStr(Me.rblTitle.SelectedValue)

            intEntityID = CreatePersonEntity(Me.txtID.Text, strTitle, Me.txtFirstName.Text, Me.txtMiddleName.Text, Me.txtLastName.Text, Me.txtOtherName.Text, Me.txtSuffix.Text, Me.txtDisplayName.Text, Me.rblSex.SelectedValue, NZInt(Me.ddlBirthdayDD.SelectedValue), NZInt(Me.ddlBirthdayMM.SelectedValue), NZInt(Me.txtBirthdayYY.Text), Me.txtRemarks.Text, IGWebAppSecure.Main.GetCurrentLoginID, False, Nothing, strError, strLoginID)
        Else
            strError &= IIf(strError <> "", "\n", "") & "Error creating login account."
        End If

        ' intEntityID is 0 when the login or the person creation failed. In that case all role
        ' work is skipped, but any collected errors are still shown.
        If intEntityID > 0 Then
            ' The first role has no organisation, designation or department and uses the personal
            ' address fields. ReturnID keeps its id.
            newRoleID = CreateRoleEntity(intEntityID, Nothing, Nothing, Nothing, Me.txtPAddress.Text, Me.txtPCity.Text, Me.txtPState.Text, Me.ddlPCountry.SelectedValue, Me.txtPPostalCode.Text, Me.txtPTel1.Text, Me.txtPTel2.Text, Me.txtPFax.Text, Me.txtPMobile.Text, Me.txtPEmail.Text, Nothing, Me.txtPWebsite.Text, Nothing, 0, Me.txtPHouseNo.Text, Me.txtPUnitNo.Text, Me.txtPStreet.Text, Me.txtPBuilding.Text, Nothing, Nothing, IGWebAppSecure.Main.GetCurrentLoginID, False, strError)
            ReturnID = newRoleID

            If Trim(Me.txtOrganisation.Text) <> "" Then
                ' When an organisation is given, newRoleID is overwritten with the organisation
                ' role. The other details and contact groups below then attach to that role
                ' instead of the personal one.
                newRoleID = CreateRoleEntity(intEntityID, Me.txtOrganisation.Text, Me.txtDesignation.Text, Me.txtDepartment.Text, Me.txtAddress.Text, Me.txtCity.Text, Me.txtState.Text, Me.ddlCountry.SelectedValue, Me.txtPostalCode.Text, Me.txtTel1.Text, Me.txtTel2.Text, Me.txtFax.Text, Me.txtMobile.Text, Me.txtEmail.Text, Nothing, Me.txtWebsite.Text, Nothing, 0, Me.txtHouseNo.Text, Me.txtUnitNo.Text, Me.txtStreet.Text, Me.txtBuilding.Text, Nothing, Nothing, IGWebAppSecure.Main.GetCurrentLoginID, False, strError)
            End If

            If newRoleID > 0 Then
                For Each i In Me.dgField.Items
                    strValue = ""
                    Select Case NZInt(i.Cells(2).Text)
                        Case 1  'Date
                            txtDte = i.FindControl("txtDte")
                            If Not txtDte.xIsEmpty Then
                                ' Dates are stored as text in "d MMM yyyy" form, and currency as
                                ' "$#,##0.00". For example, "1234.5" becomes "$1,234.50". Type 5
                                ' values are upper-cased. Currency text that is not numeric is
                                ' stored unchanged.
                                strValue = Format(txtDte.xDate, "d MMM yyyy")
                            End If
                        Case 6  'Pop-up Lookup
                            ddllv = i.FindControl("ddllv")
                            strValue = ddllv.SelectedValue
                        Case Else
                            txtTxt = i.FindControl("txtTxt")
                            strValue = txtTxt.Text
                            If strValue <> "" Then
                                Select Case NZInt(i.Cells(2).Text)
                                    Case 3      'Currency
                                        If IsNumeric(strValue) Then
                                            strValue = Format(NZDec(strValue), "$#,##0.00")
                                        End If
                                    Case 5  'Code
                                        strValue = UCase(strValue)
                                End Select
                            End If
                    End Select

                    ' Empty values are never stored. AddRoleData returning 0 or less counts as a
                    ' failure for that field.
                    If strValue <> "" Then
                        If AddRoleData(newRoleID, NZStr(Me.dgField.DataKeys(i.ItemIndex)), strValue) <= 0 Then
                            strError &= IIf(strError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(Me.dgField.DataKeys(i.ItemIndex))) & "\' into other details field."
                        End If
                    End If
                Next

                For Each ii In Me.dgcontactgroup.Items
                    ' The DataKey of each group row is a tag name. Its GroupID and bitmask are
                    ' fetched into the same dt on every pass, and Rows(0) is read. The tag must
                    ' therefore have a row in tblCtcGroupRoles.
                    strSQL = "SELECT GroupID,GroupRoleBitmask FROM tblCtcGroupRoles WHERE TagName = " & SQLQuotes2(NZStr(Me.dgcontactgroup.DataKeys(ii.ItemIndex)), DBType.DBStringN)
                    ExecSQLDR(strSQL, dt, 240)
                    If AddRoleTags(newRoleID, NZStr(Me.dgcontactgroup.DataKeys(ii.ItemIndex))) > 0 Then
                        ' When bit value 2 is set in GroupRoleBitmask, the role is also added to
                        ' the group's default role. For example, a bitmask of 3 qualifies and a
                        ' bitmask of 1 does not.
                        If (NZInt(dt.Rows(0)("GroupRoleBitmask")) And 2) = 2 Then
                            AddPersonToDefaultRole(newRoleID, NZInt(dt.Rows(0)("GroupID")), False, strError)
                        End If
                    Else
                        strError &= IIf(strError <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(ii.Cells(0).Text)) & "\' contact group."
                    End If
                Next

            End If
            iCtcGroups.BuildRoleGDA(newRoleID)

            ' When no login was requested, strLoginID is Nothing. CDbl then gives 0, so
            ' permissions are rebuilt only for a newly created login.
            If CDbl(strLoginID) > 0 Then
                BuildGroupRolesPermissions(CInt(strLoginID))
            End If
        End If

        If Len(strError) > 0 Then
            Dim sScript As String
            sScript = "<script>alert('" & strError & "');"
            sScript &= "</script>"
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SomeError", sScript)
        Else
            Dim sScript As String
            ' Picker mode needs tid, hid and type in the query string. It writes a label and the
            ' new role id into the opener's form, then closes the window. With type 0 the label
            ' reads "Name, Org" (or just the name). Otherwise it is the organisation, or the name
            ' when there is none. shid=1 appends " (roleId)".
            If Request.QueryString("tid") <> "" And Request.QueryString("hid") <> "" And Request.QueryString("type") <> "" Then
                Dim strName As String, strOrg As String, totRportID As Integer, tidObj As String


                strName = Trim(Me.txtDisplayName.Text)
                strOrg = Trim(Me.txtOrganisation.Text)
                totRportID = newRoleID
                tidObj = ScriptQuotes(Trim(IIf(CInt(Request.QueryString("type")) = 0, strName & IIf(Len(strOrg) > 0, ", " & strOrg, ""), IIf(Len(strOrg) > 0, strOrg, strName)) & IIf(Request.QueryString("shid") = 1, " (" & totRportID & ")", "")))

                sScript = "<script>"
                sScript &= "if (window.parent.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("Tid")) & " != null) {window.parent.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("Tid")) & ".value = '" & tidObj & "';"
                sScript &= "window.parent.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(totRportID) & "';"

                If Len(Request.QueryString("dtb")) > 0 Then
                    sScript &= "window.parent.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("dtb")) & ".value='" & tidObj & "';"
                End If

                ' With PB set to "y,btnX", Mid from position 3 yields "btnX", and that opener
                ' control is clicked. With PB set to just "y", the opener posts back with Tid as
                ' the event target.
                If Left(Request.QueryString("PB"), 1) = "y" Then
                    Dim funcName As String = Mid(Request.QueryString("PB"), 3)
                    If Len(funcName) > 0 Then
                        sScript &= " window.parent.opener.document.forms[0]" & FormFieldAccessor(funcName) & ".click();"
                    Else
                        sScript &= " window.parent.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
                    End If
                End If

                sScript &= "}"

                sScript &= "window.parent.close();"

                sScript &= "</script>"
            Else
                ' Outside picker mode, the user is asked whether to keep editing. Accepting opens
                ' ContactViewer for the new person id. The window closes either way.
                sScript = "<script>"
                sScript &= "if (confirm('Record successfully saved.\nDo you wish to continue to edit this record?')) {"
                sScript &= IGWebAppSecure.Main.JSPopupWindowCall("ContactViewer.htm?PID=" & CStr(intEntityID), "Particular" & CStr(intEntityID), 915, 600, True, True, True, True)
                sScript &= "} self.close();"
                sScript &= "</script>"
            End If
            Response.Clear()
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SuccessIn", sScript)
        End If
    End Sub

    ''' <summary>
    ''' Fills the duplicate grid. The pick column shows only in picker mode, which is when Tid is
    ''' present. The hover highlight is applied after binding, and ClearDupRec runs last.
    ''' </summary>
    Private Sub LoadPotentialDup()
        Dim dtRec As DataTable
        dtRec = New DataTable
        GetPotentialDup(dtRec)
        Me.dgDupRec.Columns(0).Visible = (Request.QueryString("Tid") <> "")
        Me.dgDupRec.DataSource = dtRec
        Me.dgDupRec.DataBind()
        HighlightRowOnHover(Me.Page, Me.dgDupRec)
        ClearDupRec()
    End Sub

    ''' <summary>
    ''' Saves straight away after the duplicate warning. Validation, DataOk and the duplicate check
    ''' are not repeated.
    ''' </summary>
    Private Sub btnSaveAnyway_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAnyway.Click
        EnableControls(True)
        DoInsert()
    End Sub

    Private Sub cvOrganisation_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvOrganisation.ServerValidate
        ' An organisation name is required as soon as any work detail (designation, address parts,
        ' country, phones, email or website) is filled. With every one of them empty, a blank
        ' organisation passes.
        args.IsValid = (Me.txtOrganisation.Text <> "") Or (Me.txtDesignation.Text = "" And Me.txtDepartment.Text = "" And Me.txtHouseNo.Text = "" And Me.txtUnitNo.Text = "" And Me.txtStreet.Text = "" And Me.txtBuilding.Text = "" And Me.txtCity.Text = "" And Me.txtState.Text = "" And Me.ddlCountry.SelectedValue = "" And Me.txtPostalCode.Text = "" And Me.txtTel1.Text = "" And Me.txtTel2.Text = "" And Me.txtMobile.Text = "" And Me.txtFax.Text = "" And Me.txtEmail.Text = "" And Me.txtWebsite.Text = "")
    End Sub

    Private Sub cvBirthday_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvBirthday.ServerValidate
        ' "Year" is accepted as an untouched placeholder, like an empty box. Only non-numeric
        ' text, or a year later than the current one, fails. In every other case IsValid keeps its
        ' prior value.
        If Not IsNumeric(Me.txtBirthdayYY.Text) And Me.txtBirthdayYY.Text <> "" And Me.txtBirthdayYY.Text <> "Year" Then
            args.IsValid = False
        ElseIf IsNumeric(Me.txtBirthdayYY.Text) AndAlso NZInt(Me.txtBirthdayYY.Text) > Year(Now) Then
            args.IsValid = False
        End If
    End Sub

    ''' <summary>
    ''' When the display name is blank, a default is built from title, first, middle, last name and
    ''' suffix, with runs of spaces collapsed. For example, "Mr", "", "", "X", "" becomes "Mr X".
    ''' Confirming fills the box and posts back as btnSave, so validation runs again with the name
    ''' present. This round still fails.
    ''' </summary>
    Private Sub cvName_ServerValidate(ByVal source As Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvName.ServerValidate
        args.IsValid = (Trim(Me.txtDisplayName.Text) <> "")
        Dim strTitle As String, strDisp As String
        If Not args.IsValid Then
            strTitle = NZStr(Me.rblTitle.SelectedValue)
            If strTitle <> "" Or Me.txtFirstName.Text <> "" Or Me.txtMiddleName.Text <> "" Or Me.txtLastName.Text <> "" Or Me.txtSuffix.Text <> "" Then
                strDisp = Trim(strTitle & " " & Me.txtFirstName.Text & " " & Me.txtMiddleName.Text & " " & Me.txtLastName.Text & " " & Me.txtSuffix.Text)
                strDisp = System.Text.RegularExpressions.Regex.Replace(strDisp, "\s+", " ")

                If Len(strDisp) > 0 Then
                    Me.ClientScript.RegisterStartupScript(Me.GetType(), "askforconfirmation", "<script>if (confirm('Display Name is not entered.\nDo you want to use the default: \'" & System.Web.HttpUtility.JavaScriptStringEncode(strDisp) & "\'?')) {document.getElementById('txtDisplayName').value = '" & System.Web.HttpUtility.JavaScriptStringEncode(strDisp) & "';__doPostBack('btnSave','');} else {document.getElementById('txtDisplayName').focus();}</script>")
                End If
            End If
        End If
    End Sub
#End Region

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        EnableControls(True)
    End Sub

    Private Sub dgDupRec_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' Rows whose CanView is greater than 0 get a popup link to the person's summary. Other
            ' rows get a greyed span. Both show the HTML-encoded display name followed by the
            ' person id.
            Dim hasRight As Boolean = (e.Item.DataItem("CanView") > 0)
            Dim lt As Literal = e.Item.FindControl("litDispName")
            lt.Text = IIf(hasRight, IGWebAppSecure.Main.JSPopupWindowHTML("ParticularsSummary.aspx?PID=" & e.Item.DataItem("PersonID"), "InfoSummary" & e.Item.DataItem("RoleID"), System.Web.HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"))) & " (" & e.Item.DataItem("PersonID") & ")", 420, 300, True, True, True, True, ""), "<span class='DisableStyle'>" & System.Web.HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"))) & " (" & e.Item.DataItem("PersonID") & ")</span>")
        End If
    End Sub

    ''' <summary>
    ''' The handler is attached on every item creation, including the rebuild from view state on
    ''' postback. This is what lets a checkbox change reach CheckChange.
    ''' </summary>
    Private Sub dgDupRec_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim cbx As CheckBox
            cbx = e.Item.FindControl("cbxPick")
            AddHandler cbx.CheckedChanged, AddressOf CheckChange
        End If
    End Sub

    ''' <summary>
    ''' The checkbox's parent is its table cell, and the cell's parent is the DataGridItem, which
    ''' gives the row index of the picked duplicate.
    ''' </summary>
    Private Sub CheckChange(ByVal sender As Object, ByVal e As EventArgs)
        ReturnPickerValue(DirectCast(DirectCast(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex)
    End Sub
    ''' <summary>
    ''' Returns an existing duplicate to the opener instead of creating a new record. "&amp;nbsp;"
    ''' is treated as an empty name, and a type of "Individual" adds no organisation part. The login
    ''' id comes from the hidden field, with -1 passed to NZInt as the fallback. Unlike the save
    ''' path, PB must be exactly "y" here.
    ''' </summary>
    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        Dim strName As String = CType(dgDupRec.Items(dgIndex).FindControl("hDispName"), HtmlInputHidden).Value
        Dim lLoginID As Integer
        Dim strType As String = dgDupRec.Items(dgIndex).Cells(2).Text

        lLoginID = NZInt(CType(dgDupRec.Items(dgIndex).FindControl("hLoginID"), HtmlInputHidden).Value, -1)
        Dim tidObj As String = ScriptQuotes(Trim(IIf(CInt(ViewState("Type")) = 0, IIf(strName <> "&nbsp;", strName, "") & IIf(strType <> "Individual", ", " & strType, ""), IIf(strType <> "Individual", strType, IIf(strName <> "&nbsp;", strName, ""))) & IIf(Request.QueryString("shid") = 1, " (" & dgDupRec.DataKeys(dgIndex) & ")", "")))

        Dim strScript As String
        strScript = "<script>"
        strScript &= "if (window.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("Tid")) & " != null) {window.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("Tid")) & ".value = '" & tidObj & "';"
        strScript &= "window.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(dgDupRec.DataKeys(dgIndex)) & "';"
        strScript &= "window.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(lLoginID) & "';"

        If Len(Request.QueryString("dtb")) > 0 Then
            strScript &= "window.opener.document.forms[0]" & FormFieldAccessor(Request.QueryString("dtb")) & ".value='" & tidObj & "';"
        End If

        If Request.QueryString("PB") = "y" Then
            strScript &= " window.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
        End If

        strScript &= "}"

        strScript &= "window.close();"
        strScript &= "</script>"
        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", strScript)
    End Sub

    ''' <summary>
    ''' Builds a bracket accessor for forms[0] with the JavaScript-encoded name. For example,
    ''' "txtName" gives "['txtName']".
    ''' </summary>
    Private Shared Function FormFieldAccessor(ByVal strName As String) As String
        Return "['" & System.Web.HttpUtility.JavaScriptStringEncode(strName) & "']"
    End Function

    Private Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType, "CloseME", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' Picking an existing role copies its organisation and work address into these fields. The
    ''' country comes back in strCountry and is then selected in ddlCountry. Clearing the pick
    ''' (RoleID 0 or less) empties the same text fields.
    ''' </summary>
    Private Sub txtRoleID_OnChange(sender As Object, e As EventArgs) Handles txtRoleID.OnChange
        If txtRoleID.RoleID > 0 Then
            Dim strCountry As String

            strCountry = ""

            GetRoleDetails2(txtRoleID.RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Me.txtOrganisation.Text, Me.txtDesignation.Text, Me.txtDepartment.Text, Me.txtHouseNo.Text, Me.txtUnitNo.Text, Me.txtStreet.Text, Me.txtBuilding.Text, Nothing, Me.txtCity.Text, Me.txtState.Text, strCountry, Me.txtPostalCode.Text, Me.txtTel1.Text, Me.txtTel2.Text, Me.txtFax.Text, Me.txtMobile.Text, Me.txtEmail.Text, Nothing, Me.txtWebsite.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

            Call AssignDDLValue(strCountry, Me.ddlCountry, True, "", 0, True)
        Else
            Me.txtOrganisation.Text = ""
            Me.txtDesignation.Text = ""
            Me.txtDepartment.Text = ""
            Me.txtAddress.Text = ""
            Me.txtCity.Text = ""
            Me.txtState.Text = ""
            Me.txtPostalCode.Text = ""
            Me.txtTel1.Text = ""
            Me.txtTel2.Text = ""
            Me.txtFax.Text = ""
            Me.txtMobile.Text = ""
            Me.txtEmail.Text = ""
            Me.txtWebsite.Text = ""

            Me.txtHouseNo.Text = ""
            Me.txtUnitNo.Text = ""
            Me.txtStreet.Text = ""
            Me.txtBuilding.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Adding a group that is already listed does nothing. Otherwise a row with the text and its
    ''' tag names is added, the grid is rebound and the input is cleared.
    ''' </summary>
    Private Sub btnsaveroles_Click(sender As Object, e As EventArgs) Handles btnsaveroles.Click
        Dim drgrouproles As DataRow

        If Len(Me.grouproles.Text) > 0 Then

            dtgrouproles = ViewState("dtgrouproles")
            For Each drgrouproles In dtgrouproles.Rows
                If NZStr(drgrouproles("clgrouproles")) = Me.grouproles.Text Then
                    Exit Sub
                End If
            Next

            drgrouproles = dtgrouproles.NewRow
            drgrouproles("clgrouproles") = Me.grouproles.Text
            drgrouproles("cltagnames") = Me.grouproles.Tagnames
            dtgrouproles.Rows.Add(drgrouproles)
            Me.dgcontactgroup.DataSource = dtgrouproles
            Me.dgcontactgroup.DataBind()
            Me.grouproles.Text = ""
        End If
    End Sub

    Private Sub dgcontactgroup_ItemCommand(source As Object, e As DataGridCommandEventArgs) Handles dgcontactgroup.ItemCommand
        Dim strCommandName As String = e.CommandName

        Select Case strCommandName
            Case "Delete"
                dtgrouproles = ViewState("dtgrouproles")
                ' The grid is always bound directly to this table, so the item index equals the
                ' row index in the table.
                dtgrouproles.Rows.RemoveAt(e.Item.ItemIndex)
                Me.dgcontactgroup.DataSource = dtgrouproles
                Me.dgcontactgroup.DataBind()
        End Select
    End Sub

    Private Sub txtPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPostalCode.TextChanged
        ' In a VB string comparison, Nothing equals "", so an empty selection is treated as no
        ' country and defaults to Singapore before the address lookup. Focus then moves to the
        ' unit number, which the lookup does not fill.
        If Me.ddlCountry.SelectedValue = Nothing Then
            Me.ddlCountry.SelectedValue = "Singapore"
        End If

        GetAddressFromCountryPostalCode(Me.ddlCountry.SelectedValue, Me.txtPostalCode.Text, Me.txtHouseNo.Text, "", Me.txtStreet.Text, Me.txtBuilding.Text, "")
        Me.txtUnitNo.Focus()
    End Sub

    Private Sub txtPPostalCode_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPPostalCode.TextChanged
        If Me.ddlPCountry.SelectedValue = Nothing Then
            Me.ddlPCountry.SelectedValue = "Singapore"
        End If

        GetAddressFromCountryPostalCode(Me.ddlPCountry.SelectedValue, Me.txtPPostalCode.Text, Me.txtPHouseNo.Text, "", Me.txtPStreet.Text, Me.txtPBuilding.Text, "")
        Me.txtPUnitNo.Focus()
    End Sub
End Class

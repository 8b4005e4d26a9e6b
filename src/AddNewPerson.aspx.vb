Imports Microsoft.VisualBasic
Imports System.Text.RegularExpressions
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls

''' <summary>
''' Web form for entering a new person. It gathers personal contact details and an optional
''' organisation contact, custom field values and tag choices. On save it may create a login
''' account, then the person, then one or two roles, then the field values and tags. It checks for
''' likely duplicates before inserting. When opened as a picker, it writes the chosen or new role
''' back into the opener window's form.
''' </summary>
Public Class AddNewPerson : Inherits System.Web.UI.Page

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
    ''' On the first request this fills the lists and grids and pre-fills fields from the query
    ''' string. On postback it only re-applies the date-box setup, because the grids are rebuilt
    ''' from view state rather than rebound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            txtRoleID.PickerImageUrl = Session("SkinPath") & "/images/findmatch.gif" ' PickerImageUrl is not defined constant.

            ddlTemplateID.ConnectionString = ConnStr
            ' Session("recipientstring") is spliced in as a raw SQL condition. The CASE in ORDER
            ' BY sorts the 'Default' template ahead of all others, so it comes first in the list.
            ddlTemplateID.SQLString = "SELECT TemplateID FROM tblCtcTemplateSecurity WHERE Type = N'Person' AND Permission = " & 2 & " AND " & Session("recipientstring") & " Group BY TemplateID ORDER BY CASE WHEN TemplateID = 'Default' THEN 0 ELSE 1 END"
            ddlTemplateID.Populate(False, "", "")

            ddlCountry.ConnectionString = ConnStr
            ddlCountry.Populate(True, "-- Select --", "")
            ddlPCountry.ConnectionString = ConnStr
            ddlPCountry.Populate(True, "-- Select --", "")

            'Default=Mr., Ms., Miss, Mrs, Dr, Prof., Assoc. Prof., Er. 
            PG_TryPopulateList(rblTitle)

            ' Clicking the login checkbox runs the client function SetLogin before anything posts
            ' back.
            cbxLogin.Attributes.Add("onClick", "SetLogin();")
            ' A disabled button does not submit its own click. So after client validation and
            ' checkGroups pass, the script disables the button and raises the server postback
            ' itself through GetPostBackEventReference. If either check fails it returns false and
            ' nothing is posted.
            btnSave.Attributes.Add("onClick", "if (typeof(Page_ClientValidate) == 'function') {if (Page_ClientValidate() == false) { return false; }} " & _
            "if (checkGroups()) {this.value = 'Please wait...';this.disabled = true;" & ClientScript.GetPostBackEventReference(btnSave, btnSave.ID.ToString) & ";} else {return false;}")

            ' Both grids must be bound before the query-string values below are written, so those
            ' values are not overwritten.
            LoadTags()
            LoadFields()

            ' Load data if record already started.
            If Request.QueryString("DName") <> "" Then     ' Used when add by message and populate name when from inbox.
                txtDisplayName.Text = Request.QueryString("DName")
            End If
            ' Tel takes precedence. When both Tel and Mobile are given, only txtTel1 is filled.
            If Request.QueryString("Tel") <> "" Then
                txtTel1.Text = Request.QueryString("Tel") ' Used when add by message and populate number when from inbox, outbox.
            ElseIf Request.QueryString("Mobile") <> "" Then
                txtMobile.Text = Request.QueryString("Mobile") ' Move in case Loadtag disturb the updated value.
            End If
        Else
            ' Rows rebuilt from view state have no date format or shared-calendar link, so these
            ' are set again on each postback.
            MaintainFields()
        End If

        ' Runs on every request. The count includes the group header rows that LoadTags inserts,
        ' not only real tags.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "TagCount", "<script>var TagIndex = " & dgTags.Items.Count & ";</script>")
    End Sub
    ''' <summary>
    ''' Loads the tags permitted to the current recipient. Names of the form prefix\child are
    ''' grouped under a header row for the prefix, and the child row shows only the text after the
    ''' backslash. Example: rows Club\Golf, Club\Tennis, VIP give Club, Golf, Tennis, Uncategorised,
    ''' VIP. A header is inserted whenever the prefix differs from the previous row's prefix.
    ''' </summary>
    Private Sub LoadTags()
        ' A missing or null lookup row yields False, so unmasked tag names are used.
        Dim bTagMask As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)


        Dim sSQL As String = Nothing
        If bTagMask Then
            ' With masking on, the display name comes from the mask view when one exists.
            ' FullTagName always keeps the real tag name, so saving still refers to the real tag.
            sSQL = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) AS SlashPos, TN.TagName as T1,ISNULL(MaskRoleTagName,TN.TagName) as TagName, TN.TagName AS FullTagName FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & 2 & " AND " & Session("recipientstring") & " LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) DESC, DispOrder, ISNULL(MaskRoleTagName,TN.TagName)"
        Else
            sSQL = "SELECT CHARINDEX('\',TN.TagName) AS SlashPos, TN.TagName, TN.TagName as T1, TN.TagName AS FullTagName FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & 2 & " AND " & Session("recipientstring") & " ORDER BY CHARINDEX('\',TN.TagName) DESC, DispOrder, TN.TagName"
        End If

        Dim dt As New DataTable
        ' When no rows come back, the grid is still bound below, to an empty table.
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            Dim sTag As String = ""
            Dim drNew As DataRow
            Dim i As Integer = 0
            Do While i < dt.Rows.Count
                Dim dr As DataRow = dt.Rows(i)
                ' CHARINDEX is 1-based and returns 0 when there is no backslash.
                Dim iSlashPos As Integer = NZInt(dr("SlashPos"), 0)

                ' A position above 1 requires at least one character before the backslash. A name
                ' that starts with a backslash is handled as top-level.
                If iSlashPos > 1 Then    ' Nested tag. (i.e. tname\tnametops)
                    If sTag <> Left(NZStr(dr("TagName"), ""), iSlashPos - 1) Then
                        sTag = Left(NZStr(dr("TagName"), ""), iSlashPos - 1)
                        drNew = dt.NewRow
                        drNew.Item("TagName") = sTag
                        ' SlashPos -1 marks an inserted header. Real rows carry 0 or a positive
                        ' position.
                        drNew.Item("SlashPos") = -1
                        ' InsertAt pushes the current row down one place. Incrementing i here
                        ' keeps i on that row, so the increment at the end of the loop moves past
                        ' it and not back onto it.
                        dt.Rows.InsertAt(drNew, i)
                        drNew = Nothing
                        i += 1
                    End If
                    dr.BeginEdit()
                    ' Keeps everything after the first backslash only. For example, A\B\C becomes
                    ' B\C.
                    dr.Item("TagName") = Mid(NZStr(dr("TagName"), ""), iSlashPos + 1)
                    dr.EndEdit()
                    dr.AcceptChanges()
                Else    ' Not in any nested tag. (i.e. tname)
                    ' The Uncategorised header appears only on the switch from nested to top-level
                    ' rows. If every tag is top-level, sTag stays empty and no header is added.
                    If sTag <> "" Then
                        sTag = ""
                        drNew = dt.NewRow
                        drNew.Item("TagName") = "Uncategorised"
                        drNew.Item("SlashPos") = -1
                        dt.Rows.InsertAt(drNew, i)
                        drNew = Nothing
                        i += 1
                    End If
                End If

                dr = Nothing
                i += 1
            Loop
        End If
        dgTags.DataSource = dt
        dgTags.DataBind()

        ' Final clean-up
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Works the same way as LoadTags, but for permitted custom fields. Header rows get FieldType
    ''' 0. Here DispOrder sorts first, so a prefix can produce more than one header if its fields
    ''' are not consecutive.
    ''' </summary>
    Private Sub LoadFields()
        Dim sSQL As String = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & 2 & " AND " & Session("recipientstring") & " ORDER BY FN.DispOrder, CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"
        Dim dt As New DataTable
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            Dim sTopLvl As String = ""
            Dim drNew As DataRow
            Dim i As Integer = 0
            Do While i < dt.Rows.Count
                Dim dr As DataRow = dt.Rows(i)
                Dim iSlashPos As Integer = NZInt(dr("SlashPos"), 0)
                If iSlashPos > 1 Then    ' Nested field. (i.e. fname\fnametops)
                    If sTopLvl <> Left(NZStr(dr("FieldName"), ""), iSlashPos - 1) Then
                        sTopLvl = Left(NZStr(dr("FieldName"), ""), iSlashPos - 1)
                        drNew = dt.NewRow
                        drNew.Item("FieldName") = sTopLvl
                        ' With type 0, header rows fall into the plain-text branches of DataOk and
                        ' DoInsert. Their text box is empty, so they are never validated or saved.
                        drNew.Item("FieldType") = 0
                        dt.Rows.InsertAt(drNew, i)
                        drNew = Nothing
                        i += 1
                    End If
                    dr.BeginEdit()
                    dr.Item("FieldName") = Mid(NZStr(dr("FieldName"), ""), iSlashPos + 1)
                    dr.EndEdit()
                    dr.AcceptChanges()
                Else    ' Not in any nested field. (i.e. fname)
                    If sTopLvl <> "" Then
                        sTopLvl = ""
                        drNew = dt.NewRow
                        drNew.Item("FieldName") = "Uncategorised"
                        drNew.Item("FieldType") = 0
                        dt.Rows.InsertAt(drNew, i)
                        drNew = Nothing
                        i += 1
                    End If
                End If

                dr = Nothing
                i += 1
            Loop
        End If
        dgField.DataSource = dt
        dgField.DataBind()

        ' Final clean-up
        dt = Nothing
    End Sub

    ''' <summary>
    ''' For each data row, this sets up the editor matching the field type. The first date box bound
    ''' is stored under the view-state key "1sttxtDte", and every later date box shares that box's
    ''' popup calendar.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim dr As Object = e.Item.DataItem
            Select Case NZInt(dr("FieldType"), 0)
                Case 1 ' Date field type.
                    Dim txtDte As PeterBlum.PetersDatePackage.DateTextBox = e.Item.FindControl("txtDte")
                    txtDte.xDateTimeFormatInfo = CType(DTFI, System.Globalization.DateTimeFormatInfo)
                    If ViewState("1sttxtDte") IsNot Nothing Then
                        txtDte.xPopupCalendar.xSharedCalendarDateTextBox = ViewState("1sttxtDte")
                    Else
                        ViewState("1sttxtDte") = txtDte
                    End If

                Case 6 ' Lookup field type.
                    Dim ddllv As DropDownList = e.Item.FindControl("ddllv")
                    ' The row's data key selects the value list, which is split on "|". The
                    ' inserted empty-valued first item means that leaving the list unchanged saves
                    ' nothing.
                    ddllv.DataSource = Split(GetFieldValueList(ConnStr, NZStr(dgField.DataKeys.Item(e.Item.ItemIndex), "")), "|")
                    ddllv.DataBind()
                    ddllv.Items.Insert(0, New ListItem("-- Select --", ""))

                Case Else
            End Select
        ElseIf e.Item.ItemType = ListItemType.Footer Then
            ' The footer is created after all item rows, so removing the key here ends the
            ' calendar sharing for this bind. A later bind then starts with its own first date
            ' box.
            ViewState.Remove("1sttxtDte")
        End If

    End Sub

    ''' <summary>
    ''' Postback counterpart of dgField_ItemDataBound. The type is read from the grid's third cell,
    ''' the date box is shown only for type 1, and the same first-box calendar sharing is
    ''' re-established. The key is cleared afterwards.
    ''' </summary>
    Private Sub MaintainFields()
        Dim dgi As DataGridItem, txtDte As PeterBlum.PetersDatePackage.DateTextBox
        For Each dgi In dgField.Items
            txtDte = dgi.FindControl("txtDte")
            txtDte.Visible = (NZInt(dgi.Cells(2).Text, 0) = 1)
            If txtDte.Visible Then
                txtDte.xDateTimeFormatInfo = CType(DTFI, System.Globalization.DateTimeFormatInfo)
                If ViewState("1sttxtDte") IsNot Nothing Then
                    txtDte.xPopupCalendar.xSharedCalendarDateTextBox = ViewState("1sttxtDte")
                Else
                    ViewState("1sttxtDte") = txtDte
                End If
            End If
        Next dgi
        ViewState.Remove("1sttxtDte")
    End Sub

    ''' <summary>
    ''' Checks run in this order: the validators, then DataOk's type checks, then the duplicate
    ''' check. When SaveOk returns False, nothing is inserted. The form is locked and the candidate
    ''' matches are listed, so the user can pick Save Anyway or Cancel.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click

        Page.Validate()

        ' The validation summary is shown only when some validator failed.
        vsThisPage.ShowSummary = Not Page.IsValid

        If Not Page.IsValid Then Exit Sub
        If Not DataOk() Then Exit Sub
        If SaveOk() Then
            DoInsert()
        Else
            EnableControls(False)
            LoadPotentialDup()
        End If
    End Sub
    ''' <summary>
    ''' Collects every problem into one message instead of stopping at the first. Each message is
    ''' joined with the two characters \n, which the alert's JavaScript string turns into a line
    ''' break. Returns False if any check failed.
    ''' </summary>
    Private Function DataOk() As Boolean
        Dim bOK As Boolean = True
        Dim sErr As String = ""
        If cbxLogin.Checked AndAlso Not IGWebAppSecure.Main.IsValidUsername(txtUsername.Text, -1) Then
            bOK = False
            sErr &= IIf(sErr <> "", "\n", "") & "Username is already in use."
        End If

        Dim dgi As DataGridItem, txtTxt As TextBox, txtDte As PeterBlum.PetersDatePackage.DateTextBox
        For Each dgi In dgField.Items
            ' Cells(2) holds the field type as text. VB compares it with 1 numerically, so "1"
            ' selects the date branch.
            If dgi.Cells(2).Text <> 1 Then
                txtTxt = dgi.FindControl("txtTxt")
                If txtTxt.Text <> "" Then
                    Select Case dgi.Cells(2).Text
                        Case 2, 3 ' Numeric, currency field types.
                            ' Example: a numeric field (type 2) holding "abc" produces "Invalid
                            ' <field name> Data Type(Numeric expected)". Empty boxes are never
                            ' checked.
                            If Not IsNumeric(txtTxt.Text) Then
                                bOK = False
                                sErr &= IIf(sErr <> "", "\n", "") & "Invalid " & ScriptQuotes(dgi.Cells(0).Text) & " Data Type(" & IIf(dgi.Cells(2).Text = 2, "Numeric", "Currency") & " expected)."
                            End If
                    End Select
                End If
            Else    ' Date field.
                txtDte = dgi.FindControl("txtDte")
                ' An empty date box passes. Only text that is filled in but not a date is
                ' rejected.
                If Not txtDte.xIsEmpty AndAlso Not IsDate(txtDte.Text) Then
                    bOK = False
                    sErr &= IIf(sErr <> "", "\n", "") & "Invalid " & ScriptQuotes(dgi.Cells(0).Text) & " Data Type(Date expected)."
                End If
            End If
        Next dgi

        If sErr <> "" Then ClientScript.RegisterClientScriptBlock(Me.GetType(), _
            "FieldError", "<script>alert('" & sErr & "');</script>")

        Return bOK
    End Function

    ''' <summary>
    ''' Returns IsPotentialDup's result for the name plus personal and work contact details. Where
    ''' Nothing is passed, a slot is left unused.
    ''' </summary>
    Private Function SaveOk() As Boolean

        Return IsPotentialDup(txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, txtDisplayName.Text, txtPTel1.Text, txtPTel2.Text, txtPMobile.Text, txtPFax.Text, txtPEmail.Text, Nothing, txtPWebsite.Text, Nothing, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtTel1.Text, txtTel2.Text, txtMobile.Text, txtFax.Text, txtEmail.Text, Nothing, txtWebsite.Text, Nothing)

    End Function
    ''' <summary>
    ''' False locks every input, hides both grids and shows Cancel and Save Anyway while the
    ''' duplicate list is reviewed. True reverses all of this.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)
        btnCancel.Visible = Not bEnable
        btnSaveAnyway.Visible = Not bEnable
        btnSave.Enabled = bEnable
        dgField.Visible = bEnable
        dgTags.Visible = bEnable
        rblTitle.Enabled = bEnable
        txtFirstName.Enabled = bEnable
        txtLastName.Enabled = bEnable
        txtMiddleName.Enabled = bEnable
        txtDisplayName.Enabled = bEnable
        txtSuffix.Enabled = bEnable
        txtOrganisation.Enabled = bEnable
        txtDesignation.Enabled = bEnable
        txtDepartment.Enabled = bEnable
        txtAddress.Enabled = bEnable
        txtCity.Enabled = bEnable
        txtState.Enabled = bEnable
        ddlCountry.Enabled = bEnable
        txtPostalCode.Enabled = bEnable
        txtEmail.Enabled = bEnable
        txtWebsite.Enabled = bEnable
        txtTel1.Enabled = bEnable
        txtTel2.Enabled = bEnable
        txtMobile.Enabled = bEnable
        txtFax.Enabled = bEnable
        rblSex.Enabled = bEnable
        txtBirthdayYY.Enabled = bEnable
        ddlBirthdayDD.Enabled = bEnable
        ddlBirthdayMM.Enabled = bEnable
        txtRemarks.Enabled = bEnable

        txtPAddress.Enabled = bEnable
        txtPCity.Enabled = bEnable
        txtPState.Enabled = bEnable
        ddlPCountry.Enabled = bEnable
        txtPPostalCode.Enabled = bEnable
        txtPEmail.Enabled = bEnable
        txtPWebsite.Enabled = bEnable
        txtPTel1.Enabled = bEnable
        txtPTel2.Enabled = bEnable
        txtPMobile.Enabled = bEnable
        txtPFax.Enabled = bEnable

        txtHouseNo.Enabled = bEnable
        txtUnitNo.Enabled = bEnable
        txtStreet.Enabled = bEnable
        txtBuilding.Enabled = bEnable
        txtPHouseNo.Enabled = bEnable
        txtPUnitNo.Enabled = bEnable
        txtPStreet.Enabled = bEnable
        txtPBuilding.Enabled = bEnable
    End Sub
    ''' <summary>
    ''' Creates the records in dependency order: an optional login account, then the person, then
    ''' the personal role, then the organisation role if one is given. Custom field values and tags
    ''' follow, attached to the last role created. Any failure adds to sErr, which is alerted
    ''' instead of the success script.
    ''' </summary>
    Private Sub DoInsert()

        Dim sErr As String = ""
        Dim strUserID As String = Nothing
        If cbxLogin.Checked Then
            strUserID = CStr(IGWebAppSecure.Main.AddNewUser(txtUsername.Text, txtDisplayName.Text, "A", txtPwd.Text, ""))
        End If
        Dim lPersonID As Integer = 0
        Dim lRoleID As Integer
        ' And binds tighter than Or. The person is created when a requested login got a positive
        ' id, or when no login was requested (strUserID is then still Nothing).
        If cbxLogin.Checked And NZInt(strUserID, 0) > 0 Or Not cbxLogin.Checked And strUserID Is Nothing Then
            lPersonID = CreatePersonEntity(txtID.Text, NZStr(rblTitle.SelectedValue, ""), 
                                                       txtFirstName.Text, txtMiddleName.Text, 
                                                       txtLastName.Text, txtOtherName.Text, 
                                                       txtSuffix.Text, txtDisplayName.Text, 
                                                       rblSex.SelectedValue, NZInt(ddlBirthdayDD.SelectedValue, 0), 
                                                       NZInt(ddlBirthdayMM.SelectedValue, 0), NZInt(txtBirthdayYY.Text, 0), txtRemarks.Text, 
                                                       IGWebAppSecure.Main.GetCurrentLoginID(), False, Nothing, sErr, 
                                                       strUserID)
        Else
            sErr &= IIf(sErr <> "", "\n", "") & "Error creating login account."
        End If

        ' A non-positive person id stops all further inserts.
        If lPersonID > 0 Then

            ' The personal role carries no organisation, designation or department.
            lRoleID = CreateRoleEntity(lPersonID, Nothing, Nothing, Nothing, _
                                                      txtPAddress.Text, txtPCity.Text, txtPState.Text, _
                                                      ddlPCountry.SelectedValue, txtPPostalCode.Text, _
                                                      txtPTel1.Text, txtPTel2.Text, txtPFax.Text, _
                                                      txtPMobile.Text, txtPEmail.Text, Nothing, _
                                                      txtPWebsite.Text, Nothing, 0, txtPHouseNo.Text, _
                                                      txtPUnitNo.Text, txtPStreet.Text, txtPBuilding.Text, _
                                                      Nothing, Nothing, IGWebAppSecure.Main.GetCurrentLoginID(), False, _
                                                      sErr)

            ' When an organisation is entered, lRoleID is overwritten. Field values and tags then
            ' attach to the organisation role instead of the personal one.
            If Trim(txtOrganisation.Text) <> "" Then
                lRoleID = CreateRoleEntity(lPersonID, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, _
                                           txtAddress.Text, txtCity.Text, txtState.Text, _
                                           ddlCountry.SelectedValue, txtPostalCode.Text, _
                                           txtTel1.Text, txtTel2.Text, txtFax.Text, _
                                           txtMobile.Text, txtEmail.Text, Nothing, _
                                           txtWebsite.Text, Nothing, 0, txtHouseNo.Text, _
                                           txtUnitNo.Text, txtStreet.Text, txtBuilding.Text, _
                                           Nothing, Nothing, IGWebAppSecure.Main.GetCurrentLoginID(), False, _
                                           sErr)
            End If

            If lRoleID > 0 Then

                ' Insert to Other Details job detail table.
                Dim dgi As DataGridItem, sValue As String = ""
                Dim txtTxt As TextBox, txtDte As PeterBlum.PetersDatePackage.DateTextBox
                Dim iFType As Integer
                For Each dgi In dgField.Items
                    sValue = ""
                    iFType = NZInt(dgi.Cells(2).Text, 0)
                    Select Case iFType
                        Case 1 ' Date field type.
                            txtDte = dgi.FindControl("txtDte")
                            ' Dates are stored as text: day without padding, abbreviated month
                            ' name, four-digit year.
                            If Not txtDte.xIsEmpty Then sValue = Format(txtDte.xDate, "d MMM yyyy")

                        Case 6 ' Lookup field type.
                            Dim ddllv As DropDownList = dgi.FindControl("ddllv")
                            sValue = ddllv.SelectedValue

                        Case Else
                            txtTxt = dgi.FindControl("txtTxt")
                            sValue = txtTxt.Text
                            If sValue <> "" Then
                                Select Case iFType
                                    Case 3 ' Currency field type.
                                        ' Example: "1234.5" is stored as "$1,234.50". Text that is
                                        ' not numeric is stored as typed.
                                        If IsNumeric(sValue) Then sValue = Format(NZDec(sValue, 0), "$#,##0.00")
                                    Case 5
                                        ' Type 5 values are stored upper-cased.
                                        sValue = UCase(sValue)
                                End Select
                            End If
                    End Select
                    If sValue <> "" Then
                        ' Each non-empty value goes under the row's data key. A result of 0 or
                        ' less counts as failure, and the loop continues with the remaining
                        ' fields.
                        If AddRoleData(lRoleID, NZStr(dgField.DataKeys.Item(dgi.ItemIndex), ""), sValue, Nothing) <= 0 Then
                            sErr &= IIf(sErr <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgField.DataKeys.Item(dgi.ItemIndex), "")) & "\' into other details field."
                        End If
                    End If
                Next dgi

                ' Insert to contact group table.
                Dim cbxTag As CheckBox
                For Each dgi In dgTags.Items
                    cbxTag = dgi.FindControl("cbxTag")
                    ' Only boxes that are both visible and checked are saved.
                    If cbxTag.Visible AndAlso cbxTag.Checked Then
                        If AddRoleTags(lRoleID, NZStr(dgTags.DataKeys.Item(dgi.ItemIndex), ""), Nothing) <= 0 Then
                            sErr &= IIf(sErr <> "", "\n", "") & "Error Inserting \'" & ScriptQuotes(NZStr(dgTags.DataKeys.Item(dgi.ItemIndex), "")) & "\' contact group."
                        End If
                    End If
                Next dgi

            End If

        End If

        ' Send script back to parent window to update with recipient.
        If Len(sErr) > 0 Then
            ' With any error, the page stays open and shows the alert. No value is returned to the
            ' opener.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SomeError", "<script>alert('" & sErr & "');</script>")
        Else
            ' Populate individual details back to parent page? 
            Dim sScript As String
            ' Picker mode needs tid, hid and type all present. ASP.NET query-string lookups ignore
            ' case, so "tid" and "Tid" read the same key.
            If Request.QueryString("tid") <> "" And Request.QueryString("hid") <> "" And _
               Request.QueryString("type") <> "" Then

                Dim sDisplayName As String = Trim(txtDisplayName.Text)
                Dim sOrg As String = Trim(txtOrganisation.Text)
                ' Example with display name D and organisation O. Type 0 gives "D, O", and any
                ' other type gives "O" (or "D" if there is no organisation). With shid=1 and role
                ' 57, the role is appended, for example "D, O (57)".
                Dim sVal As String = ScriptQuotes(Trim(IIf(CInt(Request.QueryString("type")) = 0, _
                                    sDisplayName & IIf(Len(sOrg) > 0, ", " & sOrg, ""), _
                                    IIf(Len(sOrg) > 0, sOrg, sDisplayName)) & _
                                    IIf(Request.QueryString("shid") = 1, " (" & lRoleID & ")", "")))

                'Return recipient value to parent window
                sScript = "<script>" _
                    & "if (window.parent.opener.document.forms[0]" & JSMember(Request.QueryString("Tid")) & " != null) {window.parent.opener.document.forms[0]" & JSMember(Request.QueryString("Tid")) & ".value = '" & sVal & "';" _
                    & "window.parent.opener.document.forms[0]" & JSMember(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(CStr(lRoleID)) & "';"
                ' dtb names an optional extra box that receives the same text.
                If Len(Request.QueryString("dtb")) > 0 Then
                    sScript &= "window.parent.opener.document.forms[0]" & JSMember(Request.QueryString("dtb")) & ".value='" & sVal & "';"
                End If
                ' Fire auto post back option in parent.
                If Left(Request.QueryString("PB"), 1) = "y" Then
                    ' PB is read as "y", one separator character, then a button id. For example
                    ' "y:btnGo" clicks btnGo. A bare "y" instead posts back the opener with the
                    ' Tid field as the event target.
                    Dim sButtonID As String = Mid(Request.QueryString("PB"), 3)
                    If Len(sButtonID) > 0 Then
                        sScript &= " window.parent.opener.document.forms[0]" & JSMember(sButtonID) & ".click();"
                    Else
                        sScript &= " window.parent.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
                    End If
                End If
                ' This closes the existence guard. The popup closes even if the opener's field was
                ' not found.
                sScript &= "}window.parent.close();"
                sScript &= "</script>"
            Else
                ' Outside picker mode, the user can open the new person in the contact viewer
                ' popup. The window then closes either way.
                sScript = "<script>if (confirm('Record successfully saved.\nDo you wish to continue to edit this record?')) {" & _
                    IGWebAppSecure.Main.JSPopupWindowCall("ContactViewer.htm?PID=" & lPersonID, _
                    "Particular" & lPersonID, 915, 600, True, True, True, True) & _
                    "} self.close();</script>"
            End If

            Response.Clear()
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SuccessIn", sScript)
        End If

    End Sub

    ''' <summary>
    ''' Fills the duplicate grid. The pick column is shown only when the page was opened as a picker
    ''' (Tid present).
    ''' </summary>
    Private Sub LoadPotentialDup()
        Dim dt As New DataTable

        GetPotentialDup(dt)
        dgDupRec.Columns(0).Visible = (Request.QueryString("Tid") <> "")
        dgDupRec.DataSource = dt
        dgDupRec.DataBind()
        HighlightRowOnHover(Me.Page, dgDupRec)
        ClearDupRec()

    End Sub

    ''' <summary>
    ''' Inserts without running the validators, DataOk or the duplicate check again. The controls
    ''' are re-enabled first, so the grids are visible again.
    ''' </summary>
    Private Sub btnSaveAnyway_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSaveAnyway.Click
        EnableControls(True)
        DoInsert()
    End Sub

    ''' <summary>
    ''' Organisation details may be entered only together with an organisation name. The check
    ''' passes when the name is filled or every organisation-role field is blank.
    ''' </summary>
    Private Sub cvOrganisation_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvOrganisation.ServerValidate
        args.IsValid = (txtOrganisation.Text <> "" Or _
                    txtDesignation.Text = "" And txtDepartment.Text = "" And txtHouseNo.Text = "" And _
                    txtUnitNo.Text = "" And txtStreet.Text = "" And txtBuilding.Text = "" And txtCity.Text = "" And txtState.Text = "" And _
                    ddlCountry.SelectedValue = "" And txtPostalCode.Text = "" And _
                    txtTel1.Text = "" And txtTel2.Text = "" And txtMobile.Text = "" And _
                    txtFax.Text = "" And _
                    txtEmail.Text = "" And txtWebsite.Text = "")
    End Sub

    Private Sub cvBirthday_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvBirthday.ServerValidate
        ' Passes when the year is blank, the literal text "Year", or numeric. It fails when not
        ' numeric, or numeric but later than the current year. In every other case args keeps its
        ' default of valid.
        If Not (IsNumeric(txtBirthdayYY.Text) Or txtBirthdayYY.Text = "" Or txtBirthdayYY.Text = "Year") Then
            args.IsValid = False
        ElseIf IsNumeric(txtBirthdayYY.Text) AndAlso NZInt(txtBirthdayYY.Text, 0) > Year(Now()) Then
            args.IsValid = False
        End If

    End Sub

    ''' <summary>
    ''' A blank display name always fails validation on this request. When any name part exists, a
    ''' confirm offers the default built from them. Accepting fills the box and posts back as
    ''' btnSave, so the save runs again.
    ''' </summary>
    Private Sub cvName_ServerValidate(ByVal source As System.Object, ByVal args As System.Web.UI.WebControls.ServerValidateEventArgs) Handles cvName.ServerValidate
        args.IsValid = (Trim(txtDisplayName.Text) <> "")

        If Not args.IsValid Then
            Dim sTitle As String = NZStr(rblTitle.SelectedValue, "")
            If sTitle <> "" Or txtFirstName.Text <> "" Or txtMiddleName.Text <> "" Or txtLastName.Text <> "" Or txtSuffix.Text <> "" Then
                Dim sDefDName As String
                ' Example: title "Dr", first "A", empty middle, last "B" gives "Dr A  B", which
                ' collapses to "Dr A B".
                sDefDName = Regex.Replace(Trim(sTitle & " " & txtFirstName.Text & " " & _
                            txtMiddleName.Text & " " & txtLastName.Text & " " & _
                            txtSuffix.Text), "\s+", " ")    'Replace multiple blanks into one.
                If Len(sDefDName) > 0 Then
                    ClientScript.RegisterStartupScript(Me.GetType(), "askforconfirmation", "<script>if (confirm('Display Name is not entered.\nDo you want to use the default: \'" & System.Web.HttpUtility.JavaScriptStringEncode(sDefDName) & "\'?')) {document.getElementById('txtDisplayName').value = '" & System.Web.HttpUtility.JavaScriptStringEncode(sDefDName) & "';__doPostBack('btnSave','');} else {document.getElementById('txtDisplayName').focus();}</script>")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels the duplicate review and restores the editable form without saving.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        EnableControls(True)
    End Sub

    Private Sub dgDupRec_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim dr As Object = e.Item.DataItem
            ' Rows the user may view become a popup link to the summary page. All other rows are
            ' shown as greyed text. The name is HTML-encoded in both cases.
            Dim blnCanView As Boolean = (dr("CanView") > 0)
            Dim litDispName As Literal = e.Item.FindControl("litDispName")
            litDispName.Text = IIf(blnCanView, IGWebAppSecure.Main.JSPopupWindowHTML("ParticularsSummary.aspx?PID=" & dr("PersonID"), "InfoSummary" & dr("RoleID"), System.Web.HttpUtility.HtmlEncode(NZStr(dr("DisplayName"), "")) & " (" & dr("PersonID") & ")", 420, 300, True, True, True, True, ""), _
                                "<span class='DisableStyle'>" & System.Web.HttpUtility.HtmlEncode(NZStr(dr("DisplayName"), "")) & " (" & dr("PersonID") & ")</span>")
        End If
    End Sub

    'Add event handler for the ItemCreated event
    Private Sub dgDupRec_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgDupRec.ItemCreated
        ' ItemCreated runs both when binding and when rows are rebuilt from view state. Attaching
        ' the handler here lets CheckedChanged fire on postback.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim cbxPick As CheckBox = e.Item.FindControl("cbxPick")
            AddHandler cbxPick.CheckedChanged, AddressOf CheckChange
        End If
    End Sub

    Private Sub CheckChange(ByVal sender As Object, ByVal e As System.EventArgs)
        ' The checkbox's parent is its table cell, and the cell's parent is the grid row.
        Dim dgItem As DataGridItem = sender.Parent.Parent
        ReturnPickerValue(dgItem.ItemIndex)
    End Sub

    ''' <summary>
    ''' Returns the picked duplicate to the opener window. It uses the same text rule as DoInsert,
    ''' plus the login id field lid. A hidden name of "&amp;nbsp;" counts as empty. Any type other
    ''' than "Individual" is used as the organisation text. A missing or non-numeric login id is
    ''' sent as -1.
    ''' </summary>
    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        Dim sDispName As String = CType(dgDupRec.Items.Item(dgIndex).FindControl("hDispName"), HtmlInputHidden).Value
        Dim sType As String = dgDupRec.Items.Item(dgIndex).Cells(2).Text
        Dim nLoginID As Integer = NZInt(CType(dgDupRec.Items.Item(dgIndex).FindControl("hLoginID"), HtmlInputHidden).Value, -1)
        Dim sVal As String = ScriptQuotes(Trim(IIf(NZInt(Request.QueryString("type"), 0) = 0, IIf(sDispName <> "&nbsp;", sDispName, "") & IIf(sType <> "Individual", ", " & sType, ""), IIf(sType <> "Individual", sType, IIf(sDispName <> "&nbsp;", sDispName, ""))) & IIf(Request.QueryString("shid") = 1, " (" & dgDupRec.DataKeys.Item(dgIndex) & ")", "")))

        Dim sScript As String
        sScript = "<script>" _
            & "if (window.opener.document.forms[0]" & JSMember(Request.QueryString("Tid")) & " != null) {window.opener.document.forms[0]" & JSMember(Request.QueryString("Tid")) & ".value = '" & sVal & "';" _
            & "window.opener.document.forms[0]" & JSMember(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(CStr(dgDupRec.DataKeys.Item(dgIndex))) & "';" _
            & "window.opener.document.forms[0]" & JSMember(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(CStr(nLoginID)) & "';"
        If Len(Request.QueryString("dtb")) > 0 Then
            sScript &= "window.opener.document.forms[0]" & JSMember(Request.QueryString("dtb")) & ".value='" & sVal & "';"
        End If
        ' PB must equal "y" exactly here. It always posts back with the Tid field as target, with
        ' no button option.
        If Request.QueryString("PB") = "y" Then sScript &= " window.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
        sScript &= "}window.close();"
        sScript &= "</script>"
        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "ReturnValue", sScript)

    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "CloseME", "<script>self.close();</script>")
    End Sub

    ''' <summary>
    ''' A positive role id copies that role's organisation and address details into the work fields,
    ''' with the country set through the returned text. Otherwise the work fields are cleared. The
    ''' country list keeps its selection.
    ''' </summary>
    Private Sub txtRoleID_OnChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtRoleID.OnChange
        If txtRoleID.RoleID > 0 Then
            Dim sCountry As String = ""
            GetRoleDetails2(txtRoleID.RoleID, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtOrganisation.Text, txtDesignation.Text, txtDepartment.Text, txtHouseNo.Text, txtUnitNo.Text, txtStreet.Text, txtBuilding.Text, Nothing, txtCity.Text, txtState.Text, sCountry, txtPostalCode.Text, txtTel1.Text, txtTel2.Text, txtFax.Text, txtMobile.Text, txtEmail.Text, Nothing, txtWebsite.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
            AssignDDLValue(sCountry, ddlCountry, True, "", 0, True)
        Else
            txtOrganisation.Text = ""
            txtDesignation.Text = ""
            txtDepartment.Text = ""
            txtAddress.Text = ""
            txtCity.Text = ""
            txtState.Text = ""
            txtPostalCode.Text = ""
            txtTel1.Text = ""
            txtTel2.Text = ""
            txtFax.Text = ""
            txtMobile.Text = ""
            txtEmail.Text = ""
            txtWebsite.Text = ""
            txtHouseNo.Text = ""
            txtUnitNo.Text = ""
            txtStreet.Text = ""
            txtBuilding.Text = ""
        End If
    End Sub

    Private Sub txtPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPostalCode.TextChanged
        ' In a VB string comparison, an empty string equals Nothing. So the placeholder selection
        ' is also replaced by the default country before the lookup.
        If ddlCountry.SelectedValue = Nothing Then ddlCountry.SelectedValue = "Singapore"
        ' Fills house number, street and building from the postal code, then moves focus to the
        ' unit number, which the lookup leaves untouched.
        GetAddressFromCountryPostalCode(ddlCountry.SelectedValue, txtPostalCode.Text, txtHouseNo.Text, "", txtStreet.Text, txtBuilding.Text, "")
        txtUnitNo.Focus()
    End Sub

    Private Sub txtPPostalCode_TextChanged(sender As Object, e As EventArgs) Handles txtPPostalCode.TextChanged
        If ddlPCountry.SelectedValue = Nothing Then ddlPCountry.SelectedValue = "Singapore"
        GetAddressFromCountryPostalCode(ddlPCountry.SelectedValue, txtPPostalCode.Text, txtPHouseNo.Text, "", txtPStreet.Text, txtPBuilding.Text, "")
        txtPUnitNo.Focus()
    End Sub

    ' Builds a bracket member accessor for a form element name in client script.
    Private Shared Function JSMember(ByVal sName As String) As String
        ' The True argument adds surrounding double quotes. Example: txt$Box becomes ["txt$Box"],
        ' which works where dot notation would not.
        Return "[" & System.Web.HttpUtility.JavaScriptStringEncode(sName, True) & "]"
    End Function

End Class

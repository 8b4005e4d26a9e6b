Imports Telerik.Web.UI

''' <summary>
''' Lets the user add values to fields that a role does not yet have, then saves them and refreshes
''' the window that opened the page. On the first load, LoadFields queries the editable, unused
''' fields, inserts a heading row for each backslash prefix group and binds the result to dgField.
''' dgField_ItemDataBound then fills each list-of-values dropdown. On postback, MaintainFields
''' resets which date pickers are visible. btnAddField_Click reads each row's input according to the
''' field type held in the grid's third cell and saves every non-empty value with AddRoleData.
''' </summary>
Public Class NewField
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

    ''' <summary>
    ''' The grid is built only on the first request; later requests just restore the date picker
    ''' visibility on the rows that were kept across the postback.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        If Not IsPostBack Then
            LoadFields()
        Else
            MaintainFields()
        End If
    End Sub

    Private Sub LoadFields()
        Dim strSQL As String
        Dim dt As DataTable
        ' Returns fields the user may edit, minus those already stored for the RoleID in the query
        ' string (0 if it is missing). Rows whose names contain a backslash sort first, grouped by
        ' name, and plain names sort last, which is the order the heading logic below relies on.
        strSQL = "SELECT CHARINDEX('\',FN.FieldName) AS SlashPos, FN.FieldName, FieldType, FN.FieldName AS FullFieldName" & _
            " FROM tblCtcFieldNames FN INNER JOIN tblCtcFieldNamesSecurity FNS ON FN.FieldName = FNS.FieldName AND Permission = " & Permission.Edit & _
            " AND " & Session("recipientstring") & _
            " WHERE FN.FieldName NOT IN (SELECT FieldName FROM tblCtcRoleData WHERE RoleID = " & NZInt(Request.QueryString("RoleID"), 0) & _
            ") ORDER BY CHARINDEX('\',FN.FieldName) DESC, FN.FieldName"
        dt = New DataTable

        ' When nothing comes back, the popup shows an alert and closes itself instead of showing
        ' an empty grid.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Dim str As String = ""
            Dim intpos As Int32
            Dim dr As DataRow
            Dim mr As DataRow
            Dim i As Int32 = 0
            ' A post-test loop is used because the row count was already checked to be above zero.
            Do
                dr = dt.Rows(i)
                intpos = NZInt(dr.Item("SlashPos"), 0)
                ' CHARINDEX counts from 1 and returns 0 when there is no backslash. A backslash at
                ' position 1 leaves an empty prefix, so such a row is treated like an unprefixed
                ' name.
                If intpos > 1 Then
                    ' A heading row is added only when the prefix changes, so each group gets one
                    ' heading. For example, "Contact\Phone" has SlashPos 8, giving the prefix
                    ' "Contact".
                    If str <> Left(NZStr(dr.Item("FieldName"), ""), intpos - 1) Then
                        str = Left(NZStr(dr.Item("FieldName"), ""), intpos - 1)
                        mr = dt.NewRow
                        mr.Item("FieldName") = str
                        mr.Item("FieldType") = 0
                        ' Inserting at i pushes the current row to i+1. The extra increment keeps
                        ' i pointing at that row, so the loop's own increment moves on to the next
                        ' unprocessed row.
                        dt.Rows.InsertAt(mr, i)
                        mr = Nothing
                        i += 1
                    End If
                    dr.BeginEdit()
                    ' Only the part after the backslash is shown, so "Contact\Phone" becomes
                    ' "Phone". FullFieldName keeps the complete name.
                    dr.Item("FieldName") = Mid(NZStr(dr.Item("FieldName"), ""), intpos + 1)
                    dr.EndEdit()
                    dr.AcceptChanges()
                Else
                    ' The first unprefixed row that follows any prefixed group gets an
                    ' "Uncategorised" heading. If no names have a prefix, no heading is added.
                    If str <> "" Then
                        str = ""
                        mr = dt.NewRow
                        mr.Item("FieldName") = "Uncategorised"
                        mr.Item("FieldType") = 0
                        dt.Rows.InsertAt(mr, i)
                        mr = Nothing
                        i += 1
                    End If
                End If
                dr = Nothing
                i += 1
            Loop While i < dt.Rows.Count
            dgField.DataSource = dt
            dgField.DataBind()
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>alert('There are no additional fields for you to add.');self.close();</script>")
        End If
        dt = Nothing
    End Sub

    ''' <summary>
    ''' Heading rows have FieldType 0, so neither case below applies to them.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgField.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim dr As Object = e.Item.DataItem
            Select Case NZInt(dr("FieldType"), 0)
                Case Field_Type.Dte
                    Dim txtDte As RadDatePicker = e.Item.FindControl("txtDte")
                Case Field_Type.LOV
                    Dim ddllv As DropDownList = e.Item.FindControl("ddllv")
                    ' The choices come from GetFieldValueList as a pipe-separated string, looked
                    ' up by the row's data key.
                    ddllv.DataSource = Split(GetFieldValueList(ConnStr, NZStr(dgField.DataKeys(e.Item.ItemIndex), "")), "|")
                    ddllv.DataBind()
                    ' The blank first entry means that, unless the user picks a value, the
                    ' selected value is empty and the row is skipped when saving.
                    ddllv.Items.Insert(0, New System.Web.UI.WebControls.ListItem("-- Select --", ""))
            End Select
        ElseIf e.Item.ItemType = ListItemType.Footer Then
        End If
    End Sub

    ''' <summary>
    ''' Every grid row is expected to contain a txtDte control. The field type is read back from the
    ''' third cell's text because the bound data item is not available on postback.
    ''' </summary>
    Private Sub MaintainFields()
        Dim dgr As DataGridItem
        For Each dgr In dgField.Items
            Dim txtDte As RadDatePicker = CType(dgr.FindControl("txtDte"), RadDatePicker)
            ' The date picker is shown only on date fields.
            txtDte.Visible = (NZInt(dgr.Cells(2).Text, 0) = Field_Type.Dte)
        Next dgr
    End Sub

    ''' <summary>
    ''' The save goes on through every row even after an AddRoleData call returns 0 or less. Any
    ''' single failure turns the result into an alert rather than closing the popup.
    ''' </summary>
    Private Sub btnAddField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddField.Click
        Me.Page.Validate()
        If Not Me.Page.IsValid Then Exit Sub
        Dim blnPass As Boolean = True
        Dim dgr As DataGridItem
        Dim lngFieldType As Int32
        Dim strMsg As String = ""
        Dim strContent As String = ""
        For Each dgr In dgField.Items
            strContent = ""
            ' The third cell holds the field type. Empty text gives 0, which falls to Case Else.
            lngFieldType = NZInt(dgr.Cells(2).Text, 0)
            Select Case lngFieldType
                Case Field_Type.Dte
                    Dim txtDte As RadDatePicker = CType(dgr.FindControl("txtDte"), RadDatePicker)
                    ' An empty picker leaves strContent empty, so nothing is saved for that row.
                    If Not txtDte.IsEmpty Then strContent = Format(txtDte.SelectedDate, "d MMM yyyy")
                Case Field_Type.LOV
                    Dim ddllv As DropDownList = CType(dgr.FindControl("ddllv"), DropDownList)
                    strContent = ddllv.SelectedValue
                Case Else
                    Dim txtTxt As TextBox = CType(dgr.FindControl("txtTxt"), TextBox)
                    strContent = txtTxt.Text
                    If strContent <> "" Then
                        Select Case lngFieldType
                            Case Field_Type.Cur
                                If IsNumeric(strContent) Then
                                    ' Numeric text is stored as currency, so "1234.5" becomes
                                    ' "$1,234.50". Text that is not numeric is stored exactly as
                                    ' typed.
                                    strContent = Format(NZDec(strContent, 0), "$#,##0.00")
                                End If
                            Case Field_Type.State
                                strContent = UCase(strContent)
                        End Select
                    End If
            End Select
            ' Rows whose value ends up empty, including heading rows, are not sent to AddRoleData.
            If strContent <> "" Then
                If AddRoleData(NZInt(Request.QueryString("RoleID"), 0), NZStr(dgField.DataKeys(dgr.ItemIndex), ""), _
                    strContent, strMsg) <= 0 Then blnPass = False
            End If
        Next dgr
        If blnPass Then
            Response.Clear()
            ' On success the script sets hRefresh on the opener to 1, submits the opener's first
            ' form and closes the popup. It does this only if the opener is still open and has
            ' that element.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value = 1;window.opener.document.forms[0].submit();self.close();}}</script>")
        Else
            ' The message collected from AddRoleData is escaped for the script string, and each
            ' HTML break becomes a line break inside the alert.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>alert('" & Replace(ScriptQuotes(strMsg), "<br>", "\n") & "');</script>")
        End If
    End Sub

End Class

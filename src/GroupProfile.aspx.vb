Imports iKnowledgeBase.BasicUtil
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data


''' <summary>
''' Shows and edits a contact group's profile, which is a photo plus two grids of configurable
''' fields chosen by the group's type. Every request rereads GroupID from the query string and looks
''' up GroupType, and every load and save method below uses both. The first load binds both grids
''' disabled and loads the photo; without edit permission the edit link is hidden and the photo
''' becomes read-only. The edit link enables the grids, and saving walks every grid row, writing
''' each value either through the field's own SaveTo SQL or into tblCtcGroupFieldData. A postback
''' carrying "MyCustomArgument" while the hidden change flag is "1" runs the same save. The grids
''' are rebound after each action.
''' </summary>
Public Class GroupProfile
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents qafImgPhoto As Global.iKnowledgeBase.QuickAttachFile
    Protected WithEvents lbnUpdate As Global.System.Web.UI.WebControls.LinkButton
    Protected WithEvents dgField As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents divCG As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents dgFieldCG As Global.System.Web.UI.WebControls.DataGrid
    Protected WithEvents btnSave As Global.System.Web.UI.WebControls.Button
    Protected WithEvents btnCancel As Global.System.Web.UI.WebControls.Button
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Hidden input set to 1 by the onChange handlers attached to every bound text box and
    ''' dropdown, and cleared after a save or cancel. Page_Load reads it to decide whether a custom
    ''' postback should save.
    ''' </summary>
    Protected WithEvents hHaveChanged As Global.System.Web.UI.HtmlControls.HtmlInputHidden

    ''' <summary>
    ''' Group whose profile is shown, taken from the GroupID query-string value on every request, or
    ''' 0 when that value is absent.
    ''' </summary>
    Dim GroupID As Integer

    ''' <summary>
    ''' Type of the group, looked up from GroupID. It selects which field definitions apply and,
    ''' together with GroupID and the field name, keys the rows in tblCtcGroupFieldData.
    ''' </summary>
    Dim GroupType As String
    ''' <summary>
    ''' Client script that posts the page back with the event argument "MyCustomArgument", the same
    ''' argument Page_Load checks for on postback.
    ''' </summary>
    Dim PostBackStr As String

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Registering the postback reference here, before the postback branch, means a client call
        ' carrying "MyCustomArgument" arrives in the standard event-argument field that the
        ' postback branch reads.
        PostBackStr = ClientScript.GetPostBackEventReference(Me, "MyCustomArgument")
        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        GroupType = iCtcGroups.GetGroupType(GroupID)

        ' Runs the client function resetHidden when Save is clicked, before the form posts.
        btnSave.Attributes.Add("OnClick", "resetHidden();")

        ' Fields and the photo are bound only on the first request. On postbacks the event
        ' handlers rebind them after they act, so values typed by the user are not overwritten
        ' before they are read.
        If Page.IsPostBack = False Then

            LoadGroupFields(GroupType)
            dgField.Enabled = False

            LoadGroupFieldCG(GroupType)
            dgFieldCG.Enabled = False
            LoadPhoto(GroupID)

            ' Permission is checked against the current login. Without Edit rights the page stays
            ' in view mode: there is no edit link and the photo control is read-only.
            If iCtcGroups.CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID(), GroupID, Permission.Edit) = False Then
                lbnUpdate.Visible = False
                qafImgPhoto.AttachmentAccess = Global.iKnowledgeBase.QuickAttachFile.AttAccess.ReadOnly
            End If
        End If
        If Page.IsPostBack Then
            ' The standard postback event-argument field holds "MyCustomArgument" only when the
            ' registered client script caused the postback. Save-button clicks arrive through the
            ' normal button event instead.
            Dim arg As String = Request.Item(postEventArgumentID)
            ' All three conditions are needed to save from a custom postback: the custom argument,
            ' a recorded change, and edit permission rechecked on the server. Otherwise a custom
            ' postback with no edits, or one from a user without rights, would write to the
            ' database.
            If arg = "MyCustomArgument" And hHaveChanged.Value = "1" AndAlso iCtcGroups.CanAccessGroup(IGWebAppSecure.Main.GetCurrentLoginID(), GroupID, Permission.Edit) Then
                Call Me.btnSave_Click(sender, e)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Shows the NoPhoto image from the session's skin path unless the group has an info record
    ''' holding an image file named "Photo". In that case it shows that file's thumbnail, and the
    ''' file is what a new upload replaces.
    ''' </summary>
    Private Sub LoadPhoto(ByVal GroupID As Integer)
        qafImgPhoto.InfoID = iCtcGroups.GetGroupInfoID(GroupID)
        qafImgPhoto.ImageUrl = Session("SkinPath") & "/images/draraVel/NoPhoto.gif"
        If qafImgPhoto.InfoID > 0 Then
            ' Searches only the extensions gif, jpg, jpeg, png and bmp, given as a comma-separated
            ' list. A result greater than 0 is taken as the ID of the existing photo file.
            qafImgPhoto.AttachmentReplacesFileID = iKnowledgeBase.KBAPI.SearchForFileInNugget(qafImgPhoto.InfoID, "Photo", "gif,jpg,jpeg,png,bmp", ",", "")
            If qafImgPhoto.AttachmentReplacesFileID > 0 Then
                qafImgPhoto.Text = "Click to replace the photo"
                qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
            End If
        End If
    End Sub

    ''' <summary>
    ''' Binds the main grid with the field definitions whose DispOrder is below 20, sorted by
    ''' DispOrder. The other grid takes DispOrder above 20, so a definition with DispOrder exactly
    ''' 20 appears in neither grid.
    ''' </summary>
    Private Sub LoadGroupFields(ByVal GroupType As String)
        Dim tSQL As String
        tSQL = " SELECT FieldID, tblCtcGroupFields.FieldName,FieldType,Enable,defaultValue,dFlag,SaveTo,ddlList,isDataNumeric, maxSize, width, style " & _
                " FROM  tblCtcGroupFields INNER JOIN  tblCtcGroupFieldsSecurity ON tblCtcGroupFields.FieldName = tblCtcGroupFieldsSecurity.FieldName" & _
                " WHERE DispOrder<20 AND GroupType LIKE " & SQLQuotes("%" & GroupType & "|%", DBType.DBStringN) & _
                " ORDER BY DispOrder"

        Dim dt As New DataTable
        ' When ExecSQLDR reports no result, the grid keeps its previous data source.
        If ExecSQLDR(tSQL, dt) Then
            dgField.DataSource = dt
            dgField.DataBind()
        End If
    End Sub
    ''' <summary>
    ''' Binds the second grid with definitions whose DispOrder is above 20. Its container div is
    ''' hidden first and is shown only when ExecSQLDR reports a result, so a group type without such
    ''' fields shows no empty section.
    ''' </summary>
    Private Sub LoadGroupFieldCG(ByVal GroupType As String)
        Dim tSQL As String
        tSQL = " SELECT FieldID, tblCtcGroupFields.FieldName,FieldType,Enable,defaultValue,dFlag,SaveTo,ddlList,isDataNumeric, maxSize, width, style " & _
                " FROM  tblCtcGroupFields INNER JOIN  tblCtcGroupFieldsSecurity ON tblCtcGroupFields.FieldName = tblCtcGroupFieldsSecurity.FieldName" & _
                " WHERE DispOrder>20 AND GroupType LIKE " & SQLQuotes("%" & GroupType & "|%", DBType.DBStringN) & _
                " ORDER BY DispOrder"

        Dim dt As New DataTable
        divCG.Attributes("style") = "display:none;"
        dgFieldCG.Visible = False
        If ExecSQLDR(tSQL, dt) Then
            divCG.Attributes("style") = "display:block;"
            dgFieldCG.Visible = True
            dgFieldCG.DataSource = dt
            dgFieldCG.DataBind()
        Else
            divCG.Attributes("style") = "display:none;"
            dgFieldCG.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Builds the display value for a field that takes its value from SQL. The field's defaultValue
    ''' query gets its "|Field|" token replaced by the quoted group ID and is run as a scalar. A
    ''' null result gives "", and an empty query is not run.
    ''' </summary>
    Private Function getdefaultFieldValue(ByVal whereField As String, ByVal SQL As String) As String
        Dim retValue As String = ""
        SQL = Replace(SQL, "|Field|", SQLQuotes(whereField))
        If Len(SQL) > 0 Then
            retValue = NZStr(ExecSQLScalar(SQL), "")
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Writes a field through its SaveTo SQL. "|FieldValue|" is replaced by the quoted new value,
    ''' and then a space and the quoted group ID are appended to the end. For this reason a SaveTo
    ''' statement must end where the group ID belongs, for example "... WHERE GroupID =".
    ''' </summary>
    Private Function setSaveToFieldValue(ByVal whereField As String, ByVal Field As String, ByVal SQL As String) As String
        Dim retValue As String = ""
        SQL = Replace(SQL, "|FieldValue|", SQLQuotes(Field))
        Dim SQLTotal As String = SQL + " " + SQLQuotes(whereField)
        ExecSQLNonQuery(SQLTotal)
        If Len(SQL) > 0 Then
            retValue = NZStr(ExecSQLScalar(SQLTotal), "")
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Counts the tblCtcGroupFieldData rows for this group, type and field. The count is converted
    ''' to Boolean on return, so 0 gives False and any other count gives True, which decides between
    ''' insert and update.
    ''' </summary>
    Private Function checkGroupFieldDataExist(ByVal GroupID As Integer, ByVal GroupType As String, ByVal FieldName As String) As Boolean
        Dim tSQL As String = "SELECT Count (GroupID) FROM tblCtcGroupFieldData  WHERE     (GroupID = " & SQLQuotes(GroupID) & ") AND (GroupType =" & SQLQuotes(GroupType) & ") AND (FieldName = " & SQLQuotes(FieldName) & ") "
        If Len(tSQL) > 0 Then
            Return NZStr(ExecSQLScalar(tSQL), "")
        End If
    End Function

    ''' <summary>
    ''' Returns the stored value of a field kept in tblCtcGroupFieldData, or "" when no row exists
    ''' or the value is null.
    ''' </summary>
    Private Function getGroupFieldData(ByVal GroupID As Integer, ByVal GroupType As String, ByVal FieldName As String) As String
        Dim retValue As String = ""
        Dim tSQL As String = "SELECT FieldData FROM tblCtcGroupFieldData  WHERE     (GroupID = " & SQLQuotes(GroupID) & ") AND (GroupType =" & SQLQuotes(GroupType) & ") AND (FieldName = " & SQLQuotes(FieldName) & ") "
        If Len(tSQL) > 0 Then
            retValue = NZStr(ExecSQLScalar(tSQL), "")
        End If
        Return retValue
    End Function

    ''' <summary>
    ''' Inserts a stored field value, recording CreatedBy. The return value is what ExecSQLNonQuery
    ''' reports, converted with NZInt so that null becomes 0.
    ''' </summary>
    Public Function createGroupFieldData(ByVal GroupID As Integer, ByVal GroupType As String, ByVal FieldName As String, ByVal CreatedBy As Integer, ByVal FieldData As String) As Integer
        Dim tSQL As String = "INSERT INTO tblCtcGroupFieldData (GroupID, GroupType, FieldName, CreatedBy, FieldData) VALUES     (" & SQLQuotes(GroupID) & "," & SQLQuotes(GroupType) & "," & SQLQuotes(FieldName) & "," & SQLQuotes(CreatedBy) & "," & SQLQuotes(FieldData) & ")"
        If Len(tSQL) > 0 Then
            Return NZInt(ExecSQLNonQuery(tSQL), 0)
        End If
    End Function

    ''' <summary>
    ''' Overwrites a stored field value and stamps ModifiedDate with the database server's getDate()
    ''' and ModifiedBy with the caller's ID. The row is matched on the same three keys used by the
    ''' count and read queries.
    ''' </summary>
    Public Function updateGroupFieldData(ByVal GroupID As Integer, ByVal GroupType As String, ByVal FieldName As String, ByVal ModifiedBy As Integer, ByVal FieldData As String) As Integer
        Dim tSQL As String = " UPDATE    tblCtcGroupFieldData SET FieldData =" & SQLQuotes(FieldData) & ", ModifiedDate = getDate(), ModifiedBy=" & SQLQuotes(ModifiedBy) & " WHERE " & _
                        "    (GroupID = " & SQLQuotes(GroupID) & ") AND (GroupType =" & SQLQuotes(GroupType) & ") AND (FieldName = " & SQLQuotes(FieldName) & ") "
        Return NZInt(ExecSQLNonQuery(tSQL), 0)
    End Function
#Region "Edit Profile"
    ''' <summary>
    ''' Switches to edit mode. Both grids are enabled and rebound so their inputs become editable
    ''' with fresh values, and the Save and Cancel buttons replace the edit link.
    ''' </summary>
    Protected Sub lbnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lbnUpdate.Click
        dgFieldCG.Enabled = True
        dgField.Enabled = True
        lbnUpdate.Visible = False
        btnSave.Visible = True
        btnCancel.Visible = True
        LoadGroupFields(GroupType)
        LoadGroupFieldCG(GroupType)
        LoadPhoto(GroupID)
    End Sub


    ''' <summary>
    ''' Saves every row of both grids. For the row's type, the third cell's text is tested against
    ''' the same codes used when binding: 4 and 7 for text boxes, 6 for dropdowns. Rows with dFlag
    ''' set write through their SaveTo SQL. Rows without dFlag and without SaveTo are inserted or
    ''' updated in tblCtcGroupFieldData. A row with no dFlag but a SaveTo value is not written.
    ''' </summary>
    Private Function UpdateProfile(ByVal GroupID As Integer) As Boolean
        For Each Item As DataGridItem In dgField.Items
            Dim txtTxt As TextBox = CType(Item.FindControl("txtTxt"), TextBox)
            Dim ddllv As DropDownList = CType(Item.FindControl("ddllv"), DropDownList)
            Dim lblFieldName As Label = CType(Item.FindControl("lblFieldName"), Label)
            Dim lblSaveTo As Label = CType(Item.FindControl("lblSaveTo"), Label)
            Dim lblDFlag As Label = CType(Item.FindControl("lblDFlag"), Label)
            ' dFlag comes from a hidden label in the row, so it reflects the definition as it was
            ' bound, not a new database read.
            Dim dFlag As Boolean = NZBool(lblDFlag.Text, False)

            ' Reads the group name again for each row, before that row writes. When the row that
            ' renames the group is reached, this therefore still holds the old name, which the
            ' rename comparison below needs.
            Dim groupName As String = NZStr(ExecSQLScalar("SELECT GroupName FROM tblCtcGroups WHERE GroupID=" & GroupID), "")
            Dim newGroupName As String = txtTxt.Text

            If dFlag = True And (Item.Cells(2).Text = 4 Or Item.Cells(2).Text = 7) Then
                If Len(lblSaveTo.Text) > 0 Then
                    setSaveToFieldValue(GroupID, NZStr(txtTxt.Text, ""), NZStr(lblSaveTo.Text, ""))
                End If
                ' Matches SaveTo statements containing this exact text, with two spaces before
                ' GroupName. If the name changed, child labels are renamed from the old name to
                ' the new one so they follow the group.
                If InStr(lblSaveTo.Text, "UPDATE tblCtcGroups SET  GroupName") > 0 Then
                    If newGroupName <> groupName Then
                        iCtcGroups.renameGroupsChildLabel(GroupID, newGroupName, groupName)
                    End If
                End If
            ElseIf dFlag = False And (Item.Cells(2).Text = 4 Or Item.Cells(2).Text = 7) And lblSaveTo.Text = String.Empty Then
                If Not checkGroupFieldDataExist(GroupID, GroupType, lblFieldName.Text) Then
                    createGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), txtTxt.Text)
                Else
                    updateGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), txtTxt.Text)
                End If
            End If

            If dFlag = True And Item.Cells(2).Text = 6 Then
                ' The dropdown value "0" counts as no choice, so a row left at "0" keeps its
                ' previous value instead of saving "0".
                If Not ddllv.SelectedValue = "0" And Len(lblSaveTo.Text) > 0 Then
                    setSaveToFieldValue(GroupID, NZStr(ddllv.SelectedValue, ""), NZStr(lblSaveTo.Text, ""))
                End If
            ElseIf dFlag = False And Item.Cells(2).Text = 6 And lblSaveTo.Text = String.Empty Then
                If Not ddllv.SelectedValue = "0" Then
                    If Not checkGroupFieldDataExist(GroupID, GroupType, lblFieldName.Text) Then
                        createGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), ddllv.SelectedValue)
                    Else
                        updateGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), ddllv.SelectedValue)
                    End If

                End If
            End If
        Next
        ' Same rules as the main grid loop, except that controls use the CG-suffixed IDs and no
        ' group-rename handling is done.
        For Each Item As DataGridItem In dgFieldCG.Items
            Dim txtTxt As TextBox = CType(Item.FindControl("txtTxtCG"), TextBox)
            Dim ddllv As DropDownList = CType(Item.FindControl("ddllvCG"), DropDownList)
            Dim lblFieldName As Label = CType(Item.FindControl("lblFieldNameCG"), Label)
            Dim lblSaveTo As Label = CType(Item.FindControl("lblSaveToCG"), Label)
            Dim lblDFlag As Label = CType(Item.FindControl("lblDFlagCG"), Label)
            Dim dFlag As Boolean = NZBool(lblDFlag.Text, False)
            If dFlag = True And (Item.Cells(2).Text = 4 Or Item.Cells(2).Text = 7) Then
                If Len(lblSaveTo.Text) > 0 Then
                    setSaveToFieldValue(GroupID, NZStr(txtTxt.Text, ""), NZStr(lblSaveTo.Text, ""))
                End If
            ElseIf dFlag = False And (Item.Cells(2).Text = 4 Or Item.Cells(2).Text = 7) And lblSaveTo.Text = String.Empty Then
                If Not checkGroupFieldDataExist(GroupID, GroupType, lblFieldName.Text) Then
                    createGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), txtTxt.Text)
                Else
                    updateGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), txtTxt.Text)
                End If
            End If

            If dFlag = True And Item.Cells(2).Text = 6 Then
                If Not ddllv.SelectedValue = "0" And Len(lblSaveTo.Text) > 0 Then
                    setSaveToFieldValue(GroupID, NZStr(ddllv.SelectedValue, ""), NZStr(lblSaveTo.Text, ""))
                End If
            ElseIf dFlag = False And Item.Cells(2).Text = 6 And lblSaveTo.Text = String.Empty Then
                If Not ddllv.SelectedValue = "0" Then
                    If Not checkGroupFieldDataExist(GroupID, GroupType, lblFieldName.Text) Then
                        createGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), ddllv.SelectedValue)
                    Else
                        updateGroupFieldData(GroupID, GroupType, lblFieldName.Text, GetCurrentPersonID(), ddllv.SelectedValue)
                    End If

                End If
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Configures each bound row of the main grid. Both inputs start hidden and only the one
    ''' matching FieldType is shown. Type 4 is a single-line box, 6 a dropdown filled from the row's
    ''' ddlList query, and 7 a multi-line box. The value comes from the defaultValue query when
    ''' dFlag is set, and from the stored field data otherwise.
    ''' </summary>
    Private Sub dgField_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgField.ItemDataBound
        Select Case e.Item.ItemType
            ' Header, footer and other non-data rows have no DataItem, so only item and
            ' alternating-item rows are processed.
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim txtTxt As TextBox = CType(e.Item.FindControl("txtTxt"), TextBox)
                Dim ddllv As DropDownList = CType(e.Item.FindControl("ddllv"), DropDownList)
                Dim lblFieldName As Label = CType(e.Item.FindControl("lblFieldName"), Label)
                Dim ddlList As String
                ddlList = NZStr(e.Item.DataItem("ddlList"), "")
                Dim fieldWidth As String
                Dim fieldStyle As String
                Dim dFlag As Boolean
                Dim isDataNumeric As Boolean = NZBool(e.Item.DataItem("isDataNumeric"), False)
                Dim maxSize As Integer = NZInt(e.Item.DataItem("maxSize"), 0)
                fieldWidth = NZStr(e.Item.DataItem("width"), "")
                fieldStyle = NZStr(e.Item.DataItem("Style"), "")
                ' Both inputs are hidden by default, so a row whose FieldType is not 4, 6 or 7, or
                ' a dropdown row with an empty ddlList, shows only its label.
                txtTxt.Attributes.Item("style") = "display:none"
                ddllv.Attributes.Item("style") = "display:none"
                e.Item.Cells(0).Width = 200
                e.Item.CssClass = "ViewerText SubSubTitle"
                dFlag = NZBool(e.Item.DataItem("dFlag"), False)
                ' Each input marks the hidden flag on change, which lets a custom postback know
                ' there are unsaved edits.
                txtTxt.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                ddllv.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

                Select Case NZInt(e.Item.DataItem("FieldType"), 0)
                    Case 4
                        If isDataNumeric Then
                            ' For numeric fields, keystrokes outside character codes 46 to 57 are
                            ' rejected. In ASCII those codes are '.', '/' and the digits 0 to 9.
                            txtTxt.Attributes.Add("onkeypress", "var Key = event.keyCode ? event.keyCode : event.which ? event.which : event.charCode;  if(Key < 46 || Key >57) return false;")
                        End If
                        ' A maxSize of 0 or a missing value leaves the box's length unlimited, and
                        ' an empty width keeps the default width.
                        If maxSize > 0 Then
                            txtTxt.MaxLength = maxSize
                        End If
                        If Len(fieldWidth) > 0 Then
                            txtTxt.Width = fieldWidth
                        End If

                        txtTxt.Attributes.Item("style") = "display:block"
                        ' Enable is read per definition, so a visible field can still be read-only
                        ' when Enable is false or null.
                        txtTxt.ReadOnly = Not NZBool(e.Item.DataItem("Enable"), False)
                        txtTxt.Text = IIf(dFlag, getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), "")), getGroupFieldData(GroupID, GroupType, lblFieldName.Text))

                    Case 6
                        If Len(ddlList) > 0 Then
                            ddllv.Enabled = CBool(e.Item.DataItem("Enable"))
                            ddllv.Attributes.Item("style") = "display:block"
                            ddllv.DataTextField = "Description"
                            ddllv.DataValueField = "LookupKey"
                            Dim rsDDL As New DataTable
                            ' The ddlList query must return Description and LookupKey columns,
                            ' which become each item's text and value.
                            If ExecSQLDR(ddlList, rsDDL) > 0 Then
                                ddllv.DataSource = rsDDL
                                ddllv.DataBind()
                            End If
                            Dim strDefaultVal As String
                            strDefaultVal = IIf(dFlag, getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), "")), getGroupFieldData(GroupID, GroupType, lblFieldName.Text))
                            ' Selects the item whose value equals the current value. If none
                            ' matches, FindByValue gives Nothing and IndexOf returns -1, so no
                            ' item is explicitly selected.
                            ddllv.SelectedIndex = ddllv.Items.IndexOf(ddllv.Items.FindByValue(strDefaultVal))
                        End If
                    Case 7
                        If isDataNumeric Then
                            txtTxt.Attributes.Add("onkeypress", "var Key = event.keyCode ? event.keyCode : event.which ? event.which : event.charCode;  if(Key < 46 || Key >57) return false;")
                        End If
                        If maxSize > 0 Then
                            txtTxt.MaxLength = maxSize
                        End If
                        If Len(fieldWidth) > 0 Then
                            txtTxt.Width = fieldWidth
                        End If
                        txtTxt.ReadOnly = Not NZBool(e.Item.DataItem("Enable"), False)
                        txtTxt.Attributes.Item("style") = "display:block"
                        txtTxt.TextMode = TextBoxMode.MultiLine
                        txtTxt.Text = IIf(dFlag, getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), "")), getGroupFieldData(GroupID, GroupType, lblFieldName.Text))
                End Select

        End Select
    End Sub
    ''' <summary>
    ''' Same setup as the main grid's handler, for the second grid's CG-suffixed controls. The first
    ''' cell is 220 wide instead of 200, and text values are chosen with If blocks rather than IIf.
    ''' </summary>
    Private Sub dgFieldCG_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgFieldCG.ItemDataBound
        Select Case e.Item.ItemType
            Case ListItemType.Item, ListItemType.AlternatingItem
                Dim txtTxt As TextBox = CType(e.Item.FindControl("txtTxtCG"), TextBox)
                Dim ddllv As DropDownList = CType(e.Item.FindControl("ddllvCG"), DropDownList)
                Dim lblFieldName As Label = CType(e.Item.FindControl("lblFieldNameCG"), Label)
                Dim ddlList As String
                ddlList = NZStr(e.Item.DataItem("ddlList"), "")
                Dim fieldWidth As String
                Dim fieldStyle As String
                Dim dFlag As Boolean
                Dim isDataNumeric As Boolean = NZBool(e.Item.DataItem("isDataNumeric"), False)
                Dim maxSize As Integer = NZInt(e.Item.DataItem("maxSize"), 0)
                fieldWidth = NZStr(e.Item.DataItem("width"), "")
                fieldStyle = NZStr(e.Item.DataItem("Style"), "")
                txtTxt.Attributes.Item("style") = "display:none"
                ddllv.Attributes.Item("style") = "display:none"
                e.Item.Cells(0).Width = 220
                e.Item.CssClass = "ViewerText SubSubTitle"
                txtTxt.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")
                ddllv.Attributes.Add("onChange", "document.getElementById('hHaveChanged').value=1;")

                dFlag = NZBool(e.Item.DataItem("dFlag"), False)
                Select Case NZInt(e.Item.DataItem("FieldType"), 0)
                    Case 4
                        If isDataNumeric Then
                            txtTxt.Attributes.Add("onkeypress", "var Key = event.keyCode ? event.keyCode : event.which ? event.which : event.charCode;  if(Key < 46 || Key >57) return false;")
                        End If
                        If maxSize > 0 Then
                            txtTxt.MaxLength = maxSize
                        End If
                        If Len(fieldWidth) > 0 Then
                            txtTxt.Width = fieldWidth
                        End If
                        txtTxt.Attributes.Item("style") = "display:block"
                        txtTxt.ReadOnly = Not NZBool(e.Item.DataItem("Enable"), False)
                        If dFlag = True Then
                            txtTxt.Text = getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), ""))
                        Else
                            txtTxt.Text = getGroupFieldData(GroupID, GroupType, lblFieldName.Text)
                        End If
                    Case 6
                        If Len(ddlList) > 0 Then
                            ddllv.Enabled = CBool(e.Item.DataItem("Enable"))
                            ddllv.Attributes.Item("style") = "display:block"
                            ddllv.DataTextField = "Description"
                            ddllv.DataValueField = "LookupKey"
                            Dim rsDDL As New DataTable
                            If ExecSQLDR(ddlList, rsDDL) > 0 Then
                                ddllv.DataSource = rsDDL
                                ddllv.DataBind()
                            End If
                            Dim strDefaultVal As String
                            strDefaultVal = IIf(dFlag, getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), "")), getGroupFieldData(GroupID, GroupType, lblFieldName.Text))
                            ddllv.SelectedIndex = ddllv.Items.IndexOf(ddllv.Items.FindByValue(strDefaultVal))
                        End If
                    Case 7
                        If isDataNumeric Then
                            txtTxt.Attributes.Add("onkeypress", "var Key = event.keyCode ? event.keyCode : event.which ? event.which : event.charCode;  if(Key < 46 || Key >57) return false;")
                        End If
                        If maxSize > 0 Then
                            txtTxt.MaxLength = maxSize
                        End If
                        If Len(fieldWidth) > 0 Then
                            txtTxt.Width = fieldWidth
                        End If
                        txtTxt.ReadOnly = Not NZBool(e.Item.DataItem("Enable"), False)
                        txtTxt.Attributes.Item("style") = "display:block"
                        txtTxt.TextMode = TextBoxMode.MultiLine
                        If dFlag = True Then
                            txtTxt.Text = getdefaultFieldValue(GroupID, NZStr(e.Item.DataItem("defaultValue"), ""))
                        Else
                            txtTxt.Text = getGroupFieldData(GroupID, GroupType, lblFieldName.Text)
                        End If
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' After an upload, points the photo at the newly saved file, unless it is already shown, and
    ''' uses that file as the one the next upload replaces. The grids are rebound because this
    ''' postback skips the first-load binding.
    ''' </summary>
    Private Sub qafImgPhoto_OnFileUploaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnFileUploaded
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
        LoadGroupFields(GroupType)
        LoadGroupFieldCG(GroupType)
    End Sub

    ''' <summary>
    ''' Fires when the photo control holds a different info record. The new InfoID is stored on the
    ''' group so the next LoadPhoto finds it. The display is then updated as in the upload handler
    ''' and the grids are rebound.
    ''' </summary>
    Private Sub qafImgPhoto_OnInfoIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles qafImgPhoto.OnInfoIDChange
        iCtcGroups.UpdateGroup(GroupID, Nothing, Nothing, Nothing, Nothing, Nothing, qafImgPhoto.InfoID, lblError.Text)
        If qafImgPhoto.AttachmentReplacesFileID <> qafImgPhoto.SavedFileID Then
            qafImgPhoto.AttachmentReplacesFileID = qafImgPhoto.SavedFileID
            qafImgPhoto.Text = "Click to replace the photo"
            qafImgPhoto.ImageUrl = Request.ApplicationPath & "/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & qafImgPhoto.AttachmentReplacesFileID
        End If
        LoadGroupFields(GroupType)
        LoadGroupFieldCG(GroupType)
    End Sub

    ''' <summary>
    ''' Called by the Save button and also directly from Page_Load for custom postbacks. The change
    ''' flag is cleared first so the same postback cannot trigger a second save.
    ''' </summary>
    Protected Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.Click
        hHaveChanged.Value = Nothing
        Dim Error_Desc As String = ""

        ' UpdateProfile's only return statement returns True, so after a save the page always
        ' shows the confirmation alert and returns to view mode.
        If UpdateProfile(GroupID) Then
            ' ScriptQuotes escapes the group type before it is placed inside the quoted JavaScript
            ' alert string.
            ClientScript.RegisterClientScriptBlock(Page.GetType(), "1", "alert('" & ScriptQuotes(GroupType) & " Profile updated')", True)
            LoadPhoto(GroupID)
            dgFieldCG.Enabled = False
            dgField.Enabled = False
            lbnUpdate.Visible = True
            btnSave.Visible = False
            btnCancel.Visible = False
            hHaveChanged.Value = Nothing
        End If
        ' Rebinding after saving shows the values as they are now stored, and the disabled grids
        ' reflect view mode.
        LoadGroupFields(GroupType)
        LoadGroupFieldCG(GroupType)
    End Sub

    ''' <summary>
    ''' Discards edits by rebinding both grids and the photo from the database, then returns to view
    ''' mode and clears the change flag so no later custom postback saves the discarded edits.
    ''' </summary>
    Protected Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        LoadGroupFields(GroupType)
        LoadGroupFieldCG(GroupType)
        LoadPhoto(GroupID)
        dgFieldCG.Enabled = False
        dgField.Enabled = False
        lbnUpdate.Visible = True
        btnSave.Visible = False
        btnCancel.Visible = False
        hHaveChanged.Value = Nothing
    End Sub

#End Region

End Class

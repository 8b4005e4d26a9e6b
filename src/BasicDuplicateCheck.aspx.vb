#Region "Imports"
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports IGWebAppSecure.Main
Imports System.Web.UI
Imports System.Drawing
#End Region

Public Class BasicDuplicateCheck
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' TempPersonID and TempRoleID are read again from cookies on every request, postbacks
    ''' included, so btnSaveAnyway_Click and btnCancel_Click act on the pair the current request
    ''' carries.
    ''' </summary>
    Dim TempPersonID As Integer
    Dim TempRoleID As Integer

#Region "Page Events"
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        TempPersonID = NZInt(Request.Cookies("TempPersonID").Value, 0)
        TempRoleID = NZInt(Request.Cookies("TempRoleID").Value, 0)
        ' The cancel button runs the hosting frame's doCancel script on the client and also posts
        ' back to btnCancel_Click, which deletes the temporary records.
        btnCancel.Attributes.Add("onClick", "parent.doCancel();")

        ' The grid is bound only on the first request; on postback it is rebuilt from view state,
        ' and ItemCreated attaches the checkbox handlers again so CheckChange can still fire.
        If (Page.IsPostBack = False) Then
            LoadPotentialDup()
        End If
    End Sub

    Private Sub LoadPotentialDup()
        Dim dt As New DataTable
        GetPotentialDup(dt)

        ' The first column is shown only when a Tid query value is given, because
        ' ReturnPickerValue writes the pick into the opener field named by Tid; a missing Tid
        ' reads as Nothing, which VB compares equal to "".
        dgDupRec.Columns(0).Visible = (Request.QueryString("Tid") <> "")
        dgDupRec.DataSource = dt
        dgDupRec.DataBind()

        HighlightRowOnHover(Page, dgDupRec)

        ' ClearDupRec runs only after the grid has been bound from the table.
        ClearDupRec()  'clear contacts that are duplicated

    End Sub
#End Region

#Region "Grid"
    '----------------------------------------------------------------
    ' Massage Data (Front End)
    '----------------------------------------------------------------
    Private Sub dgDupRec_ItemDataBound(ByVal sender As System.Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgDupRec.ItemDataBound
        ' Header, footer and separator rows carry no DataItem, so only data rows are formatted.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' A CanView count above zero gives a popup link to ParticularsSummary for that
            ' PersonID; otherwise plain text in DisableStyle; both HTML-encode the name and append
            ' the PersonID, e.g. "Tan (42)".
            Dim CanView As Boolean = (e.Item.DataItem("CanView") > 0)
            Dim litDispName As Literal = CType(e.Item.FindControl("litDispName"), Literal)
            litDispName.Text = IIf(CanView, _
                JSPopupWindowHTML("ParticularsSummary.aspx?PID=" & e.Item.DataItem("PersonID"), _
                            "InfoSummary" & e.Item.DataItem("RoleID"), _
                            System.Web.HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"), "")) & " (" & e.Item.DataItem("PersonID") & ")", _
                            420, 300, True, True, True, True, ""), _
                "<span class='DisableStyle'>" & System.Web.HttpUtility.HtmlEncode(NZStr(e.Item.DataItem("DisplayName"), "")) & " (" & e.Item.DataItem("PersonID") & ")</span>")
            ' Cell 2 gets the NRIC through getNRIC, so each bound row runs one extra query.
            e.Item.Cells(2).Text = getNRIC(NZInt(e.Item.DataItem("PersonID"), 0))
        End If
    End Sub

    '----------------------------------------------------------------
    ' Massage Data (Backend)
    '----------------------------------------------------------------
    Private Sub dgDupRec_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgDupRec.ItemCreated
        ' ItemCreated also fires when the grid is rebuilt on postback, whereas ItemDataBound does
        ' not, so the CheckedChanged handler has to be attached here to exist when the postback
        ' event is raised.
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            AddHandler CType(e.Item.FindControl("cbxPick"), CheckBox).CheckedChanged, AddressOf CheckChange 'add check change event to the grid
        End If

    End Sub

    '----------------------------------------------------------------
    ' Add CheckChange Event to Grid
    '----------------------------------------------------------------
    Private Sub CheckChange(ByVal sender As System.Object, ByVal e As System.EventArgs)  'check boxes
        ' The checkbox sits in a TableCell inside the DataGridItem, so two Parent steps reach the
        ' row, and its ItemIndex selects the matching DataKeys entry.
        Dim di As DataGridItem = CType(CType(sender, CheckBox).Parent.Parent, DataGridItem)  'datagriditem
        ReturnPickerValue(di.ItemIndex)

    End Sub

#End Region

#Region "Common"

    '------------------------------------------
    ' Return Value to Picker Script
    '------------------------------------------
    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        Dim DispName As String = CType(dgDupRec.Items(dgIndex).FindControl("hDispName"), HtmlInputHidden).Value
        Dim RoleName As String = dgDupRec.Items(dgIndex).Cells(3).Text
        Dim LoginID As Integer = NZInt(CType(dgDupRec.Items(dgIndex).FindControl("hLoginID"), HtmlInputHidden).Value, -1)

        'Build text
        Dim PickedVal As String = ScriptQuotes(Trim(IIf(CInt(ViewState("Type")) = 0, _
                                                 IIf(DispName <> "&nbsp;", DispName, "") & _
                                                 IIf(RoleName <> "Individual", ", " & RoleName, ""), _
                                                 IIf(RoleName <> "Individual", RoleName, IIf(DispName <> "&nbsp;", DispName, ""))) & _
                                                 IIf(Request.QueryString("shid") = 1, " (" & dgDupRec.DataKeys(dgIndex) & ")", "")))

        'Return value
        Dim ScriptText As String = "<script>"
        ' Fields are set only if the Tid field exists on the opener; hid gets the data key, lid
        ' the login ID, and dtb, when given, a copy of the text.
        ScriptText += "if (" & OpenerField(Request.QueryString("Tid")) & " != null) {"
        ScriptText += OpenerField(Request.QueryString("Tid")) & ".value = '" & PickedVal & "';"
        ScriptText += OpenerField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(dgDupRec.DataKeys(dgIndex)) & "';"
        ScriptText += OpenerField(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(LoginID) & "';"
        'Set the display textbox
        If Len(Request.QueryString("dtb")) > 0 Then
            ScriptText += OpenerField(Request.QueryString("dtb")) & ".value='" & PickedVal & "';"
        End If

        If Request.QueryString("PB") = "y" Then
            ' With PB=y the opener posts back with the Tid field name as the event target.
            ScriptText += " window.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"
        End If
        ' window.close runs whether or not the opener field was found.
        ScriptText += "}window.close();"
        ScriptText += "</script>"

        Response.Clear()
        ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", ScriptText)
    End Sub

    '------------------------------------------
    ' Script reference to a field on the opener form
    '------------------------------------------
    Private Function OpenerField(ByVal FieldName As String) As String
        ' The field name is JavaScript-string-encoded before it goes inside the quoted bracket
        ' index, so a quote in the query value stays within the string literal.
        Return "window.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(FieldName) & "']"
    End Function

#End Region

    Protected Sub btnSaveAnyway_Click(sender As Object, e As EventArgs) Handles btnSaveAnyway.Click
        lblError.Text = ""
        ' The role save below uses the PersonID returned here; the check that follows relies on
        ' this call leaving any error message in lblError.Text.
        Dim nPID As Integer = SaveTempPersonalContactsToActual(TempPersonID, lblError.Text)
        If lblError.Text <> "" Then Exit Sub
        Dim nRID As Integer = SaveTempRolesContactsToActual(nPID, TempRoleID, lblError.Text)
        ClientScript.RegisterClientScriptBlock(Me.GetType, "sendValues", "<script>alert('Succefully Save');parent.doCancel();</script>")
    End Sub

    Protected Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Removes the temporary person and role identified by the cookie values.
        DeleteTempContacts(TempPersonID, TempRoleID)
    End Sub

    Private Function getNRIC(PersonID As Integer) As String
        ' Looks for an NRIC field across all the person's roles and returns the first value found,
        ' or "" when there is none.
        Dim sSql As String = " SELECT  TOP 1 tblCtcRoleData.FieldData FROM " & _
                                " tblCtcRoleData INNER JOIN tblCtcRoles ON" & _
                                " tblCtcRoleData.RoleID = tblCtcRoles.RoleID " & _
                                " WHERE FieldName='NRIC' " & _
                                " AND PersonID=" & PersonID

        Return NZStr(ExecSQLScalar(sSql, 240, False, ""), "")
    End Function

End Class

Imports System.Web.UI.WebControls
Imports System.Data.SqlClient


''' <summary>
''' Lists contact roles from vwCtcPRoles in a paged grid, then either records a picked role in
''' tblCtcShortlist or writes the picked value into the opener window's form and closes the parent
''' window.
''' </summary>
Public Class LSResult
    Inherits System.Web.UI.Page

    Protected WithEvents Form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents pnlPaging As System.Web.UI.WebControls.Panel
    Protected WithEvents cmbPage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTotalPages As System.Web.UI.WebControls.Label
    Protected WithEvents lblResultCount As System.Web.UI.WebControls.Label
    Protected WithEvents FirstPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents PrevPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents NextPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents LastPage As System.Web.UI.WebControls.LinkButton
    Protected WithEvents dgResult As System.Web.UI.WebControls.DataGrid
    Protected WithEvents lblError As System.Web.UI.WebControls.Label

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        lblError.Text = ""
        ' LastPID is cleared on every request so that ItemDataBound's grouping of consecutive rows
        ' by PersonID starts fresh with each bind, instead of comparing against the last person
        ' bound on an earlier request.
        ViewState.Remove("LastPID")
        If Not IsPostBack Then
            ' Query string values are copied into ViewState on the first request so that later
            ' postbacks for paging, sorting and picking still have them.
            ViewState("SID") = Request.QueryString("sid")
            ViewState("Type") = Request.QueryString("type")
            ' The grid is bound on the first request only when csid is present; without it the
            ' page renders with no data.
            If Request.QueryString("csid") <> "" Then
                ViewState("CSID") = Request.QueryString("csid")
                ' A positive CSID is pushed into hCSID in the parent's SearchBar frame and a
                ' negative one into hCLID; a zero or non-numeric value pushes nothing.
                If NZInt(ViewState("CSID"), 0) > 0 Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCSID').value = " & ViewState("CSID") & ";</script>")
                ElseIf NZInt(ViewState("CSID"), 0) < 0 Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "ForceUpward", "<script>window.parent.frames['SearchBar'].document.getElementById('hCLID').value = " & ViewState("CSID") & ";</script>")
                End If
                ' Type 0 sorts by name; any other type sorts by the same organisation expression
                ' used in the field list, with null shown as 'Individual'.
                ViewState("strOrderBy") = IIf(CInt(ViewState("Type")) = 0, "DisplayName", "ISNull(Organisation,'Individual')")
                ViewState("strOrderDir") = " ASC"

                LoadData(DGPaging.Paging.RegenPaging)

            End If
        Else
            ' On postback the grid is not rebound here; the paging, sort and checkbox handlers
            ' call LoadData or the picker methods themselves.
            HighlightRowOnHover(Page)
        End If
    End Sub

    ''' <summary>
    ''' Builds the query pieces on a new DGPaging for every call and lets it bind dgResult and
    ''' pnlPaging for the requested paging action.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        Dim DGPg As DGPaging

        DGPg = New DGPaging(dgResult, pnlPaging, lblError, New SqlConnection(ConnStr))
        With DGPg
            ' The address column drops City when it equals State or Country and drops State when
            ' it equals Country. The postal code follows the country after a space, or gets
            ' 'Postal Code ' when there is no country. For example, City 'X', State 'X', Country
            ' 'Y' and PostalCode '9' give '...Y 9'. Tel and Email join both values with '<BR>', or
            ' fall back to whichever one is not null.
            .strFields = "vwCtcPRoles.PersonID, vwCtcPRoles.RoleID, ISNULL(vwCtcPRoles.LoginID,-1) AS LoginID, DisplayName, ISNull(Organisation,'Individual') as Organisation, ISNULL(Department + '<BR>' + Designation,ISNULL(Department,ISNULL(Designation,''))) as DND, CASE WHEN Address IS NULL THEN '' WHEN REPLACE(Address,'\r\n','<br>') = '<br>' THEN '' ELSE REPLACE(Address,'\r\n','<br>') + '<BR>' END + CASE WHEN City IS NULL OR City = State OR City = Country THEN '' ELSE City + '<BR>' END + CASE WHEN State IS NULL OR State = Country THEN '' ELSE State + '<BR>' END + CASE WHEN Country IS NULL THEN '' ELSE Country END + CASE WHEN PostalCode IS NULL THEN '' WHEN Country IS NOT NULL THEN ' ' + PostalCode ELSE 'Postal Code ' + PostalCode END AS Address, ISNULL(Tel1 + '<BR>' + Tel2,ISNULL(Tel1,Tel2)) as Tel, Mobile, Fax, ISNULL(Email1 + '<BR>' + Email2,ISNULL(Email1,Email2)) as Email"
            ' Only a CSID of exactly -1 skips the shortlist join; every other value, including 0
            ' when csid is missing, restricts results to shortlist rows.
            .strFrom = "vwCtcPRoles" & IIf(NZInt(ViewState("CSID"), 0) <> -1, " INNER JOIN tblCtcShortlist ON tblCtcShortlist.RoleID = vwCtcPRoles.RoleID", "")
            ' ret=1 keeps only roles that have a login.
            If CType(Request.QueryString("ret"), Double) = 1 Then
                .strWhere = "vwCtcPRoles.LoginID IS NOT NULL"
            End If
            ' A CSID below -1 is clamped to -1. For example, -5 gives SearchID = -1 and 7 gives
            ' SearchID = 7. Rows are also limited to the current login's shortlist entries.
            If NZInt(ViewState("CSID"), 0) <> -1 Then .strWhere &= IIf(.strWhere <> "", " AND ", "") & "(SearchID = " & IIf(NZInt(ViewState("CSID"), 0) < -1, -1, NZInt(ViewState("CSID"), 0)) & " AND tblCtcShortlist.LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID & ")"
            .strKeyField = "vwCtcPRoles.RoleID"
            ' The chosen direction is applied to all three keys, giving for example 'DisplayName
            ' ASC, vwCtcPRoles.PersonID ASC, vwCtcPRoles.RoleID ASC'. The PersonID key keeps each
            ' person's roles adjacent, which the row grouping in ItemDataBound depends on.
            .strOrderBy = ViewState("strOrderBy") & ViewState("strOrderDir") & ", vwCtcPRoles.PersonID" & ViewState("strOrderDir") & ", vwCtcPRoles.RoleID" & ViewState("strOrderDir")
            .GenGrid(PagingOpt, False)

            HighlightRowOnHover(Page, dgResult)
            ' The grid is shown only when DGPaging leaves the paging panel visible.
            dgResult.Visible = pnlPaging.Visible

            If dgResult.Items.Count = 0 Then
                lblError.Text = "No matching records for your search criteria."
            ElseIf dgResult.Items.Count = 1 And cmbPage.SelectedValue = "1" Then
                ReturnPickerValue()
            End If
        End With

    End Sub

    Private Sub dgResult_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            If ViewState("LastPID") IsNot Nothing Then
                ' A row with the same PersonID as the row before it blanks cell 3 and reuses that
                ' row's class, so one person's roles share a colour band. A new person toggles the
                ' class between dgItem and dgAltItem. The very first row only seeds this state and
                ' keeps its default class.
                If ViewState("LastPID") = e.Item.DataItem("PersonID") Then
                    e.Item.Cells(3).Text = "&nbsp;"
                    e.Item.CssClass = ViewState("LastItemClass")
                Else
                    ViewState("LastPID") = e.Item.DataItem("PersonID")
                    ViewState("LastItemClass") = IIf(ViewState("LastItemClass") = "dgItem", "dgAltItem", "dgItem")
                    e.Item.CssClass = ViewState("LastItemClass")
                End If
            Else
                ViewState("LastItemClass") = "dgItem"
                ViewState("LastPID") = e.Item.DataItem("PersonID")
            End If

            ' Cell 4 shows the organisation with the row's key in brackets, then DND on a new line
            ' when DND is not empty, for example 'Individual (42)<BR>Sales'.
            e.Item.Cells(4).Text = e.Item.DataItem("Organisation") & " (" & e.Item.DataItem(dgResult.DataKeyField) & ")" & IIf(e.Item.DataItem("DND") = "", "", "<BR>" & e.Item.DataItem("DND"))

            ' The tooltip carries the row key, so CheckChange can remove the shortlist entry on
            ' postback without the data source.
            CType(e.Item.FindControl("cbxPick"), CheckBox).ToolTip = e.Item.DataItem(dgResult.DataKeyField)
        End If
    End Sub

    Private Sub dgResult_ItemCreated(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgResult.ItemCreated
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            ' ItemCreated also runs when the grid is rebuilt from view state on postback, so the
            ' handler is attached before the checkbox's change event is raised.
            AddHandler CType(e.Item.FindControl("cbxPick"), CheckBox).CheckedChanged, AddressOf CheckChange
        End If
    End Sub

    Private Sub CheckChange(ByVal sender As Object, ByVal e As System.EventArgs)
        If CType(sender, CheckBox).Checked Then
            ' The checkbox's parent is its cell, and the cell's parent is the DataGridItem whose
            ' index selects the row.
            ReturnPickerValue(CType(CType(sender, CheckBox).Parent.Parent, DataGridItem).ItemIndex)
        Else
            ' A tooltip that is not numeric becomes RoleID 0.
            RemovePickerValue(NZInt(CType(sender, CheckBox).ToolTip, 0))
        End If
    End Sub

    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)

    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)

    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)

    End Sub


    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        ' The page dropdown rebinds the selected page without rebuilding the paging controls.
        LoadData(DGPaging.Paging.RegenGridOnly)

    End Sub

    ''' <summary>
    ''' With a numeric SID, the row is inserted into the shortlist under the current login, with an
    ''' alert unless exactly one row is affected. Otherwise the login's entries with SearchID above
    ''' 0 or equal to -1 are cleared, and a script returns the row's values to the opener.
    ''' </summary>
    Private Sub ReturnPickerValue(Optional ByVal dgIndex As Integer = 0)
        Dim js As String
        Dim SQLstr As String
        Dim DisplayName As String
        Dim LoginID As Integer
        Dim Organisation As String
        Dim FinalValue As String
        Dim tmpErr As String = ""

        If IsNumeric(ViewState("SID")) Then
            SQLstr = "INSERT INTO tblCtcShortlist (LoginID, RoleID, SearchID) VALUES(" & IGWebAppSecure.Main.GetCurrentLoginID & ", " & dgResult.DataKeys(dgIndex) & ", " & ViewState("SID") & ")"
            If ExecSQLNonQuery(SQLstr, 240) <> 1 Then
                js = "alert('Error inserting picker result to shortlist table');"
                ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", "<script>" & js & "</script>")
            End If
        Else
            SQLstr = "DELETE FROM tblCtcShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID
            ExecSQLNonQuery(SQLstr, 240, False, tmpErr)
            DisplayName = dgResult.Items(dgIndex).Cells(1).Text
            Organisation = dgResult.Items(dgIndex).Cells(2).Text
            LoginID = NZInt(CType(dgResult.Items(dgIndex).FindControl("hLoginID"), System.Web.UI.HtmlControls.HtmlInputHidden).Value, -1)
            ' For Type 0, 'Ann' with 'Acme' gives 'Ann, Acme'. Other types give 'Acme', or the
            ' name when the organisation is 'Individual'. A cell text of '&nbsp;' counts as empty,
            ' and shid=1 appends ' (key)'.
            FinalValue = ScriptQuotes(Trim(IIf(CInt(ViewState("Type")) = 0, (IIf(DisplayName <> "&nbsp;", DisplayName, "") & IIf(Organisation <> "Individual", ", " & Organisation, "")), (IIf(Organisation <> "Individual", Organisation, IIf(DisplayName <> "&nbsp;", DisplayName, "")))) & IIf(CType(Request.QueryString("shid"), Double) = 1, " (" & dgResult.DataKeys(dgIndex) & ")", "")))

            js = "<script>"
            ' All field writes and the postback sit inside a check that the Tid field exists;
            ' closing the parent window runs either way.
            js &= "if (" & OpenerFormField(Request.QueryString("Tid")) & " != null) {" & OpenerFormField(Request.QueryString("Tid")) & ".value = '" & FinalValue & "';"

            js &= OpenerFormField(Request.QueryString("hid")) & ".value = '" & ScriptQuotes(dgResult.DataKeys(dgIndex)) & "';"

            js &= OpenerFormField(Request.QueryString("lid")) & ".value = '" & ScriptQuotes(LoginID) & "';"

            If Len(Request.QueryString("dtb")) > 0 Then
                js &= OpenerFormField(Request.QueryString("dtb")) & ".value='" & FinalValue & "';"
            End If
            If Request.QueryString("PB") = "y" Then
                ' PB=y posts the opener back with the Tid field name as the event target.
                js &= " window.parent.opener.__doPostBack('" & System.Web.HttpUtility.JavaScriptStringEncode(Request.QueryString("Tid")) & "','');"

            End If
            js &= "}window.parent.close();"
            js &= "</script>"
            ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", js)
        End If
    End Sub

    Private Function OpenerFormField(ByVal FieldName As String) As String
        ' Returns a script expression for the named element of the opener's first form, with the
        ' name escaped for a single-quoted string.
        Return "window.parent.opener.document.forms[0]['" & System.Web.HttpUtility.JavaScriptStringEncode(FieldName) & "']"
    End Function

    ''' <summary>
    ''' Deletes the shortlist entry for this role under the current login, and alerts when the
    ''' affected count is not 1.
    ''' </summary>
    Private Sub RemovePickerValue(ByVal RoleID As Integer)
        Dim js, SQLstr As String

        SQLstr = "DELETE FROM tblCtcShortlist WHERE (SearchID > 0 or SearchID = -1) AND LoginID = " & IGWebAppSecure.Main.GetCurrentLoginID & " AND RoleID = " & RoleID
        If ExecSQLNonQuery(SQLstr, 240) = 1 Then
        Else
            js = "alert('Error deleting picker result to shortlist table');"
            ClientScript.RegisterClientScriptBlock(Me.GetType, "ReturnValue", "<script>" & js & "</script>")
        End If
    End Sub

    Private Sub dgResult_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles dgResult.SortCommand
        ' Clicking the current sort column flips the direction, and a new column starts ascending.
        ' Paging is then rebuilt because the row order changes.
        If ViewState("strOrderBy") = e.SortExpression Then
            ViewState("strOrderDir") = IIf(ViewState("strOrderDir") = " ASC", " DESC", " ASC")
        Else
            ViewState("strOrderBy") = e.SortExpression
            ViewState("strOrderDir") = " ASC"
        End If
        LoadData(DGPaging.Paging.RegenPaging)
    End Sub
End Class

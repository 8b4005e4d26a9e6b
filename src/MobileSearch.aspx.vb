''' -----------------------------------------------------------------------------
''' <summary>
''' Mobile Search Page
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Partial Class MobileSearch
    Inherits System.Web.UI.Page

#Region "Event Handlers"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Page load event
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Sub Page_Load(sender As Object, e As System.EventArgs) Handles Me.Load

    End Sub
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Search Button Clicked
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ' strWhere is assembled from whichever boxes are filled, then placed after WHERE in
        ' strSQL, so it must never be empty when the query runs.
        Dim strSQL As String
        Dim strWhere As String
        Dim dt As DataTable
        Dim strResult As String
        Dim strPrevChar As String
        Dim drItem As DataRow

        ' Clearing the status first keeps a message from an earlier postback from showing beside
        ' new results.
        lblStatus.Text = ""
        ' Trimmed values are written back to the boxes, so the user sees what was searched and
        ' input of only spaces counts as empty in the length test below.
        txtEmail.Text = Trim(txtEmail.Text)
        txtName.Text = Trim(txtName.Text)
        txtOrg.Text = Trim(txtOrg.Text)
        txtTelMobile.Text = Trim(txtTelMobile.Text)

        ' The summed length is positive only when at least one box holds non-blank text; otherwise
        ' no query runs and the user is prompted instead.
        If (Len(txtEmail.Text) + Len(txtName.Text) + Len(txtOrg.Text) + Len(txtTelMobile.Text)) > 0 Then
            ' Each filled box adds one bracketed OR group, and the IIf adds " AND " only once
            ' strWhere has text, e.g. email "bob" plus organisation "acme" gives "(Email1 LIKE ...
            ' OR Email2 LIKE ...) AND (Organisation LIKE ...)".
            strWhere = ""
            ' email
            If Len(txtEmail.Text) > 0 Then
                ' The text is wrapped in % on both sides, so it matches anywhere inside either
                ' email column.
                strWhere = strWhere & IIf(Len(strWhere) > 0, " AND ", "") & "(Email1 LIKE " & SQLQuotes("%" & txtEmail.Text & "%", DBType.DBStringN) & " OR Email2 LIKE " & SQLQuotes("%" & txtEmail.Text & "%", DBType.DBStringN) & ")"
            End If

            ' person name
            If Len(txtName.Text) > 0 Then
                ' One name box is matched against all four name columns; a hit in any of them
                ' counts.
                strWhere = strWhere & IIf(Len(strWhere) > 0, " AND ", "") & "(FirstName LIKE " & SQLQuotes("%" & txtName.Text & "%", DBType.DBStringN) &
                    " OR MiddleName LIKE " & SQLQuotes("%" & txtName.Text & "%", DBType.DBStringN) &
                    " OR LastName LIKE " & SQLQuotes("%" & txtName.Text & "%", DBType.DBStringN) &
                    " OR DisplayName LIKE " & SQLQuotes("%" & txtName.Text & "%", DBType.DBStringN) & ")"
            End If

            ' telephone
            If Len(txtTelMobile.Text) > 0 Then
                ' The single telephone box is matched against Tel1, Tel2 and Mobile.
                strWhere = strWhere & IIf(Len(strWhere) > 0, " AND ", "") & "(Tel1 LIKE " & SQLQuotes("%" & txtTelMobile.Text & "%", DBType.DBStringN) & " OR Tel2 LIKE " & SQLQuotes("%" & txtTelMobile.Text & "%", DBType.DBStringN) & " OR Mobile LIKE " & SQLQuotes("%" & txtTelMobile.Text & "%", DBType.DBStringN) & ")"
            End If

            ' organisation
            If Len(txtOrg.Text) > 0 Then
                strWhere = strWhere & IIf(Len(strWhere) > 0, " AND ", "") & "(Organisation LIKE " & SQLQuotes("%" & txtOrg.Text & "%", DBType.DBStringN) & ")"
            End If

            ' Get selection list
            strSQL = "SELECT DISTINCT TOP 50 DisplayName, PersonID FROM vwCtcPRoles WHERE " & strWhere & " ORDER BY DisplayName"

            dt = Nothing
            ' The query returns at most 50 distinct rows sorted by DisplayName, and dt is only
            ' read when ExecSQLDR returns more than zero.
            If ExecSQLDR(strSQL, dt) > 0 Then
                strResult = ""
                ' strPrevChar holds the upper-cased first letter of the last listed name, and a
                ' divider item is emitted whenever it changes, e.g. "adam", "Alice", "Bob" give
                ' divider A, two links, divider B, one link.
                strPrevChar = ""
                For Each drItem In dt.Rows
                    ' Rows whose DisplayName is empty are skipped entirely, with neither a divider
                    ' nor a link.
                    If (Len(NZStr(drItem.Item("DisplayName"), "")) > 0) Then
                        If strPrevChar <> UCase(Left(drItem.Item("DisplayName"), 1)) Then
                            strPrevChar = UCase(Left(drItem.Item("DisplayName"), 1))
                            strResult = strResult & "<li data-role=""list-divider"">" & Server.HtmlEncode(strPrevChar) & "</li>" & vbNewLine
                        End If
                        ' The link passes PersonID as PID, falling back to 0, and the shown name
                        ' is HTML-encoded.
                        strResult = strResult & "<li><a href=""../MobileParticularsSummary.aspx?PID=" & NZInt(drItem.Item("PersonID"), 0) & """>" & Server.HtmlEncode(NZStr(drItem.Item("DisplayName"), "")) & "</a></li>" & vbNewLine
                    End If
                Next
                litResults.Text = "<br /><div data-role=""fieldcontain"">Search Results:</div><ul data-role=""listview"">" & vbNewLine & strResult & "</ul>"
            Else
                lblStatus.Text = "No results meet your criteria, please try again."
            End If
        Else
            lblStatus.Text = "Please enter in some criteria to begin search."
        End If
    End Sub
#End Region

End Class

Imports System.Data.SqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Builds paged T-SQL from the public clause fragments, fills a Repeater or DataGrid with one page
''' of rows, and keeps the page drop-down, total-pages label and First/Prev/Next/Last links inside a
''' panel in step. Page N is reached by excluding the first (N-1)*page-size key values with a NOT IN
''' subquery over the same filter, grouping and order, so strKeyField must identify rows under
''' strOrderBy.
''' </summary>
Friend Class DGPaging

    ''' <summary>
    ''' Each fragment is spliced into the query text as given, without its keyword; WHERE, Group By
    ''' and ORDER BY are added only when the fragment is non-empty, and Len of Nothing is 0, so
    ''' unset fields simply drop their clause.
    ''' </summary>
    Public strFields As String              'Retrieve Fields (with AD's)
    Public strFrom As String
    ''' <summary>
    ''' Used both in the skip subquery and as the single column GetKeysString returns.
    ''' </summary>
    Public strKeyField As String
    Public strWhere As String
    Public strOrderBy As String
    ''' <summary>
    ''' Optional count query; when empty, BindPaging builds one and stores it here, so later
    ''' BindPaging calls reuse that text rather than rebuilding it from strWhere.
    ''' </summary>
    Public strPagingCnt As String
    Public strGroupBy As String

    ''' <summary>
    ''' Extended-field wrapping applies only when both strOriAlias and strExtJoin are non-empty; the
    ''' inner query then becomes a derived table under strOriAlias.
    ''' </summary>
    Public strOriAlias As String            'support getting extended fields (Sorting is not working, and noted behaved when used in
    Public strExtFields As String           ' non-DISTINCT query
    Public strExtJoin As String
    Public strExtWhere As String
    Public strExtOrderBy As String

    Private PC As Panel
    Private SqlConnection1 As SqlConnection
    Private Ctrl As Control
    ''' <summary>
    ''' Serves both as the TOP count and as the multiplier for how many keys to skip.
    ''' </summary>
    Private iPS As Integer                  'Page Size (1 page = n records)

    ''' <summary>
    ''' Records which constructor ran, so GenGrid knows which concrete type to cast Ctrl to before
    ''' setting DataSource.
    ''' </summary>
    Private CtrlType As ControlType

    Private Enum ControlType
        Rpt = 1
        Dg = 2
    End Enum

    'Controls used for Paging text
    Private lblNR As Label                  'No Records Label (if any)
    ''' <summary>
    ''' Found by ID inside the panel; lblResultCount is the only one checked for Nothing before use.
    ''' </summary>
    Private cmbPage As DropDownList
    Private FirstPage, NextPage, PreviousPage, LastPage As LinkButton
    Private lblTotalPages As Label
    Private lblResultCount As Label

    ''' <summary>
    ''' Repeater variant: the page size comes from the argument unless the panel holds a ddlPageSize
    ''' drop-down.
    ''' </summary>
    Friend Sub New(ByVal Repeater1 As Repeater, PageSize As Integer, ByVal PanelControls As Panel, ByVal lblNoRecords As Label, ByVal cnn As SqlConnection)

        Ctrl = Repeater1                                    'Repeater Control
        PC = PanelControls                                  'Panel Controls
        lblNR = lblNoRecords
        SqlConnection1 = cnn
        iPS = PageSize
        CtrlType = ControlType.Rpt

        ' The previous-page link is accepted under either ID, "PrevPage" first, then
        ' "PreviousPage".
        cmbPage = PC.FindControl("cmbPage")
        FirstPage = PC.FindControl("FirstPage")
        NextPage = PC.FindControl("NextPage")
        PreviousPage = PC.FindControl("PrevPage")
        If PreviousPage Is Nothing Then
            PreviousPage = PC.FindControl("PreviousPage")
        End If
        LastPage = PC.FindControl("LastPage")
        lblTotalPages = PC.FindControl("lblTotalPages")

        If PC.FindControl("lblResultCount") IsNot Nothing Then
            lblResultCount = PC.FindControl("lblResultCount")
        End If

        ' A ddlPageSize selection overrides the argument; e.g. selected "50" gives 50 rows per
        ' page even if 20 was passed.
        If PC.FindControl("ddlPageSize") IsNot Nothing Then
            iPS = NZInt(CType(PC.FindControl("ddlPageSize"), DropDownList).SelectedValue, 0)
        Else
            iPS = PageSize
        End If
    End Sub

    ''' <summary>
    ''' DataGrid variant: same control lookup, but the default page size is the grid's own PageSize.
    ''' </summary>
    Friend Sub New(ByVal DataGrid1 As DataGrid, ByVal PanelControls As Panel, ByVal lblNoRecords As Label, ByVal cnn As SqlConnection)

        Ctrl = DataGrid1                                    'DataGrid
        PC = PanelControls              'Panel Controls
        lblNR = lblNoRecords
        SqlConnection1 = cnn
        iPS = DataGrid1.PageSize
        CtrlType = ControlType.Dg

        cmbPage = PC.FindControl("cmbPage")
        FirstPage = PC.FindControl("FirstPage")
        NextPage = PC.FindControl("NextPage")
        PreviousPage = PC.FindControl("PrevPage")
        If PreviousPage Is Nothing Then
            PreviousPage = PC.FindControl("PreviousPage")
        End If
        LastPage = PC.FindControl("LastPage")
        lblTotalPages = PC.FindControl("lblTotalPages")

        If PC.FindControl("lblResultCount") IsNot Nothing Then
            lblResultCount = PC.FindControl("lblResultCount")
        End If

        If PC.FindControl("ddlPageSize") IsNot Nothing Then
            iPS = NZInt(CType(PC.FindControl("ddlPageSize"), DropDownList).SelectedValue, 0)
        Else
            iPS = DataGrid1.PageSize
        End If
    End Sub

    ''' <summary>
    ''' Returns the full unpaged query; TOP 100 PERCENT lets SQL Server accept the ORDER BY when the
    ''' text is later nested as a derived table.
    ''' </summary>
    Friend Function GetSQLBaseQry() As String

        Dim strWhereHere As String
        Dim strSQL As String

        strWhereHere = IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
        strSQL = "SELECT TOP 100 PERCENT " & strFields & " FROM " & strFrom & strWhereHere & IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") & _
                IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "")

        'support for getting extended fields (the orig strSQL above has to be condensed into a derived table first
        'Sorting is not working though
        If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
            ' The outer select returns every inner column through the alias plus strExtFields, and
            ' strExtWhere and strExtOrderBy act only on the outer query.
            strSQL = "SELECT " & strOriAlias & ".*" & IIf(Len(strExtFields) > 0, ", " & strExtFields, "") &
                    " FROM (" & strSQL & ") " & strOriAlias & " " & strExtJoin & IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "") &
                    IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, "")
        End If

        Return strSQL

    End Function

    ''' <summary>
    ''' mystrWhere is appended directly to strWhere with no separator, so when strWhere is set the
    ''' caller must pass a leading " AND ...". It counts distinct PersonID regardless of
    ''' strKeyField, and strGroupBy is not applied.
    ''' </summary>
    Friend Function GetDataCount(ByVal mystrWhere As String) As Integer

        mystrWhere = strWhere & mystrWhere

        Dim strWhereHere, strSQL As String

        strWhereHere = IIf(Len(mystrWhere) > 0, " WHERE " & mystrWhere, "")
        strSQL = "SELECT Count(DISTINCT PersonID) FROM " & strFrom & strWhereHere

        Return NZInt(ExecSQLScalar(strSQL, 240, False, ""), 0)

    End Function

    ''' <summary>
    ''' RegenPaging rebuilds the page list; the Goto values move the cmbPage selection;
    ''' RegenGridOnly matches no Case, so the current selection is kept.
    ''' </summary>
    Friend Enum Paging
        RegenPaging = 0
        RegenGridOnly = 1
        GotoFirstPage = 2
        GotoPrevPage = 3
        GotoNextPage = 4
        GotoLastPage = 5
    End Enum

    ''' <summary>
    ''' Runs the current page's key query and returns its first-column values as a parenthesised
    ''' literal list, e.g. "(5, 9, 12)", for use in an IN clause. With no numeric page selected,
    ''' DefaultKey alone is quoted instead.
    ''' </summary>
    Friend Function GetKeysString(Optional ByVal PagingFunc As Paging = Paging.RegenPaging, Optional ByVal DefaultKey As Object = Nothing) As String

        Dim strKeys As String = ""

        Select Case PagingFunc
            Case Paging.RegenPaging
                BindPaging() 'Generate the paging control first

            Case Paging.GotoFirstPage
                ' Each assigned value must match an item in cmbPage, which BindPaging fills with
                ' "1" through the total page count.
                cmbPage.SelectedValue = 1

            Case Paging.GotoPrevPage
                cmbPage.SelectedValue = NZStr(NZInt(cmbPage.SelectedValue, 0) - 1, "")

            Case Paging.GotoNextPage
                cmbPage.SelectedValue = NZStr(NZInt(cmbPage.SelectedValue, 0) + 1, "")

            Case Paging.GotoLastPage
                ' The last page number is read back from lblTotalPages, which BindPaging set to
                ' the page count.
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select


        If Len(cmbPage.SelectedValue) > 0 And IsNumeric(cmbPage.SelectedValue) Then

            Dim strWhereHere As String
            ' Skip count is (page - 1) * iPS; e.g. page 3 with iPS 20 excludes the first 40 keys
            ' and takes the next TOP 20. On page 1 the product is 0 and only strWhere applies.
            If (NZInt(cmbPage.SelectedValue, 0) - 1) * iPS > 0 Then
                strWhereHere = " WHERE " & IIf(Len(strWhere) > 0, strWhere & " AND ", "") & strKeyField & " NOT IN (" &
                            "SELECT TOP " & (NZInt(cmbPage.SelectedValue, 0) - 1) * iPS &
                            " " & strKeyField & " FROM " & strFrom &
                            IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") &
                            IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "") & ")"
            Else
                strWhereHere = IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
            End If

            Dim strKeySQL As String = "SELECT TOP " & iPS & " " & strKeyField & " FROM " & strFrom & strWhereHere & IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") &
                    IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "")

            'support for getting extended fields
            If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
                ' Unlike GenGrid, this wrapper adds no strExtFields, so column 0 of the result
                ' stays the key the loop below reads.
                strKeySQL = "SELECT " & strOriAlias & ".*" & " FROM (" & strKeySQL & ") " & strOriAlias & " " & strExtJoin & IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "") &
                        IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, "")
            End If

            Dim DS As New DataSet
            ' SqlDataAdapter.Fill opens a closed connection itself and closes it again afterwards.
            Dim myCommand As New SqlCommand(strKeySQL, SqlConnection1)
            Dim myDataAdapter1 As New SqlDataAdapter(myCommand)

            DS.Tables.Add(New DataTable("tblData"))
            myDataAdapter1.Fill(DS.Tables(0))

            ' Each value is quoted by what it looks like: numeric first, then date, otherwise a
            ' Unicode string.
            For Each DRow As DataRow In DS.Tables(0).Rows
                If IsNumeric(DRow(0)) Then
                    strKeys = strKeys & ", " & SQLQuotes2(DRow(0), DBType.DBNumeric)
                ElseIf IsDate(DRow(0)) Then
                    strKeys = strKeys & ", " & SQLQuotes2(DRow(0), DBType.DBDateTime)
                Else
                    strKeys = strKeys & ", " & SQLQuotes2(NZStr(DRow(0), ""), DBType.DBStringN)
                End If
            Next

            ' Strips the leading ", "; a page with no rows yields N'' so the list is never an
            ' empty "()".
            If Len(strKeys) > 2 Then
                strKeys = Mid(strKeys, 3)
            Else
                strKeys = "N''"
            End If
        ElseIf IsNumeric(DefaultKey) Then
            strKeys = strKeys & SQLQuotes2(DefaultKey, DBType.DBNumeric)
        ElseIf IsDate(DefaultKey) Then
            strKeys = strKeys & SQLQuotes2(DefaultKey, DBType.DBDateTime)
        Else
            strKeys = strKeys & SQLQuotes2(DefaultKey, DBType.DBStringN)
        End If

        ' Both branches end here, so the result is always parenthesised.
        strKeys = "(" & strKeys & ")"

        Return strKeys

    End Function

    ''' <summary>
    ''' Applies the navigation step, refreshes link states, then runs the page query for strFields
    ''' and binds it to Ctrl. bShowHeader forces the query and bind even when cmbPage holds no
    ''' numeric selection.
    ''' </summary>
    Friend Sub GenGrid(Optional ByVal PagingFunc As Paging = Paging.RegenPaging, Optional ByVal bShowHeader As Boolean = False)

        Select Case PagingFunc
            Case Paging.RegenPaging
                BindPaging() 'Generate the paging control first

            Case Paging.GotoFirstPage
                cmbPage.SelectedValue = 1

            Case Paging.GotoPrevPage
                cmbPage.SelectedValue = NZStr(NZInt(cmbPage.SelectedValue, 0) - 1, "")

            Case Paging.GotoNextPage
                ' Relies on implicit conversion: "3" + 1 evaluates to 4 before NZStr turns it back
                ' into text.
                cmbPage.SelectedValue = NZStr(cmbPage.SelectedValue + 1, "")

            Case Paging.GotoLastPage
                cmbPage.SelectedValue = lblTotalPages.Text
        End Select

        ' And binds tighter than Or, so this reads (non-empty And numeric) Or bShowHeader.
        If Len(cmbPage.SelectedValue) > 0 And IsNumeric(cmbPage.SelectedValue) Or bShowHeader Then

            'Show/Hide Paging controls (standardized in here to reduce code size)
            PageLinkUpdate()

            Dim strWhereHere As String
            Dim strSQL As String

            If (NZInt(cmbPage.SelectedValue, 0) - 1) * iPS > 0 Then
                strWhereHere = " WHERE " & IIf(Len(strWhere) > 0, strWhere & " AND ", "") & strKeyField & " NOT IN (" &
                            "SELECT TOP " & (NZInt(cmbPage.SelectedValue, 0) - 1) * iPS &
                            " " & strKeyField & " FROM " & strFrom &
                            IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") &
                            IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "") & ")"
            Else
                strWhereHere = IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
            End If

            ' Same paging filter as the key query in GetKeysString, but returning strFields for
            ' display.
            strSQL = "SELECT TOP " & iPS & " " & strFields & " FROM " & strFrom & strWhereHere & IIf(Len(strGroupBy) > 0, " Group By " & strGroupBy, "") &
                    IIf(Len(strOrderBy) > 0, " ORDER BY " & strOrderBy, "")

            'support for getting extended fields (the orig strSQL above has to be condensed into a derived table first
            'Sorting is not working though
            If Len(strOriAlias) > 0 And Len(strExtJoin) > 0 Then
                strSQL = "SELECT " & strOriAlias & ".*" & IIf(Len(strExtFields) > 0, ", " & strExtFields, "") &
                        " FROM (" & strSQL & ") " & strOriAlias & " " & strExtJoin & IIf(Len(strExtWhere) > 0, " WHERE " & strExtWhere, "") &
                        IIf(Len(strExtOrderBy) > 0, " ORDER BY " & strExtOrderBy, "")
            End If

            Try
                Dim DS As New DataSet
                Dim myCommand As New SqlCommand(strSQL, SqlConnection1)
                ' 240-second timeout for potentially slow NOT IN scans.
                myCommand.CommandTimeout = 240
                Dim myDataAdapter1 As New SqlDataAdapter(myCommand)

                DS.Tables.Add(New DataTable("tblData"))
                myDataAdapter1.Fill(DS.Tables(0))

                Select Case CtrlType
                    Case ControlType.Rpt
                        CType(Ctrl, Repeater).DataSource = DS
                    Case ControlType.Dg
                        CType(Ctrl, DataGrid).DataSource = DS
                End Select
                Ctrl.DataBind()

            Catch ex As Exception
                ' On failure the error and full SQL are logged and Ctrl is not rebound.
                ModuleLog("Err in DGPaging.vb ErrMsg: " & ex.Message & vbCrLf & vbCrLf & "SQL: " & strSQL, SeverityLvl.ErrorNotify, False, False)
            End Try
        End If

    End Sub

    'Binds the page list, lblTotalPages and txtCurPage control
    Private Sub BindPaging()

        ' Tracks whether Open succeeded, so the handler at L1 closes the connection only in that
        ' case.
        Dim bOpened As Boolean = False
        ' Any runtime error from here on jumps to L1.
        On Error GoTo L1

        'Determine total record count
        If Len(strPagingCnt) = 0 Then
            ' With GROUP BY the count is of groups, taken by wrapping the grouped key select in a
            ' derived table; otherwise it counts non-null key values.
            If Len(strGroupBy) > 0 Then
                strPagingCnt = "SELECT Count(*) FROM (SELECT " & strKeyField & " FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "") & " Group By " & strGroupBy & ") AS CntTbl"
            Else
                strPagingCnt = "SELECT Count(" & strKeyField & ") FROM " & strFrom & IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")
            End If
        End If
        Dim dbCom As New SqlCommand(strPagingCnt, SqlConnection1)
        ' Opened explicitly because ExecuteScalar, unlike Fill, does not open the connection
        ' itself.
        SqlConnection1.Open()
        bOpened = True
        Dim intRecCnt As Integer = dbCom.ExecuteScalar
        SqlConnection1.Close()

        If lblResultCount IsNot Nothing Then
            lblResultCount.Text = intRecCnt
        End If

        Dim c As Integer
        ' Ceiling division: 45 records at iPS 20 gives 44 \ 20 + 1 = 3 pages; 40 records gives 2.
        Dim intTotalPages As Integer = (intRecCnt - 1) \ iPS + 1
        If intRecCnt > 0 Then

            lblTotalPages.Text = intTotalPages
            ' Refilling the list leaves the first item, page 1, as the selection.
            cmbPage.Items.Clear()

            For c = 1 To intTotalPages  'Create as many pages as required
                cmbPage.Items.Add(New ListItem(c, c))
            Next

            PC.Visible = True
            lblNR.Text = ""

        Else
            ' No rows hides the whole panel and shows the message through lblNR instead.
            lblNR.Text = "No records found.<br>"
            PC.Visible = False
        End If

L0:     dbCom = Nothing
        Exit Sub

' Logs the error with the count SQL, closes the connection if it was opened, hides the panel and
' leaves through L0.
L1:     ModuleLog("Pg Error: " & Err.Number & "/" & Err.Description & ", SQL:" & strPagingCnt, SeverityLvl.ErrorLogOnly, False, False)
        If bOpened Then SqlConnection1.Close()
        PC.Visible = False
        GoTo L0
    End Sub

    'Updates the "First Page, Next Page, Previous Page, Last Page controls" control whether they
    'are enabled/disabled
    Private Sub PageLinkUpdate()

        ' Disabled links get the "PagingDisabled" class plus an OnClick of "return false" that
        ' blocks the client click; enabled links get their class and that attribute removed. Page
        ' 1 disables First and Previous, and a single page disables all four links.
        If cmbPage.Items.Count > 0 Then

            Dim curpg As Integer = NZInt(cmbPage.SelectedValue, 0)
            If curpg = 1 Then

                FirstPage.CssClass = "PagingDisabled"
                PreviousPage.CssClass = "PagingDisabled"
                FirstPage.Attributes.Add("OnClick", "return false")
                PreviousPage.Attributes.Add("OnClick", "return false")

                If NZInt(lblTotalPages.Text, 0) > 1 Then

                    NextPage.CssClass = "PagingEnabled"
                    LastPage.CssClass = "PagingEnabled"
                    NextPage.Attributes.Remove("OnClick")
                    LastPage.Attributes.Remove("OnClick")

                Else

                    NextPage.CssClass = "PagingDisabled"
                    LastPage.CssClass = "PagingDisabled"
                    NextPage.Attributes.Add("OnClick", "return false")
                    LastPage.Attributes.Add("OnClick", "return false")

                End If
            Else

                FirstPage.CssClass = "PagingEnabled"
                PreviousPage.CssClass = "PagingEnabled"
                FirstPage.Attributes.Remove("OnClick")
                PreviousPage.Attributes.Remove("OnClick")

                ' E.g. page 3 of 3 disables Next and Last, while page 2 of 3 leaves all four
                ' enabled.
                If NZInt(cmbPage.SelectedValue, 0) <> NZInt(lblTotalPages.Text, 0) Then

                    NextPage.CssClass = "PagingEnabled"
                    LastPage.CssClass = "PagingEnabled"
                    NextPage.Attributes.Remove("OnClick")
                    LastPage.Attributes.Remove("OnClick")

                Else

                    NextPage.CssClass = "PagingDisabled"
                    LastPage.CssClass = "PagingDisabled"
                    NextPage.Attributes.Add("OnClick", "return false")
                    LastPage.Attributes.Add("OnClick", "return false")

                End If
            End If
        Else

            'No items (no result)
            FirstPage.CssClass = "PagingDisabled"
            ' With no pages listed, all four links are disabled.
            PreviousPage.CssClass = "PagingDisabled"
            FirstPage.Attributes.Add("OnClick", "return false")
            PreviousPage.Attributes.Add("OnClick", "return false")
            NextPage.CssClass = "PagingDisabled"
            LastPage.CssClass = "PagingDisabled"
            NextPage.Attributes.Add("OnClick", "return false")
            LastPage.Attributes.Add("OnClick", "return false")

        End If

    End Sub

End Class

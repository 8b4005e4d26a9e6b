' Builds a read-only summary of one person's roles, with one collapsible two-column grid per role,
' in a popup page keyed by the PID query value. Page_Load checks View permission, then calls
' LoadData on first load or when the client asks for a refresh. LoadData takes its column list
' from lookup rows, or from a built-in list when there are none, and queries every role of the
' person. It turns each column into an encoded label/value row; WebsiteLink and
' EncodeKeepingBreaks handle the HTML for link and text values. The two button handlers only send
' script that closes the window.
Imports System.Web.UI.WebControls

Public Class ParticularsSummary
    Inherits System.Web.UI.Page

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        If Not IsPostBack Then
            ' A denied user gets an alert and the top window is closed. The sub returns before
            ' LoadData, so no role sections are built.
            If HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View) = False Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "nopermission", "<script>alert('You do not have permission to view this record.');top.close();</script>")
                Exit Sub
            End If

            LoadData()

        Else
            ' The client sets hRefresh to ask for a rebuild. It is reset to 0 so later postbacks
            ' do not rebuild unless it is set again. The rebuild is checked for View as the first load is.
            If NZInt(hRefresh.Value, 0) > 0 AndAlso HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.View) Then
                hRefresh.Value = 0

                ' Controls that LoadData adds exist only for the request that builds them. On a
                ' postback without a refresh request, the summary panel gets no role sections.
                LoadData()
            End If
        End If
    End Sub

    Private Sub LoadData()
        rbnContactInfo.URL = "ContactViewer.htm?Key=5&TabName=Activity&PID=" & Request.QueryString("PID")
        rbnEditContact.URL = "ContactViewer.htm?PID=" & Request.QueryString("PID")
        ' Only the button caption depends on Edit permission. Both URLs above are set whatever the
        ' permission.
        If HavePersonPermission(NZInt(Request.QueryString("PID"), 0), Permission.Edit) Then
            CType(rbnEditContact, Button).Text = "View Contact"
        End If

        'Define Fields
        Dim dtFields As DataTable
        Dim drFields As DataRow
        Dim strFields As String
        Dim strSQL As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = 'ParticularSummary' ORDER BY DispOrder"
        dtFields = New DataTable
        strFields = ""
        If ExecSQLDR(strSQL, dtFields, 240, False, "") > 0 Then
            For Each drFields In dtFields.Rows
                ' Each lookup row adds ", Description", plus " AS LookupKey" when the two differ.
                ' The Description text therefore acts as a SQL expression and the key as its
                ' column name.
                strFields = strFields & ", " & NZStr(drFields("Description"), "") & IIf(NZStr(drFields("Description"), "") <> NZStr(drFields("LookupKey"), ""), " AS " & NZStr(drFields("LookupKey"), ""), "")
            Next
            ' Mid from position 2 drops the leading comma. For example, ", RoleID, Tel1" becomes "
            ' RoleID, Tel1".
            strFields = Mid(strFields, 2)
        Else
            ' The fallback list puts Organisation tenth, at index 9, and Name last. The loop below
            ' stops one column short of the end, so Name feeds only the section title. Any
            ' configured list needs Organisation and Name columns, because the title code looks
            ' them up by name.
            strFields = "RoleID, Title, FirstName, MiddleName, LastName, Suffix, DisplayName, Sex, CASE WHEN BirthdayDD IS NOT NULL AND BirthdayMM IS NOT NULL THEN CAST(BirthdayDD AS VARCHAR(2)) + ' ' + CASE WHEN BirthdayMM = 1 THEN 'Jan' WHEN BirthdayMM = 2 THEN 'Feb' WHEN BirthdayMM = 3 THEN 'Mar' WHEN BirthdayMM = 4 THEN 'Apr' WHEN BirthdayMM = 5 THEN 'May' WHEN BirthdayMM = 6 THEN 'Jun' WHEN BirthdayMM = 7 THEN 'Jul' WHEN BirthdayMM = 8 THEN 'Aug' WHEN BirthdayMM = 9 THEN 'Sep' WHEN BirthdayMM = 10 THEN 'Oct' WHEN BirthdayMM = 11 THEN 'Nov' WHEN BirthdayMM = 12 THEN 'Dec' END + CASE WHEN BirthdayYY IS NOT NULL THEN ' ' + CAST(BirthdayYY AS VARCHAR(4)) END END as Birthday, Organisation, Designation, Department, CASE WHEN Address IS NULL THEN '' ELSE REPLACE(Address,'\r\n','<br>') + '<BR>' END + CASE WHEN City IS NULL OR City = State OR City = Country THEN '' ELSE City + '<BR>' END + CASE WHEN State IS NULL OR State = Country THEN '' ELSE State + '<BR>' END + CASE WHEN Country IS NULL THEN '' ELSE Country END + CASE WHEN PostalCode IS NULL THEN '' WHEN Country IS NOT NULL THEN ' ' + PostalCode ELSE 'Postal Code ' + PostalCode END AS Address, Tel1, Tel2, Fax, Mobile, Email1, Email2, Website1, Website2, Name"
        End If

        'build SQL of each details
        strSQL = "SELECT " & strFields & " FROM vwCtcPRoles WHERE PersonID = " & NZInt(Request.QueryString("PID"), 0) & " ORDER BY RoleID"

        Dim dtResult As DataTable
        Dim BlankIndex As Integer = -1
        Dim DetailsCounter As Integer = 0
        Dim rowDetails, rowBlank As DataRow
        Dim strTitle As String
        Dim dgDetails As DataGrid
        Dim lnkExpandCollapse As HyperLink
        dtResult = New DataTable
        ExecSQLDR(strSQL, dtResult, 240, False, "")
        For Each rowDetails In dtResult.Rows
            DetailsCounter = DetailsCounter + 1
            If IsDBNull(rowDetails("Organisation")) Then
                strTitle = rowDetails("Name")
            Else
                strTitle = rowDetails("Organisation")
            End If
            lnkExpandCollapse = New HyperLink
            dgDetails = New DataGrid

            Dim dt As New DataTable
            ' With a RoleID in the query, the first role is always shown and any matching role is
            ' shown. The role right after a matching first role is shown too, and the rest start
            ' hidden. Without a RoleID, only the first two roles start visible.
            If Request.QueryString("RoleID") <> "" Then
                'display next only if first record is the specified Role ID
                If Request.QueryString("RoleID") <> rowDetails("RoleID") Then
                    If DetailsCounter <> 1 Then 'Don't hide if the first record is not the specified Role ID
                        If ViewState("ShowNext") Then
                            ViewState("ShowNext") = False
                        Else
                            dgDetails.Style.Add("Display", "None")
                        End If
                    End If
                Else
                    If DetailsCounter = 1 Then ViewState("ShowNext") = True
                End If
            Else
                If DetailsCounter > 2 Then dgDetails.Style.Add("Display", "None")
            End If

            dt.Columns.Add("FieldName")
            dt.Columns.Add("Data")
            ' BlankIndex stays -1 during the first role, so that role lists every column from
            ' index 0. Once Organisation is reached at index i, BlankIndex becomes i + 1 and later
            ' roles start after Organisation. With the fallback list that is index 10,
            ' Designation, so personal fields appear only once. If no Organisation column exists,
            ' every role lists all columns.
            For i As Integer = IIf(BlankIndex <> -1, BlankIndex, 0) To rowDetails.ItemArray.Length - 2
                If dtResult.Columns(i).ColumnName = "Organisation" Then BlankIndex = i + 1
                ' Null, blank and RoleID values get no row, so a role with nothing else to show
                ' ends with the "No Data" row below.
                If Not IsDBNull(rowDetails(i)) And dtResult.Columns(i).ColumnName <> "RoleID" AndAlso NZStr(rowDetails(i), "").Trim.Length > 0 Then
                    rowBlank = dt.NewRow
                    rowBlank("FieldName") = dtResult.Columns(i).ColumnName
                    Select Case dtResult.Columns(i).ColumnName
                        Case "Tel1", "Tel2", "Mobile"
                            rowBlank("Data") = "<a href=""callto:" & System.Web.HttpUtility.HtmlAttributeEncode(NZStr(rowDetails(i), "")) & """>" & System.Web.HttpUtility.HtmlEncode(NZStr(rowDetails(i), "")) & "</a>"
                        Case "Email1", "Email2"
                            rowBlank("Data") = "<a href=""mailto:" & System.Web.HttpUtility.HtmlAttributeEncode(NZStr(rowDetails(i), "")) & """>" & System.Web.HttpUtility.HtmlEncode(NZStr(rowDetails(i), "")) & "</a>"
                        Case "Website1", "Website2"
                            rowBlank("Data") = WebsiteLink(NZStr(rowDetails(i), ""))
                        Case Else
                            rowBlank("Data") = EncodeKeepingBreaks(NZStr(rowDetails(i), ""))
                    End Select

                    ' The Mobile label also gets an icon link that opens a QuickSMS popup for this
                    ' role's RoleID.
                    If dtResult.Columns(i).ColumnName = "Mobile" Then rowBlank("FieldName") &= " <a href=""#"" onclick=""" & IGWebAppSecure.Main.JSPopupWindowCall("QuickSMS.aspx?RID=" & rowDetails("RoleID"), "SMS" & rowDetails("RoleID"), 400, 300, True, False, False, True) & """ style=""border:none;""><img src=""" & Session("SkinPath") & "/images/draraVel/phone.gif""></a>"
                    dt.Rows.Add(rowBlank)
                End If
            Next
            If dt.Rows.Count = 0 Then
                rowBlank = dt.NewRow
                rowBlank("FieldName") = "No Data"
                dt.Rows.Add(rowBlank)
            End If

            lnkExpandCollapse.Text = System.Web.HttpUtility.HtmlEncode(strTitle) & " Details"
            lnkExpandCollapse.Width = Unit.Percentage(99)
            ' The link toggles the element whose id is "tbl" plus the counter, the same ID given
            ' to the grid below. A section hidden at build time can therefore be expanded on the
            ' client.
            lnkExpandCollapse.Attributes.Add("onClick", "if (document.getElementById('tbl" & DetailsCounter & "').style.display == 'none') {document.getElementById('tbl" & DetailsCounter & "').style.display = '';} else {document.getElementById('tbl" & DetailsCounter & "').style.display = 'none';}this.blur();")
            lnkExpandCollapse.NavigateUrl = "#"
            lnkExpandCollapse.CssClass = "BarSubTitle"

            Dim c1 As New BoundColumn
            Dim c2 As New BoundColumn
            c1.DataField = "FieldName"
            c2.DataField = "Data"
            c1.ItemStyle.CssClass = "SubSubTitle Caption dgItem"
            c2.ItemStyle.CssClass = "dgItem"
            c1.ItemStyle.Wrap = False
            c1.ItemStyle.Width = Unit.Percentage(30)
            c2.ItemStyle.Width = Unit.Percentage(100)


            dgDetails.CssClass = "dgTable"
            dgDetails.Columns.Add(c1)
            dgDetails.Columns.Add(c2)
            dgDetails.Width = Unit.Percentage(99)
            dgDetails.ID = "tbl" & DetailsCounter
            dgDetails.ShowHeader = False
            dgDetails.ShowFooter = False
            dgDetails.GridLines = GridLines.None
            dgDetails.AutoGenerateColumns = False
            dgDetails.DataSource = dt
            dgDetails.DataBind()

            pnInfoSummary.Controls.Add(lnkExpandCollapse)
            pnInfoSummary.Controls.Add(dgDetails)
        Next

        ' hCtrlCount holds how many role sections were built, which is 0 when the person has no
        ' roles.
        hCtrlCount.Value = DetailsCounter
    End Sub

    ''' <summary>
    ''' Links only text without a scheme or with an http or https scheme. A scheme is a colon that
    ''' comes before any '/', '?' or '#'. If the first colon is at index 3 and the first slash at
    ''' index 4, the value counts as having a scheme and, unless it is http or https, comes back as
    ''' encoded plain text. A value with no colon, or with a slash before its colon, is linked as it
    ''' is.
    ''' </summary>
    Private Shared Function WebsiteLink(ByVal url As String) As String
        Dim schemeEnd As Integer = url.IndexOf(":"c)
        Dim pathStart As Integer = url.IndexOfAny(New Char() {"/"c, "?"c, "#"c})
        If schemeEnd >= 0 AndAlso (pathStart < 0 OrElse schemeEnd < pathStart) Then
            If Not (url.StartsWith("http:", StringComparison.OrdinalIgnoreCase) OrElse url.StartsWith("https:", StringComparison.OrdinalIgnoreCase)) Then
                Return System.Web.HttpUtility.HtmlEncode(url)
            End If
        End If
        Return "<a target=""_blank"" href=""" & System.Web.HttpUtility.HtmlAttributeEncode(url) & """>" & System.Web.HttpUtility.HtmlEncode(url) & "</a>"
    End Function

    ''' <summary>
    ''' Everything is HTML-encoded, then encoded br tags in any case, with or without a slash, are
    ''' turned back into "&lt;br&gt;". The fallback Address expression builds its lines with BR
    ''' tags. For example, "&lt;BR/&gt;" encodes to "&amp;lt;BR/&amp;gt;" and comes back as
    ''' "&lt;br&gt;".
    ''' </summary>
    Private Shared Function EncodeKeepingBreaks(ByVal value As String) As String
        Return System.Text.RegularExpressions.Regex.Replace(System.Web.HttpUtility.HtmlEncode(value), "&lt;br\s*/?&gt;", "<br>", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    Private Sub rbnEditContact_Click(sender As Object, e As EventArgs) Handles rbnEditContact.Click
        ' Both handlers register under the same type and key "Anything". A second registration in
        ' the same request would therefore be ignored.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>window.opener='x';window.close();</script>")
    End Sub

    Private Sub rbnContactInfo_Click(sender As Object, e As EventArgs) Handles rbnContactInfo.Click
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "Anything", "<script>window.opener='x';window.close();</script>")
    End Sub

End Class

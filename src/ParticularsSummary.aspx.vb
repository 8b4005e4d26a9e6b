''' <summary>
''' Renders a read-only summary of a person as a single listview: a Main section with name details,
''' followed by contact and address sections for each role. Page_Load passes the PID from the query
''' string (0 if missing) to LoadData on every request. LoadData reads all of the person's role rows
''' from one view. The first row supplies the display name and personal details, and every row
''' supplies its own contact and address section. Every database value is HTML-encoded before it is
''' put into the markup.
''' </summary>
Public Class MobileParticularsSummary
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Put user code to initialize the page here
        LoadData(NZInt(Request.QueryString("PID"), 0))
    End Sub

    Private Sub LoadData(ByVal PersonID As Int32)
        Dim strSQL As String
        Dim dt As DataTable = Nothing
        ' The view returns one row per role for the person, ordered by organisation. The personal
        ' columns are read only from the first row.
        strSQL = "SELECT * FROM vwCtcPRoles WHERE PersonID=" & PersonID.ToString & " ORDER BY Organisation"
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            ' When at least one row is found, the display name comes from the first row.
            litDisplayName.Text = Server.HtmlEncode(NZStr(dt.Rows(0).Item("DisplayName"), ""))

            With dt.Rows(0)
                Dim sMain As String = ""
                Dim sRoles As String = ""
                Dim sContact As String
                Dim sAddress As String
                Dim sOrg As String

                ' Each personal field adds a list item only when it is non-empty, so missing
                ' values leave no blank lines.
                If Len(NZStr(.Item("Title"), "")) > 0 Then
                    sMain = sMain & "<li>Title: " & Server.HtmlEncode(NZStr(.Item("Title"), "")) & "</li>"
                End If
                If Len(NZStr(.Item("FirstName"), "")) > 0 Then
                    sMain = sMain & "<li>First Name: " & Server.HtmlEncode(NZStr(.Item("FirstName"), "")) & "</li>"
                End If
                If Len(NZStr(.Item("MiddleName"), "")) > 0 Then
                    sMain = sMain & "<li>Middle Name: " & Server.HtmlEncode(NZStr(.Item("MiddleName"), "")) & "</li>"
                End If
                If Len(NZStr(.Item("LastName"), "")) > 0 Then
                    sMain = sMain & "<li>Last Name: " & Server.HtmlEncode(NZStr(.Item("LastName"), "")) & "</li>"
                End If
                If Len(NZStr(.Item("Sex"), "")) > 0 Then
                    sMain = sMain & "<li>Gender: " & Server.HtmlEncode(NZStr(.Item("Sex"), "")) & "</li>"
                End If

                ' The Main section is always shown. It holds a "No data." item when no personal
                ' field has a value.
                If Len(sMain) <= 0 Then
                    sMain = sMain & "<li>No data.</li>"
                End If
                ' The divider goes first so that it heads the items gathered above. The
                ' list-divider and listview data-role attributes mark dividers and the list for
                ' the client-side markup.
                sMain = "<li data-role=""list-divider"">Main</li>" & sMain & vbCrLf

                Dim dr As DataRow

                ' sContact and sAddress are cleared for each row, so each role's section holds
                ' only that row's values.
                For Each dr In dt.Rows

                    ' Rows with no organisation are labelled "Personal" in their section headings.
                    sOrg = IIf(Len(NZStr(dr.Item("Organisation"), "")) > 0, Server.HtmlEncode(NZStr(dr.Item("Organisation"), "")), "Personal")
                    sContact = ""
                    sAddress = ""

                    If Len(NZStr(dr.Item("Tel1"), "")) > 0 Then
                        sContact = sContact & "<li>Tel: " & Server.HtmlEncode(NZStr(dr.Item("Tel1"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Tel2"), "")) > 0 Then
                        sContact = sContact & "<li>Tel: " & Server.HtmlEncode(NZStr(dr.Item("Tel2"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Mobile"), "")) > 0 Then
                        sContact = sContact & "<li>Mobile: " & Server.HtmlEncode(NZStr(dr.Item("Mobile"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Fax"), "")) > 0 Then
                        sContact = sContact & "<li>Fax: " & Server.HtmlEncode(NZStr(dr.Item("Fax"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Email1"), "")) > 0 Then
                        sContact = sContact & "<li>Email: " & Server.HtmlEncode(NZStr(dr.Item("Email1"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Email2"), "")) > 0 Then
                        sContact = sContact & "<li>Email: " & Server.HtmlEncode(NZStr(dr.Item("Email2"), "")) & "</li>"
                    End If
                    ' A contact section, with its heading, is emitted only if the row had at least
                    ' one contact value.
                    If Len(sContact) > 0 Then
                        sContact = "<li data-role=""list-divider"">" & sOrg & " Contact</li>" & sContact & vbCrLf
                    End If

                    If Len(NZStr(dr.Item("Address"), "")) > 0 Then
                        sAddress = sAddress & "<li>Address: " & Server.HtmlEncode(NZStr(dr.Item("Address"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("City"), "")) > 0 Then
                        sAddress = sAddress & "<li>City: " & Server.HtmlEncode(NZStr(dr.Item("City"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("State"), "")) > 0 Then
                        sAddress = sAddress & "<li>State: " & Server.HtmlEncode(NZStr(dr.Item("State"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("Country"), "")) > 0 Then
                        sAddress = sAddress & "<li>Country: " & Server.HtmlEncode(NZStr(dr.Item("Country"), "")) & "</li>"
                    End If
                    If Len(NZStr(dr.Item("PostalCode"), "")) > 0 Then
                        sAddress = sAddress & "<li>Postal Code: " & Server.HtmlEncode(NZStr(dr.Item("PostalCode"), "")) & "</li>"
                    End If
                    ' The address section follows the same rule: its heading appears only when
                    ' some address value exists.
                    If Len(sAddress) > 0 Then
                        sAddress = "<li data-role=""list-divider"">" & sOrg & " Address</li>" & sAddress & vbCrLf
                    End If

                    ' Sections are appended in row order, contact before address, so with two
                    ' organisations the output reads contact A, address A, contact B, address B.
                    sRoles = sRoles & sContact & sAddress

                Next dr

                ' Main always comes first, followed by the role sections, all inside one list.
                litResult.Text = "<ul data-role=""listview"">" & sMain & sRoles & "</ul>"
            End With
        Else
            litDisplayName.Text = ""
            ' When no rows are found, the display name is cleared and the requested PersonID is
            ' shown in the message. A missing or non-numeric PID shows as 0.
            litResult.Text = "Could not find person (PersonID " & PersonID & ")."
        End If
    End Sub

End Class

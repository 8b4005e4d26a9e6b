''' <summary>
''' Lists the contact groups that can still be added to the role given by the RoleID query string
''' and adds the ticked ones to it. On first load, LoadTags reads the visible tags, inserts header
''' rows for their backslash-prefixed groups and binds them to dgTags. The button's click handler
''' maps each ticked key back through getUnMaskTagName, adds it to the role, and then either
''' refreshes the opener window and closes, or alerts the error.
''' </summary>
Public Class NewTag
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Not IsPostBack Then
            LoadTags()
            ' The client handler's return value decides whether the postback goes ahead, since
            ' returning false cancels the click.
            btnAddTag.Attributes.Add("onClick", "return btnAddTagClick();") 'Autopostback return false
        End If
    End Sub

    Private Sub LoadTags()
        ' When this lookup flag is true, the query shows names from vwCtcMaskRoleTagName where one
        ' exists, and falls back to the real tag name otherwise.
        Dim IsTrusted As Boolean = NZBool(ExecSQLScalar("SELECT LookupKey FROM tblCtcLookup WHERE LookupCat='TagNameMask'", 240, False, ""), False)
        Dim CommandString As String
        If IsTrusted Then
            ' Sorting by backslash position descending puts grouped tags ahead of ungrouped ones
            ' (position 0), so all ungrouped tags end up together after a single Uncategorised
            ' header.
            CommandString = "SELECT CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) AS SlashPos, ISNULL(MaskRoleTagName,TN.TagName) as TagName, ISNULL(MaskRoleTagName,TN.TagName) AS FullTagName " _
                & "FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & Permission.View & " AND " & Session("recipientstring") _
                & " LEFT OUTER JOIN vwCtcMaskRoleTagName ON TN.TagName = vwCtcMaskRoleTagName.TagName WHERE TN.TagName NOT IN (SELECT TagName FROM tblCtcRoleTags WHERE RoleID = " & NZInt(Request.QueryString("RoleID"), 0) _
                & ")  " _
                & " ORDER BY CHARINDEX('\',ISNULL(MaskRoleTagName,TN.TagName)) DESC, DispOrder, ISNULL(MaskRoleTagName,TN.TagName)"
        Else
            CommandString = "SELECT CHARINDEX('\',TN.TagName) AS SlashPos, TN.TagName, TN.TagName AS FullTagName " _
                & "FROM tblCtcTagNames TN INNER JOIN tblCtcTagNamesSecurity TNS ON TN.TagName = TNS.TagName AND Permission = " & Permission.View & " AND " & Session("recipientstring") _
                & " WHERE TN.TagName NOT IN (SELECT TagName FROM tblCtcRoleTags WHERE RoleID = " & NZInt(Request.QueryString("RoleID"), 0) _
                & ") ORDER BY CHARINDEX('\',TN.TagName) DESC, DispOrder, TN.TagName"
        End If
        Dim myDT As New DataTable
        If ExecSQLDR(CommandString, myDT, 240, False, "") > 0 Then
            ' Loop to add in parent groups
            Dim ParentGroup As String = ""
            ' Rows.Count is re-read on every pass, so rows inserted inside the loop are counted;
            ' the earlier count check guarantees that row 0 exists.
            Dim i As Integer = 0
            Dim myDR As DataRow
            Do
                myDR = myDT.Rows(i)
                Dim SlashPos As Integer = NZInt(myDR("SlashPos"), 0)
                ' Example: for "Sales\East", SlashPos is 6, so a "Sales" header row is inserted
                ' and the row is renamed "East". A following "Sales\West" gets no new header. A
                ' slash at position 1 counts as ungrouped.
                If SlashPos > 1 Then
                    If ParentGroup <> Left(NZStr(myDR("TagName"), ""), SlashPos - 1) Then
                        ParentGroup = Left(NZStr(myDR("TagName"), ""), SlashPos - 1)
                        Dim newDR As DataRow = myDT.NewRow
                        newDR("TagName") = ParentGroup
                        newDR("SlashPos") = -1
                        ' InsertAt pushes the current row down one place, so i is advanced past
                        ' the header and then advanced again at the bottom of the loop.
                        myDT.Rows.InsertAt(newDR, i)
                        newDR = Nothing
                        i += 1
                    End If
                    myDR.BeginEdit()
                    myDR("TagName") = Mid(NZStr(myDR("TagName"), ""), SlashPos + 1)
                    myDR.EndEdit()
                    ' AcceptChanges commits the shortened display name, while FullTagName keeps
                    ' the complete name.
                    myDR.AcceptChanges()
                ElseIf ParentGroup <> "" Then
                    ParentGroup = ""
                    Dim newDR As DataRow = myDT.NewRow
                    newDR("TagName") = "Uncategorised"
                    newDR("SlashPos") = -1
                    myDT.Rows.InsertAt(newDR, i)
                    newDR = Nothing
                    i += 1
                End If
                myDR = Nothing
                i += 1
            Loop While i < myDT.Rows.Count
            dgTags.DataSource = myDT
            dgTags.DataBind()
        Else
            ' When no tags are left to add, the popup alerts and closes itself.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>alert('There are no contact groups for you to add.');self.close();</script>")
        End If
        myDT = Nothing
    End Sub

    Private Sub btnAddTag_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddTag.Click
        Dim IsOK As Boolean = True
        Dim cbxTag As CheckBox
        Dim ErrMsg As String = String.Empty
        For Each myDGI As DataGridItem In dgTags.Items
            cbxTag = CType(myDGI.FindControl("cbxTag"), CheckBox)
            If cbxTag.Visible AndAlso cbxTag.Checked Then
                ' A failed add only clears IsOK, so the remaining ticked tags are still attempted.
                If AddRoleTags(NZInt(Request.QueryString("RoleID"), 0), NZStr(getUnMaskTagName(CStr(dgTags.DataKeys(myDGI.ItemIndex))), ""), ErrMsg) <= 0 Then
                    IsOK = False
                End If
            End If
        Next
        If IsOK Then
            Response.Clear()
            ' The opener's hRefresh field is set to 2 and its form is submitted before this popup
            ' closes, but only when the opener is still open and has that field.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>if (window.opener && !window.opener.closed) {if (window.opener.document.getElementById('hRefresh') != null) {window.opener.document.getElementById('hRefresh').value = 2;window.opener.document.forms[0].submit();self.close();}}</script>")
        Else
            ' ScriptQuotes and the <br>-to-\n swap keep the error text usable inside the
            ' JavaScript alert.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "returnVal", "<script>alert('" & Replace(ScriptQuotes(ErrMsg), "<br>", "\n") & "');</script>")
        End If
    End Sub

    Private Function getUnMaskTagName(ByVal MaskTagName As String) As String
        ' A name with no match in the view comes back unchanged, so real tag names pass straight
        ' through.
        Return NZStr(ExecSQLScalar("SELECT TagName FROM vwCtcMaskRoleTagName WHERE MaskRoleTagName=" & SQLQuotes(MaskTagName, DBType.DBStringN), 240, False, ""), MaskTagName)
    End Function

End Class

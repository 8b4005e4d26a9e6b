' Lets a user write an SMS and send it either to their shortlist or to the roles of a chosen
' group, or send a test copy to typed numbers. The first request fills the test number with the
' user's mobile, stores CID and DCID from the query string in view state, loads the subject and
' message, and shows the recipient count. CID and DCID carry the record identity across postbacks,
' and a send goes ahead only while they match. Each send creates a new contact record with
' CreateContact2, adds per-recipient rows to tblCtcContactInfo, then wakes the SMS service.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports IGWebAppSecure

Public Class SMSScheduler
    Inherits System.Web.UI.Page

    Private iRoleID As Integer
    Dim strURL As String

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
        lblError.Text = ""
        ' This runs on the first request only, so the subject is URL-decoded once.
        If IsPostBack = False Then txtSubject.Text = Server.UrlDecode(txtSubject.Text)

        If IsPostBack = False Then
            ' Prefills the test box with a mobile taken from one of the current person's role
            ' rows; when the query returns nothing, Len gives 0 and the box is left empty.
            Dim iPID As Integer = GetCurrentPersonID()
            Dim sSQL As String = ""
            sSQL = "SELECT TOP 1 Mobile FROM tblCtcRoles WHERE PersonID=" & NZInt(iPID) & "  and Mobile is not null"
            txtTestSend.Text = IIf(Len(ExecSQLScalar(sSQL)) > 0, ExecSQLScalar(sSQL), "")


            ' Both IDs are kept in view state so that later postbacks, which cannot read these
            ' values again on first load, can compare them.
            ViewState("CID") = NZInt(Request.QueryString("CID"))
            ViewState("DCID") = NZInt(Request.QueryString("DCID"))

            LoadData()

            ' Computed on first load so that the send button's confirmation text and the count
            ' label are already set when the page is first shown.
            RepopulateTargetCount()
        End If
    End Sub

    ''' <summary>
    ''' Works out the recipient count for the selected mode and writes it into the send confirmation
    ''' and the count label; any other selection, or group mode with an empty group box, gives 0.
    ''' </summary>
    Private Function RepopulateTargetCount() As Integer
        Dim iTargetCount As Integer = 0

        If rblType.SelectedValue = "rbnshortlist" Then
            ' Counts only this login's shortlist entries with SearchID 0, and subtracts one from
            ' what GetNextNo2 returns for the Count expression.
            iTargetCount = GetNextNo2("Count(RoleID)", "tblCtcShortlist", "WHERE (LoginID = " & GetCurrentLoginID() & " AND SearchID = 0)") - 1
        ElseIf rblType.SelectedValue = "rbngroup" And Len(grtbGroups.Text) > 0 Then
            iTargetCount = GetCountGroupContact()
        End If

        btnSend.ConfirmationMessage = "Please confirm that you want this message to be sent out to " & iTargetCount & " recepients.\nClick ""cancel"" if this is a mistake."
        lblSL.Text = HttpUtility.HtmlEncode(grtbGroups.Text) & ": " & iTargetCount
        Return iTargetCount
    End Function

    'Get the extended record information.
    Private Sub LoadData()
        ' The comparison runs before NZInt, so this tests whether DCID is positive; if it is,
        ' DCID's record is loaded and CID and DCID match.
        If NZInt(ViewState("DCID") > 0) <> 0 Then ViewState("CID") = ViewState("DCID")

        ' With no positive ID, the subject and message keep whatever the markup or the decode step
        ' left in them.
        If NZInt(ViewState("CID")) > 0 Then
            Dim dtCtcIDInfo As DataTable
            Dim strSQL As String = ""

            ' Only Subject and Message from this row are used on the page.
            strSQL = "SELECT RoleTag, FilterCond, FilterRoleTag, Subject, FromAddress, Medium, URL, Message, " _
            & "TargetDate, RecCount, InfoID, FileID, ReportID" _
            & " FROM tblCtcContact WHERE ContactID = " & ViewState("CID")
            dtCtcIDInfo = New DataTable

            If ExecSQLDR(strSQL, dtCtcIDInfo) > 0 Then
                With dtCtcIDInfo.Rows(0)
                    txtSubject.Text = NZStr(.Item("Subject"), "")
                    txtmsg.Text = NZStr(.Item("Message"), "")
                End With
                ' Sending stays available only when the loaded record is the one DCID names.
                EnableControls(NZInt(ViewState("CID")) = NZInt(ViewState("DCID")))
            Else
                ' A missing record shows an alert and closes the window, and nothing else loads.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrDT", "<script>alert('Contact record not found. Please inform the system administrator.');self.close();</script>;")
                Exit Sub
            End If
        End If
    End Sub

    ''' <summary>
    ''' A false value hides the send button and explains why, and a true value only shows the
    ''' button.
    ''' </summary>
    Private Sub EnableControls(ByVal bEnable As Boolean)
        btnSend.Visible = bEnable
        If bEnable = False Then
            lblError.Text = "This message cannot be edited. To changes the message,<br>please cancel and duplicate the existing message."
        End If
    End Sub


    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        'Check that the division has not been changed in another window
        If NZInt(ViewState("CID")) <> NZInt(ViewState("DCID")) Then
            ' A mismatch closes the window instead of sending.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "closeme", "<script>self.close();</script>")
            Exit Sub
        End If

        'If all good, insert into tblContact and retrieve it's ContactID
        Dim sFilterRoleTag As String = ""
        Dim sFilterCond As String = ""
        Dim sFromAddress As String = ""
        Dim sRoleTag As String = ""
        Dim iGrpSL As Integer = 0
        ' The count is taken again at send time, so the stored figure and the confirmation follow
        ' the current selections.
        Dim iTargetCount As Integer = RepopulateTargetCount()

        If iTargetCount = 0 Then
            lblError.Text &= "There are 0 contacts " & IIf(rblType.SelectedValue = "rbnshortlist", "in your shortlist", "tag to '" & HttpUtility.HtmlEncode(grtbGroups.Text) & "'") & ".<br>"
            ' With zero recipients only shortlist mode stops here; group mode goes on and still
            ' creates a contact record.
            If rblType.SelectedValue = "rbnshortlist" Then
                Exit Sub
            End If
        Else
            iTargetCount = iTargetCount * -1 'Turn it to negative so that the Search SALines is not filled anymore
        End If
        ' The new ContactID replaces CID, so the following inserts attach to it; DCID is left as
        ' it was, so a second click on Send fails the check above and closes the window.
        ViewState("CID") = CreateContact2(NZStr(GetCurrentLoginID(), ""), Nothing, Nothing, Nothing, Format(Now(), "d MMM yyyy HH:mm"), sRoleTag, txtSubject.Text, _
            txtmsg.Text, "SMS", strURL, Nothing, "O", Nothing, iTargetCount, Nothing, Nothing, Nothing, Nothing, Nothing, "P", "Default")

        'Insert the records.
        If rblType.SelectedValue = "rbnshortlist" Then
            InsertShortlistContactInfo()
        End If
        If rblType.SelectedValue = "rbngroup" Then
            InsertGroupContactInfo()
        End If
    End Sub

    ''' <summary>
    ''' This builds the vwCtcPRoles filter for the chosen group. It returns an empty string when no
    ''' group ID is set, whatever the text box holds. Callers then select nothing.
    ''' </summary>
    Private Function GetGroupContactInfo() As String
        Dim sWhere As String = ""
        Dim sWhereTemp As String = ""
        Dim sWhere2 As String = ""
        Dim sFinalFilter As String = ""

        ' The alert appears only when no group, no text and no check box is set; a checked box
        ' alone is enough to skip it.
        If NZInt(grtbGroups.GroupID) > 0 Or Len(Trim(grtbGroups.Text)) > 0 Or cbxGroupLeaders.Checked Or cbxGroupMembers.Checked Or cbxGroupNonMembers.Checked Then
            If NZInt(grtbGroups.GroupID) > 0 Then
                sWhere = sWhere & IIf(sWhere <> "", " AND ", "") & "GL.ParentGroupID = " & SQLQuotes(grtbGroups.GroupID, DBType.DBStringN) & ""
            End If
            ' Role clauses are added only when a group ID has already produced a condition.
            If Len(sWhere) > 0 And (cbxGroupLeaders.Checked = True Or cbxGroupMembers.Checked = True Or cbxGroupNonMembers.Checked = True) Then
                If cbxGroupLeaders.Checked Then
                    ' Bit 4 marks leaders and bit 2 marks members, and the clauses are ORed
                    ' together. For example, with leaders and non-members checked, a mask of 4
                    ' matches, 1 matches, and 2 matches neither.
                    sWhereTemp = sWhereTemp & IIf(Len(sWhereTemp) > 0, " OR ", "") & "GR.GroupRoleBitMask & 4 = 4"
                End If
                'Then handle GroupRoleBitMask (Leaders, Members, Non-members etc...)
                If cbxGroupMembers.Checked Then
                    sWhereTemp = sWhereTemp & IIf(Len(sWhereTemp) > 0, " OR ", "") & "GR.GroupRoleBitMask & 2 = 2"
                End If
                If cbxGroupNonMembers.Checked Then
                    ' Masking with 6 and comparing to 0 picks roles that have neither the leader
                    ' bit nor the member bit.
                    sWhereTemp = sWhereTemp & IIf(Len(sWhereTemp) > 0, " OR ", "") & "GR.GroupRoleBitMask & 6 = 0"
                End If
                sWhere = sWhere & IIf(sWhere <> "", " AND ", "") & "(" & sWhereTemp & ")"

            End If
            If Len(sWhere) > 0 Then
                ' The roles are reached from the parent group through its child groups in
                ' tblCtcGroupsLayout, then limited to role tags named by those groups' roles.
                sWhere2 = sWhere2 & IIf(sWhere2 <> "", " AND ", "") & "(vwCtcProles.RoleID IN (" _
                    & "SELECT DISTINCT RT.RoleID FROM tblCtcGroupsLayout GL INNER JOIN tblCtcGroups G ON GL.ChildGroupID = G.GroupID INNER JOIN tblCtcRoleGDA GDA ON G.GroupID = GDA.GroupID AND " & GetRolecipientString2("RoleID", -1) & " INNER JOIN tblCtcGroupRoles GR ON G.GroupID = GR.GroupID INNER JOIN tblCtcRoleTags RT ON GR.TagName = RT.TagName WHERE " & sWhere & "))"
            End If
            sFinalFilter = sWhere2
        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "ErrorSearch", "<script>alert('Please select a group');</script>")
        End If
        GetGroupContactInfo = sFinalFilter
    End Function

    'This subproc inserts the groups records for SMS
    Private Sub InsertGroupContactInfo()
        Dim sInsertSQL As String = ""
        Dim sSelectSQL As String = ""
        Dim sFilter As String = GetGroupContactInfo()
        Dim iRoleCount As Integer
        ' An empty filter inserts nothing and gives no message beyond any alert the filter step
        ' registered.
        If Len(sFilter) = 0 Then Exit Sub

        ' A role without a mobile gets status F; the others get P, with the mobile stored as
        ' ContactedVia.
        sSelectSQL = "SELECT " & ViewState("CID") _
            & " AS ContactID, vwCtcPRoles.RoleID,(CASE WHEN vwCtcPRoles.Mobile is null Then 'F' ELSE 'P' END), vwCtcPRoles.Mobile FROM vwCtcPRoles"
        sSelectSQL &= IIf(Len(sFilter) > 0, " WHERE " & sFilter, "")
        ' The identity query is appended to the same batch, so the follow-up steps run only when
        ' that scalar comes back positive.
        sInsertSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status,ContactedVia) " & sSelectSQL & "; SELECT SCOPE_IDENTITY() as ContactInfoID;"

        If NZInt(ExecSQLScalar(sInsertSQL)) > 0 Then
            'Update the RecCount field of tblCtcContact accordingly.
            iRoleCount = NZInt(ExecSQLScalar("SELECT COUNT(RoleID) FROM tblCtcContactInfo WHERE ContactID=" & SQLQuotes(ViewState("CID"))), 0)
            sInsertSQL = "UPDATE tblCtcContact SET RecCount = " & SQLQuotes(iRoleCount) & " WHERE ContactID = " & SQLQuotes(ViewState("CID"))
            ExecSQLNonQuery(sInsertSQL)

            'Update DB with the method
            UpdateContactViaCID2(ViewState("CID"), "SMS", lblError.Text)

            ' Passing True makes the framework wrap the alert in script tags.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "mcp", "alert('Your request is being processed.\n Please check in \'Mass Contacts Status\' for its progress.')", True)
            DefaultServiceSMS_Wake()
        End If
    End Sub

    ''' <summary>
    ''' Uses the same filter as the insert, so the count shown matches what a send would select; it
    ''' may also register the group alert on each call.
    ''' </summary>
    Private Function GetCountGroupContact() As Integer
        Dim sSQL As String = ""
        Dim sFilter As String = GetGroupContactInfo()
        If Len(sFilter) = 0 Then Return 0
        sSQL = "SELECT COUNT (vwCtcPRoles.RoleID) FROM vwCtcPRoles"

        sSQL &= IIf(Len(sFilter) > 0, " WHERE " & sFilter, "")
        GetCountGroupContact = NZInt(ExecSQLScalar(sSQL))
    End Function


    Private Function InsertShortlistContactInfo() As Integer
        Dim iRetCount As Integer = InsertMassContactInfo2(ViewState("CID"), lblError.Text, CType(GetCurrentLoginID(), Integer))

        InsertShortlistContactInfo = iRetCount
        ' The colon-joined statements all belong to the single-line If, so the status update, the
        ' alert and the service wake run only when rows were inserted; otherwise only the error
        ' text is added.
        If iRetCount > 0 Then UpdateContactViaCID2(ViewState("CID"), "SMS", lblError.Text) : ClientScript.RegisterClientScriptBlock(Me.GetType(), "mcp", "alert('Your request is being processed.\n Please check in \'Mass Contacts Status\' for its progress.')", True) : DefaultServiceSMS_Wake() Else lblError.Text &= "Error inserting records to tblCtcContactInfo.<br>"

    End Function

    ''' <summary>
    ''' The count is refreshed first, then group mode checks all three role boxes and shortlist mode
    ''' clears them.
    ''' </summary>
    Private Sub rblType_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rblType.SelectedIndexChanged
        RepopulateTargetCount()
        If rblType.SelectedValue = "rbngroup" Then
            cbxGroupLeaders.Checked = True
            cbxGroupMembers.Checked = True
            cbxGroupNonMembers.Checked = True
        Else
            cbxGroupLeaders.Checked = False
            cbxGroupMembers.Checked = False
            cbxGroupNonMembers.Checked = False
        End If
    End Sub

    Private Sub btnTestSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestSend.Click

        Try
            If Len(txtTestSend.Text) = 0 Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "mcp", "alert('Please key in a valid mobile number')", True)
                Exit Sub
            End If
            Dim sFromAddress As String = ""
            Dim iTargetCount As Integer = 0
            Dim sSQL As String = ""
            Dim Array() As String
            ' Each comma-separated entry counts as one recipient; for example, "a,b,c" gives an
            ' upper bound of 2, so the count is 3.
            Array = Split(txtTestSend.Text, ",")

            iTargetCount = UBound(Array) + 1

            ViewState("CID") = CreateContact2(NZStr(GetCurrentLoginID(), ""), Nothing, _
            Nothing, Nothing, Format(Now(), "d MMM yyyy HH:mm"), NZStr(sFromAddress, ""), NZStr(txtSubject.Text, ""), NZStr(txtmsg.Text, ""), "SMS", Nothing, Nothing, "O", Nothing, NZInt(iTargetCount), Nothing, Nothing, Nothing, Nothing, Nothing, "P", "Default")

            ' Adds one row per address returned by the database function from the typed list, each
            ' tied to the current user's own person role with status P.
            sSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status,ContactedVia) " & _
                    "SELECT " & ViewState("CID") & "," & NZInt(GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson)) & _
                    ", 'P' , EmailAddress FROM [dbo].[fnCtc_GetMultipleEmailAddress](" & NZStr(SQLQuotes2(txtTestSend.Text, DBType.DBStringN), "") & _
                    ",',')"
            If NZInt(ExecSQLNonQuery(sSQL)) > 0 Then
                Call DefaultServiceSMS_Wake()
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "mcp", "alert('Message Sent')", True)
                ' Setting DCID to the new record makes CID and DCID match, so a later Send click
                ' passes its check.
                ViewState("DCID") = ViewState("CID")
            End If
        Catch ex As Exception
            ' Errors are only logged; the user sees no message.
            ModuleLog("test send clicked " & ex.Message)
        End Try

    End Sub

    Private Sub grtbGroups_OnChange(ByVal Sender As Object, ByVal E As System.EventArgs) Handles grtbGroups.OnChange
        ' A group change refreshes the count only in group mode.
        If rblType.SelectedValue = "rbngroup" Then
            RepopulateTargetCount()
        End If
    End Sub

    ''' <summary>
    ''' Each role check box refreshes the count at once, so the confirmation text follows it.
    ''' </summary>
    Private Sub cbxGroupLeaders_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxGroupLeaders.CheckedChanged
        RepopulateTargetCount()
    End Sub

    Private Sub cbxGroupMembers_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxGroupMembers.CheckedChanged
        RepopulateTargetCount()
    End Sub

    Private Sub cbxGroupNonMembers_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cbxGroupNonMembers.CheckedChanged
        RepopulateTargetCount()
    End Sub
End Class

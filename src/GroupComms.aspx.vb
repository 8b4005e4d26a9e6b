' Composes an email message for the selected roles of one group and either test-sends it or sends
' it. Page_Load reads GroupID on every request, and only on the first request it fills defaults,
' loads any stored contact through LoadData and binds the group's role names. ViewState carries
' CID and DCID between postbacks, and Send works only while they are equal: a new message, where
' both are 0, or a duplicate, where LoadData copied DCID into CID. btnSend_Click counts targets
' with RepopulateTargetCount, creates the contact, then InsertContactInfo builds its recipient
' rows from the WHERE text that GetGroupContactInfo returns.
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports Telerik.Web.UI
Imports iKnowledgeBase.KBAPI
Imports IGWebAppSecure.Main
Imports draraVel.draraVel
Imports draraVel.modRes

Public Class GroupComms
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the query string before the IsPostBack check, so it is available on postbacks to
    ''' GetGroupContactInfo and RepopulateTargetCount.
    ''' </summary>
    Dim GroupID As Integer
    Dim iRoleID As Integer
    ''' <summary>
    ''' Filled by the send handlers, either from the KB URL with an access type or from the external
    ''' URL box.
    ''' </summary>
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

    'Form load
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Cleared on each request so that a message from an earlier postback is not shown again.
        lblError.Text = ""

        'Retrieve QString params
        GroupID = NZInt(Request.QueryString("GroupID"), 0)

        ' Response.End stops the request here, so every later method can rely on GroupID being
        ' positive.
        If GroupID <= 0 Then
            'No group id, exit
            Response.Clear()
            Response.Write("Missing GroupID - cannot continue.")
            Response.End()
        End If

        ' This runs on the first request only, so the subject is URL-decoded once.
        If Not IsPostBack Then txtSubject.Text = Server.UrlDecode(txtSubject.Text)

        If Not IsPostBack Then
            Dim flagEmailAddress As Boolean
            ' The query below returns the first non-null address of the current person's roles,
            ' using Email1 and falling back to Email2.
            Dim iPersoneID As Integer = GetCurrentPersonID()
            Dim strSQL As String = ""
            'Page setup
            strSQL = "SELECT TOP 1 isnull(Email1,Email2) FROM tblCtcRoles WHERE PersonID=" & NZInt(iPersoneID, 0) & "  and isnull(Email1,Email2) is not null"
            ' The same address fills both the test and the reply-to boxes; LoadData may later
            ' replace the reply-to with a stored FromAddress.
            flagEmailAddress = Len(ExecSQLScalar(strSQL)) > 0
            txtTestSend.Text = IIf(flagEmailAddress, ExecSQLScalar(strSQL), "")
            flagEmailAddress = Len(ExecSQLScalar(strSQL)) > 0
            txtReplyAdd.Text = IIf(flagEmailAddress, ExecSQLScalar(strSQL), "")

            'Get values of param and put in viewstate
            Me.ViewState("CID") = NZInt(Request.QueryString("CID"), 0)
            Me.ViewState("DCID") = NZInt(Request.QueryString("DCID"), 0)

            'load up the details of the Contact
            LoadData()

            'load up the RoleName of the research group
            Dim GroupRoles As System.Data.DataTable = Nothing
            ' The checklist is bound only when the query reports rows, so a group with no roles
            ' leaves it empty.
            Dim strFullSQL As String = "SELECT RoleName FROM tblCtcGroupRoles WHERE GroupID=" & SQLQuotes(GroupID, DBType.DBNumeric)
            If ExecSQLDR(strFullSQL, GroupRoles) > 0 Then
                cblGroupRoleName.DataSource = GroupRoles
                cblGroupRoleName.DataBind()
            End If

        End If

    End Sub

    ' LoadData
    ' -------------
    ' Loads the header details for this message.
    Private Sub LoadData()
        Dim strSQL As String
        Dim dr As System.Data.DataRow

        ' With a DCID, CID takes its value, so the two are equal afterwards; that equality marks
        ' the message as editable and sendable.
        If NZInt(Me.ViewState("DCID"), 0) > 0 Then
            Me.ViewState("CID") = Me.ViewState("DCID")
        End If

        ' With no CID, nothing is loaded and the form keeps its defaults.
        If NZInt(Me.ViewState("CID"), 0) > 0 Then

            strSQL = ""
            strSQL = "SELECT RoleTag, FilterCond, FilterRoleTag, Subject, FromAddress, Medium, URL, Message, TargetDate, RecCount, InfoID, FileID, ReportID FROM tblCtcContact WHERE ContactID = " & ViewState("CID")
            Dim rsContact As New System.Data.DataTable
            If ExecSQLDR(strSQL, rsContact) > 0 Then

                dr = rsContact.Rows(0)
                Dim strnewinfoID As String

                ' For a duplicate, CloneNugget copies the stored item and its result goes into
                ' rtaEdit.InfoID, while viewing points the editor at the stored InfoID. If cloning
                ' returns False, lblError.Text receives its message and the method exits before
                ' the subject and addresses are filled.
                If NZInt(dr("InfoID")) > 0 Then
                    If NZInt(Me.ViewState("DCID"), 0) = NZInt(Me.ViewState("CID"), 0) Then
                        strnewinfoID = String.Empty
                        If iKnowledgeBase.KBAPI.CloneNugget(CInt(dr("InfoID")), rtaEdit.InfoID, strnewinfoID, lblError.Text) = False Then Exit Sub
                    Else
                        rtaEdit.InfoID = CInt(dr("InfoID"))
                    End If
                End If
                If IsNumeric(dr("FileID")) Then
                    rtaEdit.FileID = CInt(dr("FileID"))
                End If
                ' KB URL mode needs both a positive InfoID and a positive FileID. The regex resets
                ' the access digit, e.g. "...&extAcc=2" becomes "...&extAcc=0", which is the value
                ' the send handlers replace.
                If rtaEdit.InfoID > 0 And CInt(rtaEdit.FileID) > 0 Then
                    rbnKBURL.Checked = True
                    txtKBURL.Text = Regex.Replace(NZStr(dr("URL"), ""), Regex.Escape("&extAcc=") & "\d", "&extAcc=0")
                Else
                    rbnExURL.Checked = True
                    txtUrlMsg.Text = NZStr(dr("URL"), "")
                End If
                txtSubject.Text = NZStr(dr("Subject"), "")
                Dim arrFromAdd() As String = Split(NZStr(dr("FromAddress"), ""), "|")
                txtReplyAdd.Text = arrFromAdd(0)
                If arrFromAdd.Length = 2 Then
                    txtSenderName.Text = arrFromAdd(1)
                End If
                dr = Nothing

                ' Passes True only for a duplicate; viewing a stored message hides the editor and
                ' the Send button.
                EnableControls(NZInt(Me.ViewState("CID"), 0) = NZInt(Me.ViewState("DCID"), 0))

            Else
                ' When the contact row is missing, the user is alerted and the window closes
                ' itself.
                ClientScript.RegisterClientScriptBlock(Me.GetType, "ErrDT", "<script>alert('Contact record not found. Please inform the system administrator.');self.close();</script>;")
                Exit Sub
            End If
        End If

    End Sub

    ''' <summary>
    ''' Used only by LoadData; the notice is written when editing is switched off.
    ''' </summary>
    Private Sub EnableControls(bEnable As Boolean)
        rtaEdit.Visible = bEnable
        btnSend.Visible = bEnable
        If Not bEnable Then
            lblError.Text = "This message cannot be edited. To changes the message,<br>" & _
                            "please cancel and duplicate the existing message."
        End If
    End Sub

    ' rtaEdit_OnFileSaved
    ' -----------------------
    ' Called when a file is added (or replaced) to the rich text box.
    ' --> Update iKB URL
    Private Sub rtaEdit_OnFileSaved(sender As Object, e As EventArgs) Handles rtaEdit.OnFileSaved
        ' Rebuilds the KB link for the file just saved, with the latest version and extAcc=0 so
        ' the send handlers can put in the access type.
        txtKBURL.Text = "/iKB/InfoNugget/ExtFunc/FileAccess.aspx" & _
            "?FileID=" & rtaEdit.FileID & _
            "&iid=" & rtaEdit.InfoID & _
            "&vn=" & GetLatestVersion(rtaEdit.InfoID) & _
            "&extAcc=0"
        rbnKBURL.Checked = True
    End Sub

    ' btnTestSend_Click
    ' ---------------------
    ' 1. Create a new message out of the contact.
    ' 2. Send it to the test address.
    Private Sub btnTestSend_Click(sender As Object, e As EventArgs) Handles btnTestSend.Click
        ' Any exception is only logged, so the user gets no alert when a test send fails.
        Try
            If Len(txtTestSend.Text) = 0 Then
                ClientScript.RegisterClientScriptBlock(Me.GetType, "mcp", "alert('Please key in a valid email address')", True)
                Exit Sub
            End If

            Dim strSenderAdd As String = ""
            Dim strSQLTestSend As String = ""

            Dim arrEmail() As String = Split(txtTestSend.Text, ",")
            Dim uBoundEmail As Integer = UBound(arrEmail) + 1

            'Delete if not using a KB URL
            If Not rbnKBURL.Checked And rtaEdit.FileID > -1 Then
                RichTextFileDeletion(rtaEdit)
            ElseIf EmailEmbed Then
                'access type = 2
                strURL = Replace(txtKBURL.Text, ("&extAcc=0"), ("&extAcc=2"), , , CompareMethod.Text)
            Else
                'access type = 1 - depracated
                strURL = Replace(txtKBURL.Text, ("&extAcc=0"), ("&extAcc=1"), , , CompareMethod.Text)
            End If

            ' Checked after the block above, so the external URL replaces anything that block set.
            If rbnExURL.Checked Then
                strURL = txtUrlMsg.Text
            End If

            ' Joins the sender as "address|name", the same form LoadData splits.
            strSenderAdd = Trim(txtReplyAdd.Text) & "|" & Trim(txtSenderName.Text)

            ' The test message is a contact of its own; CID keeps the loaded message's ID for Send.
            Dim TestCID As Integer = draraVel.CreateContact2(NZStr(GetCurrentLoginID, ""),
                                                          Nothing,
                                                          Nothing,
                                                          Nothing,
                                                          Format(Now(), "d MMM yyyy HH:mm"),
                                                          NZStr(strSenderAdd, ""),
                                                          NZStr(txtSubject.Text, ""),
                                                          Nothing,
                                                          "Email",
                                                          NZStr(strURL, ""),
                                                          Nothing,
                                                          "O",
                                                          Nothing,
                                                          NZInt(uBoundEmail),
                                                          Nothing,
                                                          NZStr(rtaEdit.InfoID, ""),
                                                          NZStr(rtaEdit.FileID, ""),
                                                          Nothing,
                                                          Nothing,
                                                          "P",
                                                          "Default",
                                                          "")

            ' Adds one recipient row for each address the SQL function splits from the comma list,
            ' all under the sender's role ID with status 'P'.
            strSQLTestSend = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status,ContactedVia) " & _
                                 "SELECT " & TestCID & "," & _
                                 NZInt(draraVel.GetRoleID(GetCurrentLoginID(), draraVelPickerTextBox.PickerType.PickPerson), 0) & ", 'P' , " & _
                                 "EmailAddress FROM [dbo].[fnCtc_GetMultipleEmailAddress](" & NZStr(SQLQuotes2(txtTestSend.Text, DBType.DBStringN), "") & ",',')"

            ' The alert appears only when at least one row was inserted.
            If NZInt(ExecSQLNonQuery(strSQLTestSend), 0) > 0 Then
                ClientScript.RegisterClientScriptBlock(Me.GetType, "mcp", "alert('Message Sent')", True)
            End If

        Catch ex As Exception
            ModuleLog("test send clicked " & ex.Message, modLogging.SeverityLvl.ErrorLogOnly)
        End Try

    End Sub

    ' btnSend_Click
    ' -----------------
    ' 1. Create a new message out of the contact.
    ' 2. Link up all targetted contacts to the message.
    Protected Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        ' Refuses to send while viewing a stored message, where CID and DCID differ.
        If NZInt(Me.ViewState("CID"), 0) <> NZInt(Me.ViewState("DCID"), 0) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "mcp", "alert('Invalid')", True)
            Exit Sub
        End If
        Dim strSenderAdd As String = ""

        'Delete if not using a KB URL
        If Not rbnKBURL.Checked And rtaEdit.FileID > -1 Then
            RichTextFileDeletion(rtaEdit)
        ElseIf EmailEmbed Then
            'access type = 2
            strURL = Replace(txtKBURL.Text, ("&extAcc=0"), ("&extAcc=2"), , , CompareMethod.Text)
        Else
            'access type = 1 - depracated
            strURL = Replace(txtKBURL.Text, ("&extAcc=0"), ("&extAcc=1"), , , CompareMethod.Text)
        End If

        If rbnExURL.Checked Then
            strURL = txtUrlMsg.Text
        End If

        strSenderAdd = Trim(txtReplyAdd.Text) & "|" & Trim(txtSenderName.Text)

        ' Zero targets stops the send before any contact is created.
        Dim intNewCount As Integer = RepopulateTargetCount()
        If intNewCount = 0 Then
            lblError.Text &= "There are 0 contacts.<br>"
            Exit Sub
        End If
        ' The count is stored negated, e.g. 25 targets are saved as -25, while the test send
        ' stores a positive count.
        intNewCount *= -1

        ' CID now holds the new contact's ID, which InsertContactInfo reads. Because it no longer
        ' equals DCID, a second click on this page is refused.
        Me.ViewState("CID") = draraVel.CreateContact2(NZStr(GetCurrentLoginID, ""),
                                                      Nothing,
                                                      Nothing,
                                                      Nothing,
                                                      Format(Now(), "d MMM yyyy HH:mm"),
                                                      strSenderAdd,
                                                      txtSubject.Text,
                                                      " ",
                                                      "Email",
                                                      strURL,
                                                      Nothing,
                                                      "O",
                                                      Nothing,
                                                      intNewCount,
                                                      Nothing,
                                                      NZStr(rtaEdit.InfoID, ""),
                                                      NZStr(rtaEdit.FileID, ""),
                                                      Nothing,
                                                      Nothing,
                                                      "P",
                                                      "Default",
                                                      "")
        InsertContactInfo()

    End Sub


    ' Insertcontactinfo
    ' ---------------
    Private Sub InsertContactInfo()
        Dim strSQL As String = ""
        Dim strSQLSelect As String = ""
        Dim strWhere As String = ""
        strWhere = GetGroupContactInfo()

        ' Lists each matching role: status 'F' when Email1 is empty, 'P' otherwise. Since GroupID
        ' is always positive here, strWhere is not empty.
        strSQLSelect = "SELECT " & Me.ViewState("CID") & " AS ContactID, vwCtcPRoles.RoleID,(CASE WHEN LEN(ISNULL(vwCtcPRoles.Email1,''))=0 Then 'F' ELSE 'P' END), vwCtcPRoles.Email1 FROM vwCtcPRoles"

        strSQLSelect &= IIf(Len(strWhere) > 0, " WHERE " & strWhere, "")

        ' The batch ends with SCOPE_IDENTITY, so a positive result means rows were inserted, and
        ' only then is the contact marked as sent.
        strSQL = "INSERT INTO tblCtcContactInfo (ContactID, RoleID, Status,ContactedVia) " & _
                 strSQLSelect & _
                 "; SELECT SCOPE_IDENTITY() as ContactInfoID;"

        If NZInt(ExecSQLScalar(strSQL)) > 0 Then

            'Change the contact to Sent
            Call UpdateContactViaCID2(CInt(Me.ViewState("CID")), "Email", lblError.Text)

            ClientScript.RegisterClientScriptBlock(Me.GetType, "mcp", "alert('Your request is being processed')", True)

        End If

    End Sub

    Private Function GetGroupContactInfo() As String
        Dim strGroupContactInfo As String = ""
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        ' True whenever GroupID is positive, which Page_Load guarantees, so the alert branch is
        ' not reached from btnSend_Click.
        If NZInt(GroupID, 0) > 0 Or
            Len(Trim(cblGroupRoleName.SelectedValue)) > 0 Then

            Dim strRoleGroup As String = ""

            'Add in WHERE clause if GroupID and RoleName are specified
            strSQL &= "vwCtcPRoles.RoleID IN " & _
                           "(SELECT DISTINCT RT.RoleID " & _
                             "FROM tblCtcGroupRoles GR " & _
                                  "LEFT JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName " & _
                                  "LEFT JOIN vwCtcPRoles PR ON RT.RoleID=PR.RoleID " & _
                            "WHERE "

            'add the selected roles for this group
            For I = 0 To cblGroupRoleName.Items.Count - 1
                If cblGroupRoleName.Items(I).Selected = True Then
                    ' Selecting "Chair" and "Member" gives "GR.RoleName=<Chair quoted> OR
                    ' GR.RoleName=<Member quoted>", which is wrapped in AND (...). With no
                    ' selection, every role of the group is included.
                    strRoleGroup &= IIf(Len(strRoleGroup) > 0, " OR GR.RoleName=", "GR.RoleName=") & SQLQuotes(cblGroupRoleName.Items(I).Value, DBType.DBStringN)
                End If
            Next
            strWhere = IIf(Len(strRoleGroup) > 0, " AND (" & strRoleGroup & ")", "")

            ' Closes the subquery that was opened with "RoleID IN (".
            strSQL = strSQL & "GR.GroupID = " & SQLQuotes(GroupID, DBType.DBNumeric) & strWhere & ")"

            strGroupContactInfo = strSQL

        Else
            ClientScript.RegisterClientScriptBlock(Me.GetType, "ErrorSearch", "<script>alert('Unable to retrieve contact for group and role');</script>")
        End If

        Return strGroupContactInfo

    End Function

    ''' <summary>
    ''' Uses the same role filter as GetGroupContactInfo, so the count matches the rows
    ''' InsertContactInfo will add. It is called during the Send click, so the confirmation text set
    ''' here is what the button shows on its next click.
    ''' </summary>
    Private Function RepopulateTargetCount() As Integer
        Dim strWhere As String = ""
        Dim strGetCount As String

        Dim strRoleGroup As String = ""
        For I = 0 To cblGroupRoleName.Items.Count - 1
            If cblGroupRoleName.Items(I).Selected = True Then
                strRoleGroup &= IIf(Len(strRoleGroup) > 0, " OR GR.RoleName=", "GR.RoleName=") & SQLQuotes(cblGroupRoleName.Items(I).Value, DBType.DBStringN)
            End If
        Next
        strWhere = IIf(Len(strRoleGroup) > 0, " AND (" & strRoleGroup & ")", "")

        ' Counts role IDs reached through the group's tag joins; NZInt of the scalar is returned,
        ' with 0 ending the send.
        strGetCount = "SELECT DISTINCT COUNT(RT.RoleID) " & _
                        "FROM tblCtcGroupRoles GR " & _
                             "LEFT JOIN tblCtcRoleTags RT ON GR.TagName=RT.TagName " & _
                             "LEFT JOIN vwCtcPRoles PR ON RT.RoleID=PR.RoleID " & _
                       "WHERE GR.GroupID=" & SQLQuotes(GroupID, DBType.DBNumeric) & strWhere
        RepopulateTargetCount = NZInt(ExecSQLScalar(strGetCount), 0)
        btnSend.ConfirmationMessage = "Please confirm that you want this message to be sent out to " & _
                                      CStr(RepopulateTargetCount) & " recepients." & _
                                      "\nClick ""cancel"" if this is a mistake."
    End Function

End Class

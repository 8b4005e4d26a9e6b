Partial Class Task_AddReminders
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(sender As Object, e As EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'the following script only needs to be executed once per page load (no AutoPostBack within this page)

        If Not IsPostBack Then
            lblErrMsg.Text = ""

            iddlMethod.ConnectionString = ConnStr : iddlMethod.DataTextField = "LookupKey" : iddlMethod.Populate(False, "", "")
            iddlRecipient.ConnectionString = ConnStr : iddlRecipient.DataValueField = "LookupKey" : iddlRecipient.Populate(False, "", "")
            ' Defaults to today plus StartHour hours, e.g. StartHour 9 gives 09:00; if that time
            ' has passed, submitting it unchanged is refused.
            dtRemindDate.SelectedDate = DateAdd(DateInterval.Hour, StartHour, Today)
        End If
    End Sub

    Private Sub btnAddRemind_Click(sender As Object, e As EventArgs) Handles btnAddRemind.Click
        Dim TCID As Integer = NZInt(Request.QueryString("TCID"), 0)
        Dim NewRID As Integer = -1
        Dim RecordDate As DateTime = Now
        ' RecordDate is read once, so a reminder set for a time earlier than this moment is
        ' refused.
        If Not dtRemindDate.SelectedDate.HasValue Then
            lblErrMsg.Text = "<LI>Sorry, please enter the reminder date"
        ElseIf dtRemindDate.SelectedDate < RecordDate Then
            lblErrMsg.Text = "<LI>Sorry, reminders cannot be in the past"
        ElseIf Len(Trim(txtReminderMsg.Text)) = 0 Then
            lblErrMsg.Text = "<LI>Sorry, please enter your reminder message"
        Else
            lblErrMsg.Text = ""
            NewRID = NewReminder(TCID, iddlMethod.SelectedValue, iddlRecipient.SelectedValue, CDate(dtRemindDate.SelectedDate), txtReminderMsg.Text, "DefaultEvent", lblErrMsg.Text)
            If Len(lblErrMsg.Text) > 0 Then Exit Sub
            ' The opener posts back only if it is still open, so a closed parent raises no script
            ' error; the pop-up closes either way.
            Call ClientScript.RegisterClientScriptBlock(Me.GetType(), "abc", "<script>if (window.opener && !window.opener.closed){ window.opener.__doPostBack('ReloadReminders','') }" & vbCrLf & "self.close();</script>")
        End If

    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        ' Cancel refreshes the opener only when it has an hRefresh field.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "abc", "<script>if (window.opener && !window.opener.closed){if (window.opener.document.getElementById('hRefresh') != null){window.opener.document.getElementById('hRefresh').value = 1;window.opener.document.forms[0].submit();}}" & vbCrLf & "self.close();</script>")
    End Sub

End Class

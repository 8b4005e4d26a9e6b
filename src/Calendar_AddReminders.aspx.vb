' Dialog for adding a reminder to the item given by the "TCID" query value, relative to the due
' time in hDate. First load fills the method, recipient and unit lists and sets the interval to 1.
' Add subtracts the interval times the unit from the due time and rejects times in the past. It
' then creates the reminder and, on success, makes the opener post back "ReloadReminders" and
' closes. Cancel makes the opener resubmit if the opener has an hRefresh field, then closes.
Imports IGWebAppSecure
Imports System.Web
Public Class Calendar_AddReminders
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
        ' Cleared on every request because other handlers append to it, so messages from earlier
        ' requests do not pile up.
        lblErrMsg.Text = ""
        If Not IsPostBack Then
            lblErrMsg.Text = ""
            txtTimeMeasure.Text = "1"
            iddlMethod.ConnectionString = ConnStr
            iddlMethod.Populate(False, "", "")
            iddlRecipient.ConnectionString = ConnStr
            iddlRecipient.Populate(False, "", "")
            iddUnits.ConnectionString = ConnStr
            iddUnits.Populate(False, "", "")
            ' The name found here is used only to choose between the message template and the
            ' error line.
            Dim strSQL As String = "SELECT DisplayName FROM tblCtcPersons " & _
                "WHERE LoginID = " & Main.GetCurrentLoginID
            Dim strName As String = NZStr(ExecSQLScalar(strSQL))
            If Len(strName) > 0 Then
                lblReminderMsg.Text = ":Subject: on :Date:"
            Else
                lblErrMsg.Text &= "<LI>Error retrieving the display name of current user"
            End If
        End If
    End Sub

    Private Sub txtTimeMeasure_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtTimeMeasure.TextChanged
        ' A cleared field then reads as 0 in btnAddRemind_Click and gives the "number > 0"
        ' message.
        If Not IsNumeric(txtTimeMeasure.Text) Then
            txtTimeMeasure.Text = ""
            lblErrMsg.Text &= "<LI>Error: Only numeric values are accepted in Timeframe"
        End If
    End Sub

    Private Sub btnAddRemind_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnAddRemind.Click
        Dim lCID As Integer = NZInt(Request.QueryString("TCID"), 0)
        ' An empty or unreadable hDate falls back to the current time.
        Dim dt As Date = NZDate(hDate.Value, Now)

        If NZInt(txtTimeMeasure.Text, 0) > 0 Then
            ' The unit's value is taken as minutes per unit. For example, 2 with a unit value of
            ' 60 gives 120 minutes, so the reminder comes two hours before the due time.
            Dim iNMins As Integer = NZInt(txtTimeMeasure.Text, 0) * iddUnits.SelectedValue
            dt = DateAdd(DateInterval.Minute, -iNMins, dt)
            ' For example, a due time one hour from now with a two-hour interval gives a past
            ' time, which is rejected.
            If dt > Now() Then
                ' The recipient is sent as value and minutes joined by "|", for example "3|120".
                ' The message keeps the ":Subject:" and ":Date:" placeholders in front of the
                ' user's text.
                Dim lRemID As Integer = CtcComms.NewReminder(lCID, iddlMethod.SelectedValue, iddlRecipient.SelectedValue & "|" & iNMins, dt, ":Subject: on :Date: <br>" & txtReminderMsg.Text, "DefaultEvent", lblErrMsg.Text)
                ' Only a positive ID counts as success; otherwise the dialog stays open showing
                ' lblErrMsg.
                If lRemID > 0 Then
                    ClientScript.RegisterClientScriptBlock(Me.GetType, "abc", "<script>if (window.opener && !window.opener.closed){ window.opener.__doPostBack('ReloadReminders','') }" & vbCrLf &
                                       "self.close();</script>")
                End If
            Else
                lblErrMsg.Text = "<LI>Sorry, reminders cannot be in the past"
            End If
        Else
            lblErrMsg.Text = "<LI>Please enter a number > 0 in the interval box"
        End If
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Unlike Add, this does not make a named postback. It sets hRefresh to 1 and submits the
        ' opener's first form.
        ClientScript.RegisterClientScriptBlock(Me.GetType, "abc", "<script>if (window.opener && !window.opener.closed){if (window.opener.document.getElementById('hRefresh') != null){window.opener.document.getElementById('hRefresh').value = 1;window.opener.document.forms[0].submit();}}" & vbCrLf &
                                           "self.close();</script>")
    End Sub
End Class

Imports System.IO
Imports D = System.Drawing
Imports GD = System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Math
Imports System.Web
Imports System.Web.Mail.SmtpMail
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EmailMessaging
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the hidden TestOnly field on every request, because page fields do not keep their
    ''' values between requests. In the shown code it only decides the text of the status label.
    ''' </summary>
    Dim Testing As Boolean = False

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Testing is on only when TestOnly resolves to 1; any other value turns it off.
        Testing = (NZInt(Me.TestOnly.Value, 0) = 1)
        If Testing Then
            Me.lblStatus.Text = "(Testing)"
        Else
            Me.lblStatus.Text = ""
        End If
        ' Raises the request time limit to one hour (3600 seconds). Every SQL call on this page
        ' passes 240, and a single RecalcData run chains more than ten such calls.
        Me.Server.ScriptTimeout = 3600

        ' Binding and the initial template choice happen on first load only. The TemplateID query
        ' value is applied only if it matches an existing list item, since setting SelectedValue
        ' to a value that is not in the list throws.
        If Not Me.Page.IsPostBack Then
            ' The data source needs its connection string before DataBind can run its query.
            Me.dsTemplates.ConnectionString = ConnStr
            Me.ddlTemplate.DataBind()
            If Me.ddlTemplate.Items.FindByValue(Me.Request.QueryString("TemplateID")) IsNot Nothing Then
                Me.ddlTemplate.SelectedValue = Me.Request.QueryString("TemplateID")
            End If

            Me.RefreshData(True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the flag to a grid mode: True rebuilds the paging and counts (RegenPaging), False
    ''' redraws only the grid (RegenGridOnly). Every caller in this page passes True.
    ''' </summary>
    Private Sub RefreshData(ByVal RefreshPagingNCounts As Boolean)
        If RefreshPagingNCounts Then
            Call LoadData(DGPaging.Paging.RegenPaging)
        Else
            Call LoadData(DGPaging.Paging.RegenGridOnly)
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds tblCtc_MiscEmail from scratch in these steps: validate and save the criteria, empty
    ''' the table, run the template's SelectSQL, stamp CreatedBy, fill in contact details, drop
    ''' empty emails, apply the exclusion codes, excluded emails and duplicate removal, then fill in
    ''' the personal fields and printed names. Returns False with the reason in lblStatus when the
    ''' criteria are invalid or nothing was selected.
    ''' </summary>
    Private Function RecalcData() As Boolean
        ' SaveCriteria also rewrites the date boxes through CheckDateVal, so the values
        ' substituted below are the checked ones. An invalid criterion stops here, before the
        ' table is emptied.
        If Not SaveCriteria() Then Return False

        Dim rows As Integer
        Dim strSQL As String = ""
        Dim strRecalcSQL As String = ""
        ' Later statements update and delete without a filter on the source, so any rows left from
        ' an earlier run would be mixed into this result.
        ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail", 240, False, "")

        ' Each template stores its own SelectSQL containing tokens such as {{Date1}}. Each token
        ' is replaced by the matching control's value, quoted by SQLQuotes for its type. Tokens
        ' are substituted whether or not their control is visible.
        strRecalcSQL = NZStr(ExecSQLScalar("SELECT SelectSQL FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(Me.ddlTemplate.SelectedValue, 0), 240, False, ""), "")
        ' InStr only skips the Replace when the token is absent; Replace swaps every occurrence.
        ' For example, a SelectSQL with {{Date1}} in two places gets Date1's quoted value in both
        ' places.
        If InStr(strRecalcSQL, "{{Date1}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Date1}}", SQLQuotes(Me.Criteria_Date1.Text, DBType.DBDate))
        If InStr(strRecalcSQL, "{{Date2}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Date2}}", SQLQuotes(Me.Criteria_Date2.Text, DBType.DBDate))
        If InStr(strRecalcSQL, "{{Num1}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Num1}}", SQLQuotes(Me.Criteria_Num1.Text, DBType.DBNumeric))
        If InStr(strRecalcSQL, "{{Num2}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Num2}}", SQLQuotes(Me.Criteria_Num2.Text, DBType.DBNumeric))
        If InStr(strRecalcSQL, "{{DropDown1}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{DropDown1}}", SQLQuotes(Me.Criteria_DropDown1.SelectedValue, DBType.DBStringN))
        If InStr(strRecalcSQL, "{{DropDown2}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{DropDown2}}", SQLQuotes(Me.Criteria_DropDown2.SelectedValue, DBType.DBStringN))
        If InStr(strRecalcSQL, "{{Text1}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Text1}}", SQLQuotes(Me.Criteria_Text1.Text, DBType.DBStringN))
        If InStr(strRecalcSQL, "{{Text2}}") > 0 Then strRecalcSQL = Replace(strRecalcSQL, "{{Text2}}", SQLQuotes(Me.Criteria_Text2.Text, DBType.DBStringN))

        ModuleLog("EmailMessaging RecalcData() SelectSQL:" & strRecalcSQL, SeverityLvl.DebugInfo, False, False)
        ExecSQLNonQuery(strRecalcSQL, 240, False, "")

        ' This UPDATE has no WHERE clause, so its affected-row count equals the number of rows the
        ' SelectSQL left in the table. The zero test below relies on that count.
        Dim strCreatedBy As String = "UPDATE tblCtc_MiscEmail SET CreatedBy=" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0)
        ModuleLog("EmailMessaging RecalcData() CreatedBy:" & strCreatedBy, SeverityLvl.DebugInfo, False, False)
        rows = ExecSQLNonQuery(strCreatedBy, 240, False, "")
        ModuleLog("Rows affected: " & rows, SeverityLvl.DebugInfo, False, False)

        ' With zero rows, returning False stops btnRecalc_Click from refreshing the grid, so this
        ' warning stays visible.
        If rows = 0 Then
            Me.lblStatus.Text = "Warning - criteria did not result in any records! Please check (ensure all parameters are filled) and inform your administrator if there are any issues."
            Return False
        End If

        ' M.ID is matched against P.DefaultRoleID, so IDs in the working table are role IDs. Rows
        ' with no matching person and role are not updated and keep whatever SelectSQL wrote.
        ' ISNULL turns missing values into empty strings, which the empty-email delete below
        ' depends on.
        Dim Sql As String = "UPDATE M SET Salutation=P.Title, Surname=ISNULL(P.LastName,''), FullName=ISNULL(P.DisplayName,''), COMPANY=ISNULL(P.OrganisationName,''), EMAIL=ISNULL(R.Email1,''), GENDER=ISNULL(P.Sex,'') FROM tblCtc_MiscEmail AS M INNER JOIN tblCtcPersons AS P ON M.ID=P.DefaultRoleID INNER JOIN tblCtcRoles AS R ON P.DefaultRoleID = R.RoleID"
        ModuleLog("EmailMessaging RecalcData() Update names A:" & Sql, SeverityLvl.DebugInfo, False, False)
        ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        ' LEN of NULL is NULL, so a row whose EMAIL is still NULL does not satisfy this condition
        ' and stays.
        Sql = "DELETE FROM tblCtc_MiscEmail WHERE LEN(EMAIL)=0"
        ModuleLog("EmailMessaging RecalcData() Del Empty Emails:" & Sql, SeverityLvl.DebugInfo, False, False)
        ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        ' CP_EXCL_ALL receives each person's ExclusionList. The exclusion-code filter below
        ' searches this column.
        Sql = "UPDATE tblCtc_MiscEmail SET CP_EXCL_ALL=ISNULL(P.ExclusionList,'') FROM tblCtc_MiscEmail INNER JOIN tblCtcPersons AS P ON tblCtc_MiscEmail.ID = P.DefaultRoleID"
        ModuleLog("EmailMessaging RecalcData() CP_EXCL_ALL:" & Sql, SeverityLvl.DebugInfo, False, False)
        ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)

        ' Runs only when the template shows the box and it holds more than blanks.
        If Len(Trim(Me.Criteria_ExclCode.Text)) > 0 And Me.Criteria_ExclCode.Visible Then
            ' For example, "A, B,,C" splits into "A", " B", "" and "C". The empty piece is skipped
            ' and the others are trimmed, giving three LIKE '%A%', '%B%', '%C%' tests joined by
            ' OR. Matching is by substring, so code A also removes a list that contains AB.
            Dim arrCode() As String = Split(Me.Criteria_ExclCode.Text, ",")
            Dim strCodeMatch As String = ""
            For i As Integer = 0 To UBound(arrCode)
                If Len(Trim(arrCode(i))) > 0 Then strCodeMatch = strCodeMatch & IIf(Len(strCodeMatch) > 0, " OR ", "") & "CP_EXCL_ALL LIKE " & SQLQuotes("%" & Trim(arrCode(i)) & "%", DBType.DBStringN)
            Next
            ' If every piece was blank (for example, text of just ","), the condition falls back
            ' to 1=0, so nothing is deleted instead of building an empty WHERE.
            Sql = "DELETE FROM tblCtc_MiscEmail WHERE (" & IIf(Len(strCodeMatch) > 0, strCodeMatch, "1=0") & ")"
            ModuleLog("EmailMessaging RecalcData() Remove exclusion codes:" & Sql, SeverityLvl.DebugInfo, False, False)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        End If

        ' Uses the same pattern as the codes, applied to EMAIL. A fragment such as a domain name
        ' removes every address containing it.
        If Len(Trim(Me.Criteria_ExclEmail.Text)) > 0 And Me.Criteria_ExclEmail.Visible Then
            Dim arrEmail() As String = Split(Me.Criteria_ExclEmail.Text, ",")
            Dim strEmailMatch As String = ""
            For i As Integer = 0 To UBound(arrEmail)
                If Len(Trim(arrEmail(i))) > 0 Then strEmailMatch = strEmailMatch & IIf(Len(strEmailMatch) > 0, " OR ", "") & "EMAIL LIKE " & SQLQuotes("%" & Trim(arrEmail(i)) & "%", DBType.DBStringN)
            Next
            Sql = "DELETE FROM tblCtc_MiscEmail WHERE (" & IIf(Len(strEmailMatch) > 0, strEmailMatch, "1=0") & ")"
            ModuleLog("EmailMessaging RecalcData() Remove email domains:" & Sql, SeverityLvl.DebugInfo, False, False)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        End If

        ' For each EMAIL that occurs more than once, only the row with the highest ID is kept. For
        ' example, IDs 5, 9 and 12 sharing one address lose 5 and 9. This runs after the
        ' exclusions, so rows that were already removed take no part.
        If Me.Criteria_RemoveDuplicates.Visible And Me.Criteria_RemoveDuplicates.Checked Then
            Sql = "DELETE tblCtc_MiscEmail FROM tblCtc_MiscEmail INNER JOIN (SELECT MAX(ID) AS MaxID, EMAIL FROM tblCtc_MiscEmail WHERE LEN(EMAIL)>0 GROUP BY EMAIL HAVING COUNT(ID)>1) Res ON tblCtc_MiscEmail.EMAIL=Res.EMAIL AND tblCtc_MiscEmail.ID<>Res.MaxID"
            ModuleLog("EmailMessaging RecalcData() Remove duplicate emails:" & Sql, SeverityLvl.DebugInfo, False, False)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        End If

        ' Personal fields are filled only after all deletions, so they are computed just for the
        ' rows that will be shown and exported.
        Sql = "UPDATE tblCtc_MiscEmail SET PI_RACE=ISNULL(P.Race,''), PI_RELIGION=ISNULL(P.Religion,''), PI_LANG_PREF=ISNULL(P.Language,'') FROM tblCtc_MiscEmail INNER JOIN tblCtcPersons AS P ON tblCtc_MiscEmail.ID = P.DefaultRoleID"
        ModuleLog("EmailMessaging RecalcData() PI_RACE, PI_RELIGION, PI_LANG_PREF:" & Sql, SeverityLvl.DebugInfo, False, False)
        ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)
        ' Without a WHERE clause, the function runs once per remaining row with that row's ID.
        Sql = "UPDATE tblCtc_MiscEmail SET PrintedName=dbo._fnCtc_GetPrintedName(ID) FROM tblCtc_MiscEmail"
        ModuleLog("EmailMessaging RecalcData() Update printed name:" & Sql, SeverityLvl.DebugInfo, False, False)
        ModuleLog("Rows affected: " & ExecSQLNonQuery(Sql, 240, False, ""), SeverityLvl.DebugInfo, False, False)

        Me.lblStatus.Text = "EmailMessaging info recalculated!"

        Return True
    End Function

    ''' <summary>
    ''' Checks the visible criteria in order and stops at the first failure, setting lblStatus and
    ''' returning False. If all pass, it writes the current values back to the template row. Hidden
    ''' controls are neither checked nor kept: they are stored as NULL. LoadData later reads NULL as
    ''' "hide" for the exclusion boxes and the duplicate checkbox.
    ''' </summary>
    Private Function SaveCriteria() As Boolean
        ' The CheckDateVal result is written back into the box, and the checks below treat an
        ' empty result as invalid. A blank date box therefore fails too.
        If Me.Criteria_Date1.Visible Then Me.Criteria_Date1.Text = CheckDateVal(Me.Criteria_Date1.Text)
        If Me.Criteria_Date2.Visible Then Me.Criteria_Date2.Text = CheckDateVal(Me.Criteria_Date2.Text)

        If Me.Criteria_Date1.Visible And Len(Me.Criteria_Date1.Text) = 0 Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Date1.Text & ") contains an invalid date-please check and try again!"
            Return False
        End If

        If Me.Criteria_Date2.Visible And Len(Me.Criteria_Date2.Text) = 0 Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Date2.Text & ") contains an invalid date-please check and try again!"
            Return False
        End If

        ' IsNumeric is False for blank text, so an emptied number box fails here.
        If Me.Criteria_Num1.Visible And Not IsNumeric(Me.Criteria_Num1.Text) Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Num1.Text & ") contains an invalid number-please check and try again!"
            Return False
        End If

        If Me.Criteria_Num2.Visible And Not IsNumeric(Me.Criteria_Num2.Text) Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Num2.Text & ") contains an invalid number-please check and try again!"
            Return False
        End If

        ' No Trim is applied, so text made only of spaces passes this check.
        If Me.Criteria_Text1.Visible And Len(Me.Criteria_Text1.Text) <= 0 Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Text1.Text & ") should not be left blank-please check and try again!"
            Return False
        End If

        If Me.Criteria_Text2.Visible And Len(Me.Criteria_Text2.Text) <= 0 Then
            Me.lblStatus.Text = "Field (" & Me.CriteriaLbl_Text2.Text & ") should not be left blank-please check and try again!"
            Return False
        End If

        ' PopulateDropDown always adds an empty first item, so leaving that item selected fails
        ' here.
        If Me.Criteria_DropDown1.Visible And Len(Me.Criteria_DropDown1.SelectedValue) <= 0 Then
            Me.lblStatus.Text = "Please select a value for Field (" & Me.CriteriaLbl_DropDown1.Text & ")-please check and try again!"
            Return False
        End If

        If Me.Criteria_DropDown2.Visible And Len(Me.Criteria_DropDown2.SelectedValue) <= 0 Then
            Me.lblStatus.Text = "Please select a value for Field (" & Me.CriteriaLbl_DropDown2.Text & ")-please check and try again!"
            Return False
        End If

        Dim strSQL As String = ""

        ' <br /> is turned back into CRLF, reversing LoadData's display conversion. Each criterion
        ' is saved when visible and set to NULL otherwise, and the duplicate flag is stored as 1
        ' or 0. The current login and server time are stamped as the modifier.
        strSQL = "UPDATE tblCtc_MiscEmailTemplates SET Description=" & SQLQuotes(Replace(Me.Description.Text, "<br />", vbCrLf), DBType.DBStringN) & IIf(Me.Criteria_Date1.Visible, ",Criteria_Date1=" & SQLQuotes(Me.Criteria_Date1.Text, DBType.DBDate), ",Criteria_Date1=NULL") & IIf(Me.Criteria_Date2.Visible, ",Criteria_Date2=" & SQLQuotes(Me.Criteria_Date2.Text, DBType.DBDate), ",Criteria_Date2=NULL") & IIf(Me.Criteria_Num1.Visible, ",Criteria_Num1=" & SQLQuotes(Me.Criteria_Num1.Text, DBType.DBNumeric), ",Criteria_Num1=NULL") & IIf(Me.Criteria_Num2.Visible, ",Criteria_Num2=" & SQLQuotes(Me.Criteria_Num2.Text, DBType.DBNumeric), ",Criteria_Num2=NULL") & IIf(Me.Criteria_DropDown1.Visible, ",Criteria_DropDown1=" & SQLQuotes(Me.Criteria_DropDown1.SelectedValue, DBType.DBStringN), ",Criteria_DropDown1=NULL") & IIf(Me.Criteria_DropDown2.Visible, ",Criteria_DropDown2=" & SQLQuotes(Me.Criteria_DropDown2.SelectedValue, DBType.DBStringN), ",Criteria_DropDown2=NULL") & IIf(Me.Criteria_Text1.Visible, ",Criteria_Text1=" & SQLQuotes(Me.Criteria_Text1.Text, DBType.DBStringN), ",Criteria_Text1=NULL") & IIf(Me.Criteria_Text2.Visible, ",Criteria_Text2=" & SQLQuotes(Me.Criteria_Text2.Text, DBType.DBStringN), ",Criteria_Text2=NULL") & IIf(Me.Criteria_ExclCode.Visible, ",Criteria_ExclCode=" & SQLQuotes(Me.Criteria_ExclCode.Text, DBType.DBStringN), ",Criteria_ExclCode=NULL") & IIf(Me.Criteria_ExclEmail.Visible, ",Criteria_ExclEmail=" & SQLQuotes(Me.Criteria_ExclEmail.Text, DBType.DBStringN), ",Criteria_ExclEmail=NULL") & IIf(Me.Criteria_RemoveDuplicates.Visible, ",Criteria_RemoveDuplicates=" & IIf(Me.Criteria_RemoveDuplicates.Checked, "1", "0"), ",Criteria_RemoveDuplicates=NULL") & ",ModifiedBy=" & NZInt(IGWebAppSecure.Main.GetCurrentLoginID(), 0) & ",ModifiedDate=GETDATE() FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(Me.ddlTemplate.SelectedValue, 0)
        ' The affected count is not checked; once validation has passed, the method reports
        ' success.
        Call ExecSQLNonQuery(strSQL, 240, False, "")

        Return True
    End Function

    ''' <summary>
    ''' Clears the list, adds an empty first item, then adds one item per row of the query. With two
    ''' or more columns, column 1 is the text and column 0 the value; with one column, the same
    ''' string is both. On Error Resume Next skips any failing statement, for example a failing
    ''' query or a SelectedValue that is not in the list, leaving the empty item selected.
    ''' </summary>
    Private Sub PopulateDropDown(ByRef DD As System.Web.UI.WebControls.DropDownList, ByVal SQL As String, ByVal SelectedValue As String)
        On Error Resume Next

        DD.Items.Clear()
        DD.Items.Add("")

        If Len(SQL) > 0 Then
            Dim dt As DataTable = Nothing
            Dim dr As DataRow
            ' Items are added only when ExecSQLDR reports more than zero rows; an empty SQL string
            ' leaves just the empty item.
            If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then ' Rows have been found.
                For Each dr In dt.Rows
                    If dt.Columns.Count > 1 Then
                        DD.Items.Add(New ListItem(NZStr(dr(1), ""), NZStr(dr(0), "")))
                    Else
                        DD.Items.Add(NZStr(dr(0), ""))
                    End If
                Next
                dt.Dispose()
            End If
        End If

        DD.SelectedValue = SelectedValue
    End Sub

    ''' <summary>
    ''' Refreshes the whole page state from the database. It first blocks the page while a queued
    ''' send is still pending, then requires a template, shows that template's send history, loads
    ''' the template's labels and stored criteria into the controls, and binds the grid through
    ''' DGPaging in the requested mode. Every paging handler calls this method, so criteria typed
    ''' but not yet saved are replaced by the stored values on each page move.
    ''' </summary>
    Private Sub LoadData(Optional ByVal PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        ' Check send status
        Dim strSQL As String = "DECLARE @ContactID AS integer; SELECT TOP 1 @ContactID=ContactID FROM tblCtc_MiscEmailSend ORDER BY MiscSendID DESC; SELECT TOP 1 C.Subject, COUNT(*) AS TotalSend, SUM(CASE WHEN CI.[Status]='P' THEN 1 ELSE 0 END) AS TotalPending FROM tblCtcContactInfo CI INNER JOIN tblCtcContact C ON C.ContactID=CI.ContactID WHERE CI.ContactID=@ContactID GROUP BY C.Subject, CI.ContactID;"
        Dim dt As DataTable = Nothing
        ' The batch takes the ContactID from the newest tblCtc_MiscEmailSend row (highest
        ' MiscSendID), then counts that contact's info rows in total and those with Status 'P'.
        ' The check does not depend on the selected template, so one pending send hides the panel
        ' for every template.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            If NZInt(dt.Rows(0)("TotalPending"), 0) > 0 Then
                Me.lblStatus.Text = "Currently sending " & dt.Rows(0)("Subject") & " (Pending:" & NZInt(dt.Rows(0)("TotalPending"), 0) & ", Total:" & NZInt(dt.Rows(0)("TotalSend"), 0) & ")"
                Me.PnlAll.Visible = False
                Exit Sub
            End If
        End If

        Me.PnlAll.Visible = True

        ' A selection that NZInt resolves to 0 counts as no template; the criteria and grid stay
        ' hidden.
        If NZInt(Me.ddlTemplate.SelectedValue, 0) = 0 Then
            Me.pnlItems.Visible = False
            Me.lblStatus.Text = "Please select a template before proceeding!"
            Me.lblSendStatus.Text = ""
            Exit Sub
        End If

        ' Check send status
        strSQL = "SELECT TOP 1 MS.EmailTemplateID, CI.ContactID, MS.CreatedDate, COUNT(*) AS TotalSend FROM tblCtc_MiscEmailSend MS INNER JOIN tblCtcContactInfo CI ON MS.ContactID=CI.ContactID WHERE MS.EmailTemplateID=" & NZInt(Me.ddlTemplate.SelectedValue, 0) & " GROUP BY MS.EmailTemplateID, CI.ContactID, MS.CreatedDate ORDER BY MS.CreatedDate DESC;"
        dt = Nothing
        Dim dr As DataRow
        ' Only the newest send for this template (by CreatedDate) is reported, with its recipient
        ' count. The date uses the "d MMM yy" format.
        If ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
            Me.lblSendStatus.Text = "(Started send on " & Format(dt.Rows(0)("CreatedDate"), "d MMM yy") & "; Total:" & NZInt(dt.Rows(0)("TotalSend"), 0) & ")"
        Else
            Me.lblSendStatus.Text = "Template has not been sent before."
        End If

        ' Shown when the query string carries Msg=Success; it replaces the generic status text.
        If Me.Request.QueryString("Msg") = "Success" Then
            Me.lblStatus.Text = "Successfully queued message to send. You can return to this page and select the Template to view the current sending status of this message."
        End If

        Me.pnlItems.Visible = True

        Dim iCnt As Integer
        dt = Nothing
        ' The label columns decide which criteria appear; the Criteria_ columns hold the values
        ' saved by SaveCriteria.
        strSQL = "SELECT Description,CriteriaLbl_Date1,CriteriaLbl_Date2,CriteriaLbl_Num1,CriteriaLbl_Num2,CriteriaLbl_DropDown1,CriteriaLbl_DropDown2,CriteriaLbl_DropDownSQL1,CriteriaLbl_DropDownSQL2,CriteriaLbl_Text1,CriteriaLbl_Text2,Criteria_Date1,Criteria_Date2,Criteria_Num1,Criteria_Num2,Criteria_DropDown1,Criteria_DropDown2,Criteria_Text1,Criteria_Text2,Criteria_ExclCode,Criteria_ExclEmail,Criteria_RemoveDuplicates FROM tblCtc_MiscEmailTemplates WHERE EmailTemplateID=" & NZInt(ddlTemplate.SelectedValue, 0)
        iCnt = ExecSQLDR(strSQL, dt, 240, False, "")
        If iCnt = 0 Then
            Me.lblStatus.Text = "Invalid TemplateID selected!"
            Exit Sub
        End If
        dr = dt.Rows(0)

        ' Stored line breaks are shown as <br />; SaveCriteria converts them back before saving.
        Me.Description.Text = Replace(dr("Description"), vbCrLf, "<br />")

        Me.CriteriaLbl_Date1.Text = dr("CriteriaLbl_Date1")
        ' A non-empty label shows the label, its format hint and the box together. The stored date
        ' is shown only when the box is visible and the column is not NULL; otherwise the box is
        ' blank, which SaveCriteria rejects if the box is visible.
        Me.CriteriaLbl_Date1.Visible = Len(Me.CriteriaLbl_Date1.Text) > 0
        Me.CriteriaLbl_DateF1.Visible = Me.CriteriaLbl_Date1.Visible
        Me.Criteria_Date1.Visible = Me.CriteriaLbl_Date1.Visible
        If Me.Criteria_Date1.Visible And Not IsDBNull(dr("Criteria_Date1")) Then
            Me.Criteria_Date1.Text = GetDateStr(CDate(dr("Criteria_Date1")))
        Else
            Me.Criteria_Date1.Text = ""
        End If
        Me.CriteriaLbl_Date2.Text = dr("CriteriaLbl_Date2")
        Me.CriteriaLbl_Date2.Visible = Len(Me.CriteriaLbl_Date2.Text) > 0
        Me.CriteriaLbl_DateF2.Visible = Me.CriteriaLbl_Date2.Visible
        Me.Criteria_Date2.Visible = Me.CriteriaLbl_Date2.Visible
        If Me.Criteria_Date2.Visible And Not IsDBNull(dr("Criteria_Date2")) Then
            Me.Criteria_Date2.Text = GetDateStr(CDate(dr("Criteria_Date2")))
        Else
            Me.Criteria_Date2.Text = ""
        End If

        Me.CriteriaLbl_Num1.Text = dr("CriteriaLbl_Num1")
        Me.CriteriaLbl_Num1.Visible = Len(Me.CriteriaLbl_Num1.Text) > 0
        Me.Criteria_Num1.Visible = Me.CriteriaLbl_Num1.Visible
        If Me.Criteria_Num1.Visible And Not IsDBNull(dr("Criteria_Num1")) Then
            Me.Criteria_Num1.Text = dr("Criteria_Num1")
        Else
            ' A missing or hidden number defaults to 0, which passes the IsNumeric check in
            ' SaveCriteria.
            Me.Criteria_Num1.Text = 0
        End If
        Me.CriteriaLbl_Num2.Text = dr("CriteriaLbl_Num2")
        Me.CriteriaLbl_Num2.Visible = Len(Me.CriteriaLbl_Num2.Text) > 0
        Me.Criteria_Num2.Visible = Me.CriteriaLbl_Num2.Visible
        If Me.Criteria_Num2.Visible And Not IsDBNull(dr("Criteria_Num2")) Then
            Me.Criteria_Num2.Text = dr("Criteria_Num2")
        Else
            Me.Criteria_Num2.Text = 0
        End If
        Me.CriteriaLbl_DropDown1.Text = dr("CriteriaLbl_DropDown1")
        Me.CriteriaLbl_DropDown1.Visible = Len(Me.CriteriaLbl_DropDown1.Text) > 0
        Me.Criteria_DropDown1.Visible = Me.CriteriaLbl_DropDown1.Visible
        ' The options come from the template's own CriteriaLbl_DropDownSQL1 query, and the saved
        ' choice is preselected. A saved value that is no longer offered leaves the empty item
        ' selected.
        If Me.Criteria_DropDown1.Visible Then Me.PopulateDropDown(Me.Criteria_DropDown1, NZStr(dr("CriteriaLbl_DropDownSQL1"), ""), NZStr(dr("Criteria_DropDown1"), ""))
        Me.CriteriaLbl_DropDown2.Text = dr("CriteriaLbl_DropDown2")
        Me.CriteriaLbl_DropDown2.Visible = Len(Me.CriteriaLbl_DropDown2.Text) > 0
        Me.Criteria_DropDown2.Visible = Me.CriteriaLbl_DropDown2.Visible
        If Me.Criteria_DropDown2.Visible Then Me.PopulateDropDown(Me.Criteria_DropDown2, NZStr(dr("CriteriaLbl_DropDownSQL2"), ""), NZStr(dr("Criteria_DropDown2"), ""))

        Me.CriteriaLbl_Text1.Text = dr("CriteriaLbl_Text1")
        Me.CriteriaLbl_Text1.Visible = Len(Me.CriteriaLbl_Text1.Text) > 0
        Me.Criteria_Text1.Visible = Me.CriteriaLbl_Text1.Visible
        Me.Criteria_Text1.Text = IIf(Me.Criteria_Text1.Visible And Not IsDBNull(dr("Criteria_Text1")), NZStr(dr("Criteria_Text1"), ""), "")
        Me.CriteriaLbl_Text2.Text = dr("CriteriaLbl_Text2")
        Me.CriteriaLbl_Text2.Visible = Len(Me.CriteriaLbl_Text2.Text) > 0
        Me.Criteria_Text2.Visible = Me.CriteriaLbl_Text2.Visible
        Me.Criteria_Text2.Text = IIf(Me.Criteria_Text2.Visible And Not IsDBNull(dr("Criteria_Text2")), NZStr(dr("Criteria_Text2"), ""), "")

        ' These boxes and the duplicate checkbox have no label text; their visibility comes from
        ' whether the stored value is non-NULL. SaveCriteria stores NULL for hidden ones, so they
        ' stay hidden, while an empty string keeps them shown.
        Me.CriteriaLbl_ExclCode.Visible = Not IsDBNull(dr("Criteria_ExclCode"))
        Me.Criteria_ExclCode.Visible = Me.CriteriaLbl_ExclCode.Visible
        If Me.Criteria_ExclCode.Visible Then
            Me.Criteria_ExclCode.Text = NZStr(dr("Criteria_ExclCode"), "")
        Else
            Me.Criteria_ExclCode.Text = ""
        End If

        Me.CriteriaLbl_ExclEmail.Visible = Not IsDBNull(dr("Criteria_ExclEmail"))
        Me.Criteria_ExclEmail.Visible = Me.CriteriaLbl_ExclEmail.Visible
        If Me.Criteria_ExclEmail.Visible Then
            Me.Criteria_ExclEmail.Text = NZStr(dr("Criteria_ExclEmail"), "")
        Else
            Me.Criteria_ExclEmail.Text = ""
        End If

        Me.Criteria_RemoveDuplicates.Visible = Not IsDBNull(dr("Criteria_RemoveDuplicates"))
        If Me.Criteria_RemoveDuplicates.Visible Then
            ' Any non-zero stored value checks the box. When the box is hidden, Checked is left as
            ' it was.
            Me.Criteria_RemoveDuplicates.Checked = Not (NZInt(dr("Criteria_RemoveDuplicates"), 0) = 0)
        End If

        ' The grid reads vwCtc_MiscEmail with the same columns as the export, keyed and ordered by
        ' ID. A new connection is built on each call. PagingOpt chooses between rebuilding the
        ' page list and moving between pages.
        Dim dgp As DGPaging = New DGPaging(Me.dgGrid, Me.pnlPaging, Me.lblNoRecords, New System.Data.SqlClient.SqlConnection(ConnStr))
        dgp.strFields = "ID, FullName, Salutation, Surname, PrintedName, COMPANY, EMAIL, GENDER, PI_RACE, PI_RELIGION, PI_LANG_PREF, CP_EXCL_ALL"
        dgp.strFrom = "vwCtc_MiscEmail"
        dgp.strKeyField = "ID"
        dgp.strOrderBy = "ID"
        dgp.GenGrid(PagingOpt, False)

        ' cmbPage's item count is read after GenGrid has run. One item means a single page, so the
        ' paging panel is hidden while the grid stays shown; zero items hides both.
        Me.pnlPaging.Visible = (Me.cmbPage.Items.Count > 1)
        Me.pnGrid.Visible = (Me.cmbPage.Items.Count > 0)
        Me.dgGrid.Visible = Me.pnGrid.Visible
    End Sub

    ''' <summary>
    ''' Each paging button reloads everything through LoadData with its own mode. Picking a page
    ''' from cmbPage uses RegenGridOnly, so the page list is kept.
    ''' </summary>
    Private Sub FirstPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FirstPage.Click
        Call LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles PrevPage.Click
        Call LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NextPage.Click
        Call LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LastPage.Click
        Call LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbPage.SelectedIndexChanged
        Call LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' The grid and counts are rebuilt only when the recalculation succeeded; otherwise the message
    ''' set by RecalcData or SaveCriteria stays.
    ''' </summary>
    Protected Sub btnRecalc_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnRecalc.Click
        If RecalcData() Then Call RefreshData(True)
    End Sub

    ''' <summary>
    ''' Reads the whole view rather than the grid's current page, so every row is exported. When the
    ''' view is empty, nothing is sent and no message is set.
    ''' </summary>
    Protected Sub btnExportAll_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExportAll.Click
        Dim Dt As DataTable = Nothing
        Dim Sql As String = "SELECT ID,FullName,Salutation,Surname,PrintedName,COMPANY,EMAIL,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL FROM vwCtc_MiscEmail"
        ModuleLog("EmailMessaging btnExportAll_Click():" & Sql, SeverityLvl.DebugInfo, False, False)
        If ExecSQLDR(Sql, Dt, 240, False, "") > 0 Then
            Me.lblStatus.Text = "Exported all records successfully!"

            SendCSV(Dt, "EmailMessagingExport.csv", True)
        End If
    End Sub

    Protected Sub lbnRefresh_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnRefresh.Click
        Call RefreshData(True)
    End Sub

    Protected Sub btnNext_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnNext.Click
        ' The criteria must pass validation and are saved before the redirect, so the next step
        ' receives the template with its stored criteria.
        If SaveCriteria() Then Response.Redirect("EmailMessaging2.aspx?TemplateID=" & NZInt(Me.ddlTemplate.SelectedValue, 0))
    End Sub

    Protected Sub ddlTemplate_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles ddlTemplate.SelectedIndexChanged
        Call RefreshData(True)
    End Sub

    ''' <summary>
    ''' Saves the uploaded list, imports it into tblCtc_MiscEmail_Excludes under a new ImportID,
    ''' then deletes matching rows from the working table by ID and by EMAIL. A short ID|EMAIL
    ''' layout is tried first, then the full column layout that btnExportAll produces, so an edited
    ''' export can be uploaded directly.
    ''' </summary>
    Protected Sub btnExclude_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnExclude.Click
        If FU.PostedFile IsNot Nothing Then
            Dim strExt = System.IO.Path.GetExtension(FU.PostedFile.FileName)
            ' The 14-digit yyyyMMddHHmmss stamp keeps file names distinct per second, and the
            ' uploaded file's extension is kept.
            Dim strSave As String = ImptPath & "\ExcludeEmailList_" & Format(Now(), "yyyyMMddHHmmss") & strExt
            Try
                FU.PostedFile.SaveAs(strSave)
            Catch ex As Exception
                Me.lblStatus.Text = "Unable to save the uploaded file - the exclusion list was not imported!"
            End Try

            ' If SaveAs failed, no file exists and the import is skipped, leaving the failure
            ' message.
            If IO.File.Exists(strSave) Then
                Dim intImportID As Integer
                Dim strError, strWarn As String
                Dim strError2, strWarn2 As String
                strError = ""
                strWarn = ""
                strError2 = ""
                strWarn2 = ""
                ' The new ImportID is one above the highest recorded, so this upload's rows can be
                ' picked out from earlier imports.
                intImportID = NZInt(ExecSQLScalar("SELECT TOP 1 ImportID FROM tblCtc_MiscEmail_Excludes ORDER BY ImportID DESC", 240, False, ""), 0) + 1
                ' Each layout attempt writes to its own warning and error strings, so when both
                ' fail the messages of both are shown.
                If ImportData(strSave, "tblCtc_MiscEmail_Excludes", "ID|EMAIL", intImportID, True, "Exclude", SheetNameMatch.Start, 10, strWarn, strError) Then
                    If Len(strError & strWarn) > 0 Then
                        Me.lblStatus.Text &= strWarn & strError
                    End If
                    ViewState("ImportID") = intImportID
                ElseIf ImportData(strSave, "tblCtc_MiscEmail_Excludes", "ID|FullName|Salutation|Surname|PrintedName|COMPANY|EMAIL|GENDER|PI_RACE|PI_RELIGION|PI_LANG_PREF|CP_EXCL_ALL", intImportID, True, "Exclude", SheetNameMatch.Start, 10, strWarn2, strError2) Then
                    If Len(strError2 & strWarn2) > 0 Then
                        Me.lblStatus.Text &= strWarn2 & strError2
                    End If
                    ViewState("ImportID") = intImportID
                Else
                    If Len(strError & strWarn) > 0 Then
                        Me.lblStatus.Text &= strWarn & strError
                    End If
                    If Len(strError2 & strWarn2) > 0 Then
                        Me.lblStatus.Text &= strWarn2 & strError2
                    End If
                    ' -1 marks that neither layout imported, which skips the deletes below.
                    intImportID = -1
                End If

                If intImportID > 0 Then
                    ' import successful
                    Dim intExclWrongID As Integer = 0
                    Dim intExclNoID As Integer = 0
                    ' Rows are removed first by listed ID, then by listed EMAIL, and the two
                    ' counts are summed. For example, a file naming ID 12 and the address of row
                    ' 15 removes both, giving 2. A row matched by both its ID and its EMAIL is
                    ' removed by the first delete and counted once.
                    intExclWrongID = ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail WHERE ID IN (SELECT ID FROM tblCtc_MiscEmail_Excludes WHERE ImportID=" & intImportID & ")", 240, False, "")
                    intExclNoID = ExecSQLNonQuery("DELETE FROM tblCtc_MiscEmail WHERE EMAIL IN (SELECT EMAIL FROM tblCtc_MiscEmail_Excludes WHERE ImportID=" & intImportID & ")", 240, False, "")
                    lblStatus.Text = "Excluded " & (intExclWrongID + intExclNoID) & " records! (Note please check - IDs & EMAILs that do not match will not be excluded)"
                End If
            End If
        End If
    End Sub
End Class

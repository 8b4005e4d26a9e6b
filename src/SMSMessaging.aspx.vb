' Builds an SMS recipient list from a chosen message template, then lets the user review it before
' moving to the next step. LoadData reads the template row, shows only the criteria controls whose
' labels are filled in, and pages the shared working table tblCtc_MiscSMS through the view
' vwCtc_MiscSMS. RecalcData first runs SaveCriteria, which validates the visible criteria and
' writes them back to the template. It then empties the working table, runs the template's
' SelectSQL with the criteria substituted, and fills in and prunes the rows with a fixed series of
' SQL statements. The list can be exported to CSV or trimmed by uploading an exclusion file.
' btnNext saves the criteria and continues to SMSMessaging2.aspx. While the latest send still has
' pending messages, the whole panel stays hidden, so the list cannot be changed mid-send.
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports draraVel.modExport

Public Class SMSMessaging
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set again on every request from the hidden TestOnly value; in this page it only changes the
    ''' status label to "(Testing)".
    ''' </summary>
    Dim Testing As Boolean = False


    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Only a value of exactly 1 turns testing on; any other value, including an empty one,
        ' leaves it off.
        Testing = modData.NZInt(TestOnly.Value, 0) = 1
        If Testing Then
            lblStatus.Text = "(Testing)"
        Else
            lblStatus.Text = ""
        End If
        ' Recalculation and exclusion imports run many SQL statements over the whole list, so the
        ' request is allowed up to an hour.
        Server.ScriptTimeout = 3600 'seconds-60 minutes
        ' The template list is bound only on the first load; after that ASP.NET keeps its items
        ' and selection across postbacks.
        If Not Page.IsPostBack Then
            dsTemplates.ConnectionString = ConnStr
            ddlTemplate.DataBind()  'Populate list of templates
            ' The TemplateID from the query string is applied only if it is one of the bound
            ' values, because setting SelectedValue to a value missing from the list throws.
            ' Otherwise the first item stays selected.
            If ddlTemplate.Items.FindByValue(Request.QueryString("TemplateID")) IsNot Nothing Then
                ddlTemplate.SelectedValue = Request.QueryString("TemplateID")   'Set selected template
            End If
            'B.28 Don't recalc data automatically - leave up to the user - usually run only once 
            RefreshData(True)
        End If
    End Sub

    ''' <summary>
    ''' Maps the flag onto the paging mode. True rebuilds the page list and counts, False redraws
    ''' only the current page of the grid. Neither mode recalculates the recipient list.
    ''' </summary>
    Private Sub RefreshData(RefreshPagingNCounts As Boolean)
        If RefreshPagingNCounts Then
            LoadData(DGPaging.Paging.RegenPaging)
        Else
            LoadData(DGPaging.Paging.RegenGridOnly)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the list was rebuilt with at least one row. It returns False when
    ''' validation fails. When the CreatedBy update touches no rows, the function reaches its end
    ''' without Return, so VB yields False and btnRecalc_Click skips the refresh.
    ''' </summary>
    Private Function RecalcData() As Boolean
        Dim SQLState As String = ""
        Dim SQLStrTemp As String = ""
        Dim i As Integer
        ' SaveCriteria also rewrites the date boxes into their checked form, so the values
        ' substituted below are the validated ones.
        If Not (SaveCriteria()) Then Return False

        'Refresh data
        ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS")
        ' The working table has just been emptied, and every later step only updates or deletes
        ' its rows. So the rows must come from running this template text. With no template
        ' selected, the lookup uses ID 0.
        SQLStrTemp = NZStr(ExecSQLScalar("SELECT SelectSQL FROM tblCtc_MiscSMSTemplates WHERE SMSTemplateID=" & modData.NZInt(ddlTemplate.SelectedValue, 0)), "")

        'Replace the fields
        If InStr(SQLStrTemp, "{{Date1}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Date1}}", modData.SQLQuotes(Criteria_Date1.Text, modData.DBType.DBDate))
        If InStr(SQLStrTemp, "{{Date2}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Date2}}", modData.SQLQuotes(Criteria_Date2.Text, modData.DBType.DBDate))
        If InStr(SQLStrTemp, "{{Num1}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Num1}}", modData.SQLQuotes(Criteria_Num1.Text, modData.DBType.DBNumeric))
        If InStr(SQLStrTemp, "{{Num2}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Num2}}", modData.SQLQuotes(Criteria_Num2.Text, modData.DBType.DBNumeric))
        If InStr(SQLStrTemp, "{{DropDown1}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{DropDown1}}", modData.SQLQuotes(Criteria_DropDown1.SelectedValue, modData.DBType.DBStringN))
        If InStr(SQLStrTemp, "{{DropDown2}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{DropDown2}}", modData.SQLQuotes(Criteria_DropDown2.SelectedValue, modData.DBType.DBStringN))
        If InStr(SQLStrTemp, "{{Text1}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Text1}}", modData.SQLQuotes(Criteria_Text1.Text, modData.DBType.DBStringN))
        If InStr(SQLStrTemp, "{{Text2}}") > 0 Then SQLStrTemp = Replace(SQLStrTemp, "{{Text2}}", modData.SQLQuotes(Criteria_Text2.Text, modData.DBType.DBStringN))
        ' Each {{...}} token has been replaced by the matching criteria control's value, passed
        ' through SQLQuotes with that slot's type. Tokens the text doesn't contain are left alone.
        ' A visible control whose token is absent is still validated and saved but doesn't affect
        ' the selection.
        ModuleLog("SMSMessaging RecalcData() SelectSQL:" & SQLStrTemp, SeverityLvl.DebugInfo)
        ExecSQLNonQuery(SQLStrTemp)

        'Get all the relevant fields
        SQLState = "UPDATE tblCtc_MiscSMS SET CreatedBy=" & modData.NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0)
        ModuleLog("SMSMessaging RecalcData() CreatedBy:" & SQLState, SeverityLvl.DebugInfo)
        ' The update has no WHERE clause, so i is the number of rows the SelectSQL produced; it
        ' serves as the test for an empty result.
        i = ExecSQLNonQuery(SQLState)
        ModuleLog("Rows affected: " & i, SeverityLvl.DebugInfo)

        ' An empty result leaves the status as a warning and skips every enrichment step.
        If i = 0 Then
            lblStatus.Text = "Warning - criteria did not result in any records! Please check (ensure all parameters are filled) and inform your administrator if there are any issues."
        Else

            'Retrieve the additional columns
            SQLState = "UPDATE tblCtc_MiscSMS SET Salutation=P.Title, Surname=ISNULL(P.LastName,''), FullName=ISNULL(P.DisplayName,''), COMPANY=ISNULL(P.OrganisationName,''), GENDER=ISNULL(P.Sex,'') FROM tblCtc_MiscSMS AS S INNER JOIN tblCtcPersons AS P ON S.ID=P.DefaultRoleID"
            ' ID in the working table is matched against tblCtcPersons.DefaultRoleID. Rows with no
            ' matching person keep whatever the SelectSQL put in these columns.
            ModuleLog("SMSMessaging RecalcData() Update names A:" & SQLState, SeverityLvl.DebugInfo)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)

            SQLState = "UPDATE tblCtc_MiscSMS SET Mobile=ISNULL(R.Mobile,''), PI_RACE=ISNULL(P.Race,''), PI_RELIGION=ISNULL(P.Religion,''), PI_LANG_PREF=ISNULL(P.Language,'') FROM tblCtc_MiscSMS AS S INNER JOIN tblCtcPersons AS P ON S.ID = P.DefaultRoleID INNER JOIN tblCtcRoles AS R ON P.DefaultRoleID = R.RoleID"
            ModuleLog("SMSMessaging RecalcData() PI_MOBILE, PI_RACE, PI_RELIGION, PI_LANG_PREF:" & SQLState, SeverityLvl.DebugInfo)
            ' Mobile comes from the role record of the person's default role; rows that match no
            ' person or role are not updated here.
            ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)

            'Remove empty records
            SQLState = "DELETE FROM tblCtc_MiscSMS WHERE LEN(ISNULL(Mobile,''))=0"
            ' Removes every row still without a mobile number, which includes rows whose ID
            ' matched no person unless the SelectSQL filled Mobile itself.
            ModuleLog("SMSMessaging RecalcData() Del Empty SMSs:" & SQLState, SeverityLvl.DebugInfo)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)

            SQLState = "UPDATE tblCtc_MiscSMS SET CP_EXCL_ALL=ISNULL(P.ExclusionList,'') FROM tblCtc_MiscSMS AS S INNER JOIN tblCtcPersons AS P ON S.ID = P.DefaultRoleID"
            ModuleLog("SMSMessaging RecalcData() CP_EXCL_ALL:" & SQLState, SeverityLvl.DebugInfo)
            ' CP_EXCL_ALL must be filled before the exclusion-code filter below, which matches
            ' against it.
            ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)

            ' Each comma-separated, trimmed, non-empty code becomes a LIKE '%code%' test, and the
            ' tests are joined with OR. For example, "A, B" gives two tests, and any row whose
            ' CP_EXCL_ALL contains A or B anywhere is deleted. Matching is by substring, so a
            ' short code can match longer entries. The loop reuses i, whose row count is no longer
            ' needed.
            If Len(Trim(Criteria_ExclCode.Text)) > 0 And (Criteria_ExclCode.Visible) Then
                Dim Excl_Ar() As String = Split(Criteria_ExclCode.Text, ",") 'Options of Exclusion separated by comma - to be excluded
                Dim OrClause As String = ""
                For i = 0 To UBound(Excl_Ar)
                    If Len(Trim(Excl_Ar(i))) > 0 Then OrClause &= IIf(Len(OrClause) > 0, " OR ", "") & "CP_EXCL_ALL LIKE " & modData.SQLQuotes("%" & Trim(Excl_Ar(i)) & "%", modData.DBType.DBStringN)
                Next
                ' If every entry is blank (for example ",,"), 1=0 keeps the statement valid and
                ' deletes nothing.
                SQLState = "DELETE FROM tblCtc_MiscSMS WHERE (" & IIf(Len(OrClause) > 0, OrClause, "1=0") & ")"
                ModuleLog("SMSMessaging RecalcData() Remove exclusion codes:" & SQLState, SeverityLvl.DebugInfo)
                ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)
            End If

            If Criteria_RemoveDuplicates.Visible And Criteria_RemoveDuplicates.Checked Then 'Remove duplicate tel numbers if the flag is set
                ' For each mobile number that appears more than once, the row with the highest ID
                ' is kept and the rest are deleted. For example, IDs 5 and 9 sharing a number
                ' leave only 9.
                SQLState = "DELETE tblCtc_MiscSMS FROM tblCtc_MiscSMS INNER JOIN (SELECT MAX(ID) AS MaxID, Mobile FROM tblCtc_MiscSMS WHERE LEN(Mobile)>0 GROUP BY Mobile HAVING COUNT(ID)>1) Res ON tblCtc_MiscSMS.Mobile=Res.Mobile AND tblCtc_MiscSMS.ID<>Res.MaxID"
                ModuleLog("SMSMessaging RecalcData() Remove duplicate MobileNos:" & SQLState, SeverityLvl.DebugInfo)
                ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)
            End If

            ' The printed name is computed last, per remaining row, by the database function,
            ' after all deletions.
            SQLState = "UPDATE tblCtc_MiscSMS SET PrintedName=dbo._fnCtc_GetPrintedName(ID) FROM tblCtc_MiscSMS"
            ModuleLog("SMSMessaging RecalcData() Update printed name:" & SQLState, SeverityLvl.DebugInfo)
            ModuleLog("Rows affected: " & ExecSQLNonQuery(SQLState), SeverityLvl.DebugInfo)

            lblStatus.Text = "SMSMessaging info recalculated!"
            Return True
        End If
    End Function

    ''' <summary>
    ''' Dates are normalised first. Then only visible controls are validated, and the first failure
    ''' sets the status and returns False before anything is saved. On success every criteria column
    ''' is written back to the template, with NULL for hidden ones; LoadData reads these values to
    ''' refill the form next time.
    ''' </summary>
    Private Function SaveCriteria() As Boolean
        ' An empty result from CheckDateVal is treated as an invalid date by the checks that
        ' follow.
        If Criteria_Date1.Visible Then Criteria_Date1.Text = modData.CheckDateVal(Criteria_Date1.Text)
        If Criteria_Date2.Visible Then Criteria_Date2.Text = modData.CheckDateVal(Criteria_Date2.Text)

        'Validation for fields
        If Criteria_Date1.Visible And Len(Criteria_Date1.Text) = 0 Then
            lblStatus.Text = "Field (" & CriteriaLbl_Date1.Text & ") contains an invalid date-please check and try again!"
            Return False
        End If
        If Criteria_Date2.Visible And Len(Criteria_Date2.Text) = 0 Then
            lblStatus.Text = "Field (" & CriteriaLbl_Date2.Text & ") contains an invalid date-please check and try again!"
            Return False
        End If
        ' Hidden number boxes are not checked; LoadData gives them 0 when no saved value exists,
        ' so a blank visible box is the usual failure.
        If Criteria_Num1.Visible And Not IsNumeric(Criteria_Num1.Text) Then
            lblStatus.Text = "Field (" & CriteriaLbl_Num1.Text & ") contains an invalid number-please check and try again!"
            Return False
        End If
        If Criteria_Num2.Visible And Not IsNumeric(Criteria_Num2.Text) Then
            lblStatus.Text = "Field (" & CriteriaLbl_Num2.Text & ") contains an invalid number-please check and try again!"
            Return False
        End If
        If Criteria_Text1.Visible And Len(Criteria_Text1.Text) <= 0 Then
            lblStatus.Text = "Field (" & CriteriaLbl_Text1.Text & ") should not be left blank-please check and try again!"
            Return False
        End If
        If Criteria_Text2.Visible And Len(Criteria_Text2.Text) <= 0 Then
            lblStatus.Text = "Field (" & CriteriaLbl_Text2.Text & ") should not be left blank-please check and try again!"
            Return False
        End If
        ' A visible dropdown still on its leading blank item, added by PopulateDropDown, fails
        ' here.
        If Criteria_DropDown1.Visible And Len(Criteria_DropDown1.SelectedValue) <= 0 Then
            lblStatus.Text = "Please select a value for Field (" & CriteriaLbl_DropDown1.Text & ")-please check and try again!"
            Return False
        End If
        If Criteria_DropDown2.Visible And Len(Criteria_DropDown2.SelectedValue) <= 0 Then
            lblStatus.Text = "Please select a value for Field (" & CriteriaLbl_DropDown2.Text & ")-please check and try again!"
            Return False
        End If

        ' Description is saved with <br /> turned back into line breaks, reversing the conversion
        ' LoadData makes for display. Hidden ExclCode and RemoveDuplicates are saved as NULL,
        ' which keeps them hidden on later loads.
        Dim sqlstring As String = ""
        'Save the output template here if allowed by the owner
        sqlstring = "UPDATE tblCtc_MiscSMSTemplates SET Description=" & _
            modData.SQLQuotes(Replace(Description.Text, "<br />", vbCrLf), modData.DBType.DBStringN) & _
            IIf(Criteria_Date1.Visible, ",Criteria_Date1=" & modData.SQLQuotes(Criteria_Date1.Text, modData.DBType.DBDate), ",Criteria_Date1=NULL") & _
            IIf(Criteria_Date2.Visible, ",Criteria_Date2=" & modData.SQLQuotes(Criteria_Date2.Text, modData.DBType.DBDate), ",Criteria_Date2=NULL") & _
            IIf(Criteria_Num1.Visible, ",Criteria_Num1=" & modData.SQLQuotes(Criteria_Num1.Text, modData.DBType.DBNumeric), ",Criteria_Num1=NULL") & _
            IIf(Criteria_Num2.Visible, ",Criteria_Num2=" & modData.SQLQuotes(Criteria_Num2.Text, modData.DBType.DBNumeric), ",Criteria_Num2=NULL") & _
            IIf(Criteria_DropDown1.Visible, ",Criteria_DropDown1=" & modData.SQLQuotes(Criteria_DropDown1.SelectedValue, modData.DBType.DBStringN), ",Criteria_DropDown1=NULL") & _
            IIf(Criteria_DropDown2.Visible, ",Criteria_DropDown2=" & modData.SQLQuotes(Criteria_DropDown2.SelectedValue, modData.DBType.DBStringN), ",Criteria_DropDown2=NULL") & _
            IIf(Criteria_Text1.Visible, ",Criteria_Text1=" & modData.SQLQuotes(Criteria_Text1.Text, modData.DBType.DBStringN), ",Criteria_Text1=NULL") & _
            IIf(Criteria_Text2.Visible, ",Criteria_Text2=" & modData.SQLQuotes(Criteria_Text2.Text, modData.DBType.DBStringN), ",Criteria_Text2=NULL") & _
            IIf(Criteria_ExclCode.Visible, ",Criteria_ExclCode=" & modData.SQLQuotes(Criteria_ExclCode.Text, modData.DBType.DBStringN), ",Criteria_ExclCode=NULL") & _
            IIf(Criteria_RemoveDuplicates.Visible, ",Criteria_RemoveDuplicates=" & IIf(Criteria_RemoveDuplicates.Checked, "1", "0"), ",Criteria_RemoveDuplicates=NULL") & _
            ",ModifiedBy=" & modData.NZInt(IGWebAppSecure.Main.GetCurrentLoginID, 0) & _
            ",ModifiedDate=GETDATE() FROM tblCtc_MiscSMSTemplates WHERE SMSTemplateID=" & modData.NZInt(ddlTemplate.SelectedValue, 0)
        ' The affected-row count is not checked, so the method returns True even if no template
        ' row matched.
        ExecSQLNonQuery(sqlstring)
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds a criteria dropdown from the template's stored SQL, always starting with a blank
    ''' item. A two-column result uses column 0 as the value and column 1 as the text; a single
    ''' column is used for both. An empty SQL string leaves only the blank item. On Error Resume
    ''' Next means any runtime error, including one from a SelectedValue not among the items, is
    ''' skipped and the method continues.
    ''' </summary>
    Private Sub PopulateDropDown(ByRef DD As DropDownList, SQL As String, SelectedValue As String)
        On Error Resume Next
        Dim d As DataRow
        DD.Items.Clear()
        DD.Items.Add("") 'Have this space here so if U add browse option-hv it before popdropdown
        If Len(SQL) > 0 Then
            Dim dt As DataTable = Nothing
            If ExecSQLDR(SQL, dt) > 0 Then
                For Each d In dt.Rows
                    If dt.Columns.Count > 1 Then
                        DD.Items.Add(New ListItem(NZStr(d(1), ""), NZStr(d(0), "")))
                    Else
                        DD.Items.Add(NZStr(d(0), ""))
                    End If
                Next
            End If
        End If
        DD.SelectedValue = SelectedValue
    End Sub

    ''' <summary>
    ''' Checks for an ongoing send, then the template selection and its send history. Next it loads
    ''' the template's criteria into the form, and finally pages the working list with the given
    ''' option. Each early exit leaves the grid untouched.
    ''' </summary>
    Private Sub LoadData(Optional PagingOpt As DGPaging.Paging = DGPaging.Paging.RegenPaging)
        'Load the paging-specifc page information (only for grids not updated upon navigation)
        Dim dtSMSTemplate As DataTable
        Dim d As DataRow
        Dim Paging As DGPaging

        'Check if the sending's ongoing: pending messages have Status='P'
        Dim CurSQL As String = "DECLARE @ContactID AS integer; " & _
                            "SELECT TOP 1 @ContactID=ContactID FROM tblCtc_MiscSMSSend ORDER BY MiscSendID DESC; " & _
                            "SELECT TOP 1 C.Subject, COUNT(*) AS TotalSend, SUM(CASE WHEN CI.[Status]='P' THEN 1 ELSE 0 END) AS TotalPending " & _
                            "FROM tblCtcContactInfo CI INNER JOIN tblCtcContact C ON C.ContactID=CI.ContactID " & _
                            "WHERE CI.ContactID=@ContactID " & _
                            "GROUP BY C.Subject, CI.ContactID;"
        Dim dtCheck As DataTable = Nothing
        ' Finds the most recent send (highest MiscSendID) and counts its contact-info rows and
        ' those still in status 'P'. Any pending row hides the whole panel, so no recalculation,
        ' export or exclusion can run until sending finishes.
        If ExecSQLDR(CurSQL, dtCheck) > 0 AndAlso NZInt(dtCheck.Rows(0)("TotalPending"), 0) > 0 Then
            'Sending ongoing - just display the status, and don't allow any changes to the recipient list
            lblStatus.Text = "Currently sending " & dtCheck.Rows(0)("Subject") & " (Pending:" & NZInt(dtCheck.Rows(0)("TotalPending"), 0) & ", Total:" & NZInt(dtCheck.Rows(0)("TotalSend"), 0) & ")"
            PnlAll.Visible = False
            Exit Sub
        End If

        PnlAll.Visible = True

        ' A selected value of 0 or one that isn't a number counts as no template.
        If NZInt(ddlTemplate.SelectedValue, 0) = 0 Then
            pnlItems.Visible = False
            lblStatus.Text = "Please select a template before proceeding!"
            lblSendStatus.Text = ""
            Exit Sub
        End If

        'Display whether this current template has been sent - by checking the tblCtc_MiscSMSSend table
        CurSQL = "SELECT TOP 1 MS.SMSTemplateID, CI.ContactID, MS.CreatedDate, COUNT(*) AS TotalSend " & _
                         "FROM tblCtc_MiscSMSSend MS INNER JOIN tblCtcContactInfo CI ON MS.ContactID=CI.ContactID " & _
                         "WHERE MS.SMSTemplateID=" & modData.NZInt(ddlTemplate.SelectedValue, 0) & " " & _
                         "GROUP BY MS.SMSTemplateID, CI.ContactID, MS.CreatedDate ORDER BY MS.CreatedDate DESC;"
        ' Takes this template's latest send by CreatedDate; because of the grouping, TotalSend is
        ' the row count for that one send.
        dtCheck = Nothing
        If ExecSQLDR(CurSQL, dtCheck) > 0 Then
            lblSendStatus.Text = "(Started send on " & Format(dtCheck.Rows(0)("CreatedDate"), "d MMM yy") & "; Total:" & NZInt(dtCheck.Rows(0)("TotalSend"), 0) & ")"
        Else
            lblSendStatus.Text = "Template has not been sent before."
        End If
        If Request.QueryString("Msg") = "Success" Then  'Display success message here
            lblStatus.Text = "Successfully queued message to send. You can return to this page and select the Template to view the current sending status of this message."
        End If

        pnlItems.Visible = True
        dtSMSTemplate = Nothing
        ' Zero rows means the selected ID has no template row, and the form is left as it was.
        If ExecSQLDR("SELECT Description,CriteriaLbl_Date1,CriteriaLbl_Date2,CriteriaLbl_Num1,CriteriaLbl_Num2,CriteriaLbl_DropDown1,CriteriaLbl_DropDown2,CriteriaLbl_DropDownSQL1,CriteriaLbl_DropDownSQL2,CriteriaLbl_Text1,CriteriaLbl_Text2,Criteria_Date1,Criteria_Date2,Criteria_Num1,Criteria_Num2,Criteria_DropDown1,Criteria_DropDown2,Criteria_Text1,Criteria_Text2,Criteria_ExclCode,Criteria_ExclMobile,Criteria_RemoveDuplicates FROM tblCtc_MiscSMSTemplates WHERE SMSTemplateID=" & modData.NZInt(ddlTemplate.SelectedValue, 0), dtSMSTemplate) = 0 Then
            lblStatus.Text = "Invalid TemplateID selected!"
            Exit Sub
        Else
            d = dtSMSTemplate.Rows(0)
            Description.Text = Replace(d("Description"), vbCrLf, "<br />")

            ' Each criteria slot follows the same rule. It is shown only when its label column is
            ' non-empty, and its control takes the saved value or a blank. For example, an empty
            ' CriteriaLbl_Date1 hides the Date1 box. SaveCriteria then skips validating it and
            ' stores NULL.
            CriteriaLbl_Date1.Text = d("CriteriaLbl_Date1")
            CriteriaLbl_Date1.Visible = Len(CriteriaLbl_Date1.Text) > 0
            CriteriaLbl_DateF1.Visible = CriteriaLbl_Date1.Visible
            Criteria_Date1.Visible = CriteriaLbl_Date1.Visible
            If Criteria_Date1.Visible And Not IsDBNull(d("Criteria_Date1")) Then
                Criteria_Date1.Text = modData.GetDateStr(d("Criteria_Date1"))
            Else
                Criteria_Date1.Text = ""
            End If

            CriteriaLbl_Date2.Text = d("CriteriaLbl_Date2")
            CriteriaLbl_Date2.Visible = Len(CriteriaLbl_Date2.Text) > 0
            CriteriaLbl_DateF2.Visible = CriteriaLbl_Date2.Visible
            Criteria_Date2.Visible = CriteriaLbl_Date2.Visible
            If Criteria_Date2.Visible And Not IsDBNull(d("Criteria_Date2")) Then
                Criteria_Date2.Text = modData.GetDateStr(d("Criteria_Date2"))
            Else
                Criteria_Date2.Text = ""
            End If

            CriteriaLbl_Num1.Text = d("CriteriaLbl_Num1")
            CriteriaLbl_Num1.Visible = Len(CriteriaLbl_Num1.Text) > 0
            Criteria_Num1.Visible = CriteriaLbl_Num1.Visible
            If Criteria_Num1.Visible And Not IsDBNull(d("Criteria_Num1")) Then
                Criteria_Num1.Text = d("Criteria_Num1")
            Else
                ' Hidden or unsaved number boxes get 0, so they always hold something numeric.
                Criteria_Num1.Text = 0
            End If

            CriteriaLbl_Num2.Text = d("CriteriaLbl_Num2")
            CriteriaLbl_Num2.Visible = Len(CriteriaLbl_Num2.Text) > 0
            Criteria_Num2.Visible = CriteriaLbl_Num2.Visible
            If Criteria_Num2.Visible And Not IsDBNull(d("Criteria_Num2")) Then
                Criteria_Num2.Text = d("Criteria_Num2")
            Else
                Criteria_Num2.Text = 0
            End If

            CriteriaLbl_DropDown1.Text = d("CriteriaLbl_DropDown1")
            CriteriaLbl_DropDown1.Visible = Len(CriteriaLbl_DropDown1.Text) > 0
            Criteria_DropDown1.Visible = CriteriaLbl_DropDown1.Visible
            ' The dropdown's items come from the SQL stored on the template, and the last saved
            ' choice is reselected.
            If Criteria_DropDown1.Visible Then PopulateDropDown(Criteria_DropDown1, NZStr(d("CriteriaLbl_DropDownSQL1"), ""), NZStr(d("Criteria_DropDown1"), ""))

            CriteriaLbl_DropDown2.Text = d("CriteriaLbl_DropDown2")
            CriteriaLbl_DropDown2.Visible = Len(CriteriaLbl_DropDown2.Text) > 0
            Criteria_DropDown2.Visible = CriteriaLbl_DropDown2.Visible
            If Criteria_DropDown2.Visible Then PopulateDropDown(Criteria_DropDown2, NZStr(d("CriteriaLbl_DropDownSQL2"), ""), NZStr(d("Criteria_DropDown2"), ""))

            CriteriaLbl_Text1.Text = d("CriteriaLbl_Text1")
            CriteriaLbl_Text1.Visible = Len(CriteriaLbl_Text1.Text) > 0
            Criteria_Text1.Visible = CriteriaLbl_Text1.Visible
            Criteria_Text1.Text = IIf(Criteria_Text1.Visible And Not IsDBNull(d("Criteria_Text1")), NZStr(d("Criteria_Text1"), ""), "")

            CriteriaLbl_Text2.Text = d("CriteriaLbl_Text2")
            CriteriaLbl_Text2.Visible = Len(CriteriaLbl_Text2.Text) > 0
            Criteria_Text2.Visible = CriteriaLbl_Text2.Visible
            Criteria_Text2.Text = IIf(Criteria_Text2.Visible And Not IsDBNull(d("Criteria_Text2")), NZStr(d("Criteria_Text2"), ""), "")

            ' Exclusion codes and duplicate removal have no label column; they are shown only when
            ' their saved value is not NULL. An empty saved string still shows the box.
            CriteriaLbl_ExclCode.Visible = Not IsDBNull(d("Criteria_ExclCode"))
            Criteria_ExclCode.Visible = CriteriaLbl_ExclCode.Visible
            If Criteria_ExclCode.Visible Then
                Criteria_ExclCode.Text = NZStr(d("Criteria_ExclCode"), "")
            Else
                Criteria_ExclCode.Text = ""
            End If

            Criteria_RemoveDuplicates.Visible = Not IsDBNull(d("Criteria_RemoveDuplicates"))
            If Criteria_RemoveDuplicates.Visible Then
                ' Any non-zero saved value ticks the box.
                Criteria_RemoveDuplicates.Checked = Not NZInt(d("Criteria_RemoveDuplicates"), 0) = 0
            End If

            ' Pages the view rather than the table, keyed and ordered by ID. PagingOpt decides
            ' whether page counts are rebuilt or only the grid moves to another page.
            Paging = New DGPaging(dgGrid, pnlPaging, lblNoRecords, New SqlConnection(ConnStr))
            'Output the columns requested here
            Paging.strFields = "ID, FullName, Salutation, Surname, PrintedName, COMPANY, Mobile, GENDER, PI_RACE, PI_RELIGION, PI_LANG_PREF, CP_EXCL_ALL"
            Paging.strFrom = "vwCtc_MiscSMS"
            Paging.strKeyField = "ID"
            Paging.strOrderBy = "ID"
            Paging.GenGrid(PagingOpt)
            ' After GenGrid, the page dropdown's item count drives visibility: the pager appears
            ' only for more than one page, and the grid is hidden when there are no pages.
            pnlPaging.Visible = (cmbPage.Items.Count > 1)
            pnGrid.Visible = cmbPage.Items.Count > 0
            dgGrid.Visible = pnGrid.Visible
        End If
    End Sub

    ''' <summary>
    ''' The navigation handlers pass their direction to LoadData, which also re-reads the template,
    ''' so criteria on the form are reset to their saved values.
    ''' </summary>
    Private Sub FirstPage_Click(sender As Object, e As EventArgs) Handles FirstPage.Click
        LoadData(DGPaging.Paging.GotoFirstPage)
    End Sub

    Private Sub PreviousPage_Click(sender As Object, e As EventArgs) Handles PrevPage.Click
        LoadData(DGPaging.Paging.GotoPrevPage)
    End Sub

    Private Sub NextPage_Click(sender As Object, e As EventArgs) Handles NextPage.Click
        LoadData(DGPaging.Paging.GotoNextPage)
    End Sub

    Private Sub LastPage_Click(sender As Object, e As EventArgs) Handles LastPage.Click
        LoadData(DGPaging.Paging.GotoLastPage)
    End Sub

    Private Sub cmbPage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbPage.SelectedIndexChanged
        ' Choosing a page number redraws only the grid, keeping the existing page list.
        LoadData(DGPaging.Paging.RegenGridOnly)
    End Sub

    ''' <summary>
    ''' The grid is refreshed only when the rebuild succeeded; otherwise the status message set
    ''' during validation or recalculation stays.
    ''' </summary>
    Protected Sub btnRecalc_Click(sender As Object, e As EventArgs) Handles btnRecalc.Click
        'Refresh data
        If RecalcData() Then RefreshData(True)
    End Sub

    ''' <summary>
    ''' Exports every row of the view, not just the current page, with the same columns as the grid;
    ''' nothing is sent when the list is empty.
    ''' </summary>
    Protected Sub btnExportAll_Click(sender As Object, e As EventArgs) Handles btnExportAll.Click
        Dim SQLState As String = ""
        SQLState = "SELECT ID,FullName,Salutation,Surname,PrintedName,COMPANY,Mobile,GENDER,PI_RACE,PI_RELIGION,PI_LANG_PREF,CP_EXCL_ALL FROM vwCtc_MiscSMS"
        ModuleLog("SMSMessaging btnExportAll_Click():" & SQLState, SeverityLvl.DebugInfo)
        Dim rt As DataTable = Nothing
        If ExecSQLDR(SQLState, rt) > 0 Then
            lblStatus.Text = "Exported all records successfully!"
            SendCSV(rt, "SMSMessagingExport.csv", True)
        End If
    End Sub

    Protected Sub lbnRefresh_Click(sender As Object, e As EventArgs) Handles lbnRefresh.Click
        RefreshData(True)
    End Sub

    ''' <summary>
    ''' Criteria must validate and be saved before moving on; on failure the page stays with the
    ''' validation message.
    ''' </summary>
    Protected Sub btnNext_Click(sender As Object, e As EventArgs) Handles btnNext.Click
        'Save the template information
        If SaveCriteria() Then
            Response.Redirect("SMSMessaging2.aspx?TemplateID=" & NZInt(ddlTemplate.SelectedValue, 0))
        End If
    End Sub

    ''' <summary>
    ''' Switching template reloads its criteria and the current list without recalculating it.
    ''' </summary>
    Protected Sub ddlTemplate_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlTemplate.SelectedIndexChanged
        RefreshData(True)
    End Sub

    ''' <summary>
    ''' Saves the upload under ImptPath with a timestamped name that keeps its extension. It then
    ''' tries two column layouts: ID and Mobile, then the full export layout. A file produced by
    ''' Export All can therefore be re-uploaded. Matching rows are removed from the working list.
    ''' </summary>
    Protected Sub btnExclude_Click(sender As Object, e As EventArgs) Handles btnExclude.Click
        If FU.PostedFile IsNot Nothing Then
            Dim File As String = FU.PostedFile.FileName
            Dim Extension As String = Path.GetExtension(FU.PostedFile.FileName)
            Dim FullName As String = ImptPath & "\ExcludeSMSList_" & Format(Now, "yyyyMMddHHmmss") & Extension
            ' A save failure shows a message, and the File.Exists check below then skips the
            ' import.
            Try
                FU.PostedFile.SaveAs(FullName)
            Catch ex As Exception 'Access denied locally
                lblStatus.Text = "Unable to save the uploaded file - the exclusion list was not imported!"
            End Try
            ' Continuing only when the file exists means a failed save skips the import.
            If System.IO.File.Exists(FullName) Then
                Dim iCntBasic As Integer = 0, iCntAdv As Integer = 0
                Dim strFoundHeadersErr As String = ""
                Dim strUpdAdvErr As String = ""
                Dim strSuccessCnt As String = "", strSuccessAdvCnt As String = ""
                ' Each upload gets its own batch number, one above the highest stored; for
                ' example, if the highest is 7, this batch is 8. The deletes below use only this
                ' batch.
                Dim ImportID As Integer = NZInt(ExecSQLScalar("SELECT TOP 1 ImportID FROM tblCtc_MiscSMS_Excludes ORDER BY ImportID DESC"), 0) + 1
                If modImportOld.ImportData(FullName, "tblCtc_MiscSMS_Excludes", "ID|Mobile", ImportID, True, "Exclude", modImportOld.SheetNameMatch.Start, 10, strSuccessCnt, strFoundHeadersErr) Then
                    If Len(strFoundHeadersErr & strSuccessCnt) > 0 Then lblStatus.Text &= strSuccessCnt & strFoundHeadersErr
                    ViewState("ImportID") = ImportID
                ElseIf modImportOld.ImportData(FullName, "tblCtc_MiscSMS_Excludes", "ID|FullName|Salutation|Surname|PrintedName|COMPANY|Mobile|GENDER|PI_RACE|PI_RELIGION|PI_LANG_PREF|CP_EXCL_ALL", ImportID, True, "Exclude", modImportOld.SheetNameMatch.Start, 10, strSuccessAdvCnt, strUpdAdvErr) Then
                    If Len(strUpdAdvErr & strSuccessAdvCnt) > 0 Then lblStatus.Text &= strSuccessAdvCnt & strUpdAdvErr
                    ViewState("ImportID") = ImportID
                Else
                    ' When both layouts fail, messages from both attempts are shown, and ImportID
                    ' -1 skips the deletes.
                    If Len(strFoundHeadersErr & strSuccessCnt) > 0 Then lblStatus.Text &= strSuccessCnt & strFoundHeadersErr
                    If Len(strUpdAdvErr & strSuccessAdvCnt) > 0 Then lblStatus.Text &= strSuccessAdvCnt & strUpdAdvErr
                    ImportID = -1
                End If

                If ImportID > 0 Then
                    ' Rows matched by ID are deleted first, so the mobile delete can't count them
                    ' again, and the sum counts distinct rows removed.
                    iCntAdv = ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS WHERE ID IN (SELECT ID FROM tblCtc_MiscSMS_Excludes WHERE ImportID=" & ImportID & ")")
                    iCntBasic = ExecSQLNonQuery("DELETE FROM tblCtc_MiscSMS WHERE Mobile IN (SELECT Mobile FROM tblCtc_MiscSMS_Excludes WHERE ImportID=" & ImportID & ")")
                    ' This replaces the import messages appended above with the total removed.
                    lblStatus.Text = "Excluded " & iCntAdv + iCntBasic & " records! (Note please check - IDs & Mobiles that do not match will not be excluded)"
                End If
            End If
        End If

    End Sub
End Class

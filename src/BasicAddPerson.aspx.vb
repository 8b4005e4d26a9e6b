' A web page that collects a person's names, gender, birth date parts, phone numbers and email,
' and saves them when Save is clicked. Page_Load runs on the first request only; it fills the age
' bracket radio list from a lookup query and makes the year box behave like a placeholder.
' btnSave_Click first runs Form_Validate, then uses SaveOk to choose a path. One path is DoInsert,
' which writes the person and role and closes the parent form. The other is DoInsertTemp, which
' creates temporary records, puts their IDs in cookies and asks the parent page to show
' duplicates. The literal "Year" in the year box means "no year" in every method that reads it.
Partial Public Class BasicAddPerson
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            'Set the format for year textbox
            txtBirthdayYY.Attributes.Add("onfocus", "if(this.value=='Year')this.value='';")
            ' The year box shows "Year" whenever it is empty, so the server can always test for
            ' that exact text instead of an empty string.
            txtBirthdayYY.Attributes.Add("onblur", " if(this.value=='')this.value='Year';")

            'Populate Age Bracket
            Dim strSQL As String = "SELECT LookupKey,Description FROM tblCtcLookup WHERE LookupCat='AgeBracket' Order By DispOrder"
            Dim dt As New DataTable
            ' The list is bound only when ExecSQLDR returns a value above zero. Otherwise the
            ' radio list stays empty.
            If modData.ExecSQLDR(strSQL, dt, 240, False, "") > 0 Then
                rbtnListAgeBracket.DataSource = dt
                rbtnListAgeBracket.DataBind()
            End If
        End If
    End Sub

    Protected Sub txtLastName_TextChanged(sender As Object, e As EventArgs) Handles txtLastName.TextChanged

    End Sub

    Protected Sub btnSave_Click(sender As Object, e As EventArgs) Handles btnSave.Click
        ' Error text is appended to lblError.Text through the ByRef parameter, so the label shows
        ' the reason after Exit Sub. An empty last name returns False without adding any text.
        If Not Form_Validate(lblError.Text) Then
            Exit Sub

        Else
            ' A True result from IsPotentialDup sends the form to DoInsert, and False sends it to
            ' the temporary-record path.
            If SaveOk() Then
                DoInsert()
            Else
                Dim TempPersonID As Integer
                Dim TempRoleID As Integer
                DoInsertTemp(TempPersonID, TempRoleID)
                ' DoInsertTemp always sets both IDs before these cookies are written for the
                ' parent page's duplicate view.
                Response.Cookies("TempPersonID").Value = TempPersonID
                Response.Cookies("TempRoleID").Value = TempRoleID
                ClientScript.RegisterClientScriptBlock(Me.GetType, "ShowMyDuplicates", "<script>parent.showDuplicates();</script>")
            End If
        End If
    End Sub

    Private Function SaveOk() As Boolean
        Return IsPotentialDup(txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, Nothing, txtPTel1.Text, txtPTel2.Text, txtPMobile.Text, Nothing, txtPEmail.Text, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)
    End Function

    Private Sub DoInsertTemp(ByRef TempPersonID As Integer, Optional ByRef TempRoleID As Integer = 0)
        Dim FullName As String
        Dim email As String
        Dim txtPWD As String = String.Empty
        Dim bd As Integer = Nothing
        Dim bm As Integer = Nothing
        Dim by As Integer = Nothing
        Dim iStatus As Integer = 0

        bd = IIf(ddlBirthdayDD.SelectedIndex = 0, Nothing, modData.NZInt(ddlBirthdayDD.SelectedValue, 0))
        bm = IIf(ddlBirthdayMM.SelectedIndex = 0, Nothing, modData.NZInt(ddlBirthdayMM.SelectedValue, 0))
        ' Assigning Nothing to an Integer gives 0, so with no year entered CStr(by) passes "0".
        ' Entering "1985" passes "1985".
        by = IIf(txtBirthdayYY.Text = "Year", Nothing, txtBirthdayYY.Text)

        ' For example, last "Last" with first "First" gives "Last First". If the first name is
        ' empty, the middle name is used instead, giving "Last Middle".
        FullName = modData.NZStr(txtLastName.Text, "") & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, " " & txtMiddleName.Text)
        ' Despite its name, email holds the gender code. It is passed in the same argument
        ' position where DoInsert passes "M" or "F".
        email = IIf(rbtnMale.Checked = True, "M", "F")

        iStatus = CreatePersonTempContact2(Nothing, txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, Nothing, FullName, email, ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, CStr(by), Nothing, Nothing, "Default", txtPWD)

        Dim iRetStatus As Integer = 0
        ' The value returned by the person call is the first argument here. The two results become
        ' the caller's temporary IDs.
        iRetStatus = CreateRoleTempContact2(iStatus, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, txtPTel1.Text, txtPTel2.Text, Nothing, txtPMobile.Text, txtPEmail.Text, Nothing, Nothing, Nothing, Nothing, txtPWD)

        TempPersonID = iStatus
        TempRoleID = iRetStatus
    End Sub

    Private Function Form_Validate(ByRef ErrMsg As String) As Boolean
        Dim bd As String = IIf(ddlBirthdayDD.SelectedIndex = 0, 1, modData.NZInt(ddlBirthdayDD.SelectedValue, 0))
        Dim bm As String = IIf(ddlBirthdayMM.SelectedIndex = 0, 1, modData.NZInt(ddlBirthdayMM.SelectedValue, 0))
        Dim by As String = IIf(txtBirthdayYY.Text = "Year", Nothing, txtBirthdayYY.Text)

        'Check for Last Name
        If txtLastName.Text = "" Then
            Return False
        End If

        'Check for either first or middle name is populated
        If txtMiddleName.Text = "" And txtFirstName.Text = "" Then
            ErrMsg = ErrMsg & "Please specify either Given Name or Christian Name<BR>"
            Return False
        End If

        'If specify at least Gender field 
        If rbtnMale.Checked = 0 And rbtnFemale.Checked = 0 Then
            ErrMsg = ErrMsg & "Gender Required<BR>"
            Return False
        End If

        'If DOB is specified, birth year must be entered
        If txtBirthdayYY.Text = "Year" And (ddlBirthdayDD.SelectedIndex > 0 Or ddlBirthdayMM.SelectedIndex > 0) Then
            ErrMsg = ErrMsg & "Please provide a birth year<BR>"
            Return False
        End If

        'Check Year is valid.
        If txtBirthdayYY.Text <> "Year" And IsNumeric(txtBirthdayYY.Text) = False Then
            ErrMsg = ErrMsg & "Please provide a birth year<BR>"
            Return False
        End If

        'Check once contact method is present
        If txtPMobile.Text = "" And txtPTel1.Text = "" And txtPTel2.Text = "" Then
            ErrMsg = ErrMsg & "Please any contact number<BR>"
            Return False
        End If

        Return True
    End Function

    Private Sub DoInsert()
        ' No duplicate: the person and the personal role go straight into the real tables, with the
        ' values DoInsertTemp stores; then the parent closes the form as after Save Anyway.
        Dim FullName As String = modData.NZStr(txtLastName.Text, "") & IIf(Len(txtFirstName.Text) > 0, " " & txtFirstName.Text, " " & txtMiddleName.Text)
        Dim by As String = IIf(txtBirthdayYY.Text = "Year", Nothing, txtBirthdayYY.Text)
        ' Only a result above zero triggers the alert and closes the parent. Otherwise no script
        ' is registered and the form stays open.
        If CreatePersonRoleContact2(Nothing, txtFirstName.Text, txtMiddleName.Text, txtLastName.Text, Nothing, FullName, IIf(rbtnMale.Checked, "M", "F"), ddlBirthdayDD.SelectedValue, ddlBirthdayMM.SelectedValue, by, Nothing, Nothing, "Default", Nothing, Nothing, Nothing, Nothing, Nothing, txtPTel1.Text, txtPTel2.Text, Nothing, txtPMobile.Text, txtPEmail.Text, Nothing, Nothing, Nothing, Nothing, lblError.Text) > 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "Saved", "<script>alert('Succefully Save');parent.doCancel();</script>")
        End If
    End Sub

    ''' <summary>
    ''' The 1/1/1700 default is a sentinel that is replaced by the current time. The age comes from
    ''' the whole-month difference divided by 12 and floored. Within the birth month it drops a year
    ''' if the birth day is not yet reached. Example: born 15 March 2000, as of 10 March 2020, the
    ''' difference is 240 months, giving 20. The month matches and 10 &lt; 15, so the result is 19.
    ''' </summary>
    Function GetAge(ByVal Birthdate As Date, Optional ByVal AsOf As Date = #1/1/1700#) As String
        Dim intMonthDiff As Integer
        Dim intAgeYear As Integer
        Dim tempAge As Decimal

        'if no AsOf date is specified, assume today
        If AsOf = CDate("#1/1/1700#") Then AsOf = Date.Now
        Dim intAgeDayBD As Long = DatePart(DateInterval.Day, Birthdate)
        Dim intAgeDayAsOf As Long = DatePart(DateInterval.Day, AsOf)
        Dim intAgeMonthBD As Integer = DatePart(DateInterval.Month, Birthdate)
        Dim intAgeMonthAsOf As Integer = DatePart(DateInterval.Month, AsOf)

        'Months difference
        intMonthDiff = CType(DateDiff(DateInterval.Month, Birthdate, AsOf), Integer)
        'Actual Age ( months / 12 )
        tempAge = intMonthDiff / 12
        'Calculate rounded age (Year)
        intAgeYear = System.Convert.ToInt32(Math.Floor(tempAge))

        'Calculate rounded age (Month) based on age year
        If intAgeMonthBD = intAgeMonthAsOf Then
            If intAgeDayAsOf < intAgeDayBD Then
                intAgeYear = intAgeYear - 1
            End If
        End If

        ' The Integer is returned as the String "19" for the example above.
        Return intAgeYear

    End Function

End Class

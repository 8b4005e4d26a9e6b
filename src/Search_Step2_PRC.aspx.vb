' Registers a new person from this content page's form: it validates the input, checks for likely
' existing matches, and otherwise creates the person and stores their attributes. Page_Load
' connects the master page's Search, Add and Update buttons to this page's handlers and fills the
' lists only on the first request. The master's Search button, relabelled "Add", runs
' btnSearch_Click. That handler validates, then calls CheckDuplicate, and either hands the matches
' to the master or falls through to btnAdd_Click. btnAdd_Click creates the person through shared
' helpers, writes one batch of key/value rows to tblAttPersonDetails, and finally asks the master
' to select the new role.
Option Explicit On

Imports System

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Text.RegularExpressions

Imports iControls
Imports PeterBlum.PetersDatePackage
Imports IGWebAppSecure

''' <summary>
''' Content page that expects an FBSearch1 master page, because Page_Load casts Me.Master to that
''' type.
''' </summary>
Public Class Input_PRC
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Master page reference, set on every load; the handlers use it to show duplicates or to
    ''' select the created role.
    ''' </summary>
    Private MP As FBSearch1

    ''' <summary>
    ''' Taken from the GroupID query string and 0 when absent or not a number; it limits the
    ''' contact-person list to roles tagged for that group.
    ''' </summary>
    Private GroupID As Integer
    ''' <summary>
    ''' Current login, defaulting to 0; it is written as CreatedBy on most attribute rows.
    ''' </summary>
    Private CurLoginID As Integer

    ''' <summary>
    ''' The handlers are attached on every request, postbacks included, because handlers added with
    ''' AddHandler are not kept between requests and the button events would otherwise not reach
    ''' this page.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        MP = CType(Me.Master, FBSearch1)
        AddHandler MP.btnMasterSearch.Click, AddressOf btnSearch_Click
        AddHandler MP.btnMasterAdd.Click, AddressOf btnAdd_Click
        AddHandler MP.btnMasterUpdate.Click, AddressOf btnUpdate_Click
        MP.btnMasterSearch.Text = "Add"
        MP.btnMasterSearch.Width = New Unit(70)

        ' The date picker uses the shared DTFI format, so the PRC date is parsed the same way on
        ' every request.
        dtePRCDate.xDateTimeFormatInfo = DTFI

        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        CurLoginID = NZInt(GetCurrentLoginID(), 0)

        lblError.Visible = False
        lblInfo.Visible = False

        ' The lists are filled only on the first request; the onchange hooks call the page's
        ' client-side CheckAge whenever a birthday part changes.
        If Not Page.IsPostBack Then
            ddlBDDay.Attributes.Add("onchange", "CheckAge();")
            iddlBDMonth.Attributes.Add("onchange", "CheckAge();")
            txtBDYear.Attributes.Add("onchange", "CheckAge();")
            Bind_BDMonths()
            Bind_BDDay()

            Bind_Involvement()

            Bind_ContactPerson()
        End If
    End Sub

    ''' <summary>
    ''' Validation runs first, so a form with errors neither queries for duplicates nor creates
    ''' anything; in that case lblError shows the messages that ValidatePage built.
    ''' </summary>
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim ErrCount As Integer = ValidatePage()

        If ErrCount = 0 Then
            ' Any role written to the duplicate table stops the add, and the master is asked to
            ' show results instead; with no matches the person is added straight away.
            If CheckDuplicate() > 0 Then
                MP.ShowResult(Nothing)
            Else
                btnAdd_Click(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The table is rebuilt for this login on each check, so CheckDuplicate must run before
    ''' MP.ShowResult reads it.
    ''' </summary>
    Private Function CheckDuplicate() As Integer
        ' As Input_Member's check: this login's likely duplicates go into tblCtcTempDup, each role with
        ' the weight of its best match (mobile 400, e-mail 350, all three names 300, home/office 250,
        ' two of the names 200). Returns the number of roles written.
        ClearDupRec()
        ' The GROUP BY gives one row per role, so a role matching both on mobile (400) and on
        ' surname plus given name (200) is stored once with 400. The '' guards stop blank form
        ' fields from matching blank columns.
        Dim Sql As String = "INSERT INTO tblCtcTempDup (LoginID, RoleID, DispOrder) SELECT @L, RoleID, MAX(W) FROM (" &
            "SELECT RoleID, 400 AS W FROM vwCtcPRoles WHERE @M <> '' AND Mobile = @M UNION ALL " &
            "SELECT RoleID, 350 FROM vwCtcPRoles WHERE @E <> '' AND (Email1 = @E OR Email2 = @E) UNION ALL " &
            "SELECT RoleID, 300 FROM vwCtcPRoles WHERE @F <> '' AND @S <> '' AND @C <> '' AND FirstName = @F AND LastName = @S AND MiddleName = @C UNION ALL " &
            "SELECT RoleID, 250 FROM vwCtcPRoles WHERE (@H <> '' AND Tel1 = @H) OR (@O <> '' AND Tel2 = @O) UNION ALL " &
            "SELECT RoleID, 200 FROM vwCtcPRoles WHERE (@S <> '' AND ((FirstName = @F AND LastName = @S) OR (MiddleName = @C AND LastName = @S))) OR (@F <> '' AND FirstName = @F AND MiddleName = @C)" &
            ") D GROUP BY RoleID"
        Using Conn As New System.Data.SqlClient.SqlConnection(ConnStr), Cmd As New System.Data.SqlClient.SqlCommand(Sql, Conn)
            Cmd.Parameters.AddWithValue("@L", NZInt(GetCurrentLoginID(), 0))
            ' Phones are reduced to digits, the same form in which btnAdd_Click stores them, so
            ' the equality tests compare like with like.
            Cmd.Parameters.AddWithValue("@M", CleanPhoneNumbers(txtMobile.Text))
            Cmd.Parameters.AddWithValue("@E", Trim(txtEmail.Text))
            Cmd.Parameters.AddWithValue("@F", Trim(txtGivenName.Text))
            Cmd.Parameters.AddWithValue("@S", Trim(txtSurname.Text))
            Cmd.Parameters.AddWithValue("@C", Trim(txtChristianName.Text))
            Cmd.Parameters.AddWithValue("@H", CleanPhoneNumbers(txtHome.Text))
            Cmd.Parameters.AddWithValue("@O", CleanPhoneNumbers(txtOffice.Text))
            Conn.Open()
            ' ExecuteNonQuery returns the rows inserted, which is one per matched role, so 0 means
            ' no likely duplicate.
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' Strips every non-digit; for example "+65 9123-4567" becomes "6591234567", and input with no
    ''' digits becomes "".
    ''' </summary>
    Private Function CleanPhoneNumbers(ByVal Phone As String) As String

        Dim str As String
        str = Regex.Replace(Phone, "[^0-9]", "")
        Return str

    End Function

    ''' <summary>
    ''' Reached either from btnSearch_Click when no duplicates exist or directly from the master's
    ''' Add button, so it runs its own validation.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        lblError.Visible = True
        lblError.Text = ""

        Dim ErrCount As Integer
        Dim ErrMsg As String = ""

        Dim PersonRoleContactID As Integer
        Dim FullName As String

        ErrCount = 0
        Dim Queries As String = String.Empty

        ' Surname first, then the given and Christian names, each joined with a space only if
        ' present; for example "Tan", "Mei" and "" give "Tan Mei".
        FullName = IIf(Len(txtSurname.Text) > 0, txtSurname.Text, "") & IIf(Len(txtGivenName.Text) > 0, " " & txtGivenName.Text, "") & IIf(Len(txtChristianName.Text) > 0, " " & txtChristianName.Text, "")

        ErrCount = ValidatePage()
        If ErrCount = 0 Then
            ' A result greater than 0 is treated as the new role's ID, which keys every attribute
            ' row below; the helpers report their messages through ErrMsg.
            PersonRoleContactID = CreatePersonRoleContact2(Nothing, txtGivenName.Text, txtChristianName.Text, txtSurname.Text, Nothing, FullName, rblGender.SelectedValue.ToString, ddlBDDay.SelectedItem.Text, iddlBDMonth.SelectedValue.ToString, txtBDYear.Text, Nothing, Nothing, "Default", Nothing, Nothing, Nothing, Nothing, Nothing, CleanPhoneNumbers(txtHome.Text), CleanPhoneNumbers(txtOffice.Text), Nothing, CleanPhoneNumbers(txtMobile.Text), txtEmail.Text, Nothing, Nothing, Nothing, Nothing, ErrMsg, PersonRoleContactReturn.RoleID)

            If PersonRoleContactID > 0 Then
                ' NRIC is saved by its own call, outside the batched statement built below.
                If Len(txtNRIC.Text) > 0 Then AddRoleData(PersonRoleContactID, "NRIC", txtNRIC.Text, ErrMsg)

                ' Each checkbox becomes a row keyed by its caption, with the value CStr(Checked),
                ' which is "True" or "False". A caption change therefore changes the stored key.
                Queries = "INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                                " VALUES(" & _
                                NZInt(PersonRoleContactID, 0) & ", " & _
                                SQLQuotes2(cbPreBeliever.Text, DBType.DBStringN) & ", " & _
                                SQLQuotes2(CStr(cbPreBeliever.Checked), DBType.DBStringN) & ", " & _
                                SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                                NZInt(CurLoginID, 0) & ")"

                Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2(cbPRC.Text, DBType.DBStringN) & ", " & _
                               SQLQuotes2(CStr(cbPRC.Checked), DBType.DBStringN) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                ' The PRC date row is written only when PRC is ticked; ValidatePage has already
                ' required a usable date in that case.
                If cbPRC.Checked Then Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2("PRC Date", DBType.DBStringN) & ", " & _
                               SQLQuotes2(dtePRCDate.xDate, DBType.DBDate) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2(cbSeeker.Text, DBType.DBStringN) & ", " & _
                               SQLQuotes2(CStr(cbSeeker.Checked), DBType.DBStringN) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2(cbNuture.Text, DBType.DBStringN) & ", " & _
                               SQLQuotes2(CStr(cbNuture.Checked), DBType.DBStringN) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2(cbNotContact.Text, DBType.DBStringN) & ", " & _
                               SQLQuotes2(CStr(cbNotContact.Checked), DBType.DBStringN) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                ' Index 0 is skipped; Bind_ContactPerson populates the list with "--SG Member--"
                ' as its prompt, so only a real member's RoleID is stored.
                If iddlContactPerson.SelectedIndex <> 0 Then
                    Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                                      " VALUES(" & _
                                      NZInt(PersonRoleContactID, 0) & ", " & _
                                      SQLQuotes2("Contact Person", DBType.DBStringN) & ", " & _
                                      NZInt(iddlContactPerson.SelectedValue, 0) & ", " & _
                                      SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                                      NZInt(CurLoginID, 0) & ")"
                End If

                Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                               " VALUES(" & _
                               NZInt(PersonRoleContactID, 0) & ", " & _
                               SQLQuotes2("Remarks", DBType.DBStringN) & ", " & _
                               SQLQuotes2(txtRemarks.Text, DBType.DBStringN) & ", " & _
                               SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                               NZInt(CurLoginID, 0) & ")"

                ' Every involvement option gets a row, including unticked ones (value "False"), so
                ' the stored set mirrors the whole checklist.
                For Each li As ListItem In icblInvolvement.Items
                    Queries = Queries & "; INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy)" & _
                                      " VALUES(" & _
                                      NZInt(PersonRoleContactID, 0) & ", " & _
                                      SQLQuotes2(li.Text, DBType.DBStringN) & ", " & _
                                      SQLQuotes2(CStr(li.Selected), DBType.DBStringN) & ", " & _
                                      SQLQuotes2(Date.Now, DBType.DBDateTime) & ", " & _
                                      NZInt(GetCurrentLoginID(), 0) & ")"
                Next

                ' All the INSERTs are joined with "; " and sent as one statement; a result of 0 or
                ' less is reported as a failure to save.
                If NZInt(ExecSQLNonQuery(Queries, 240, False, ""), 0) <= 0 Then
                    lblError.Text &= "Unable to save person details.<br>"
                    ErrCount += 1
                End If
            Else
                lblError.Text &= "Unable to create person.<br>"
                ErrCount += 1
            End If

            lblError.Text &= "<br>"

            ' Errors are shown in a script alert using ErrMsg from the helpers, while lblError
            ' holds this page's messages; on success the master moves to the new role.
            If ErrCount > 0 Then
                JSAlert(Me.Page, ErrMsg)
            Else
                MP.SelectRole(PersonRoleContactID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Has no body, so the master's Update button does nothing on this page.
    ''' </summary>
    Protected Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    ''' <summary>
    ''' Resets lblError and collects every failing rule as an HTML line; the return value is the
    ''' number of failures, and 0 means the form may be saved.
    ''' </summary>
    Private Function ValidatePage() As Integer
        lblError.Visible = True
        lblError.Text = ""

        Dim ErrCount As Integer = 0
        Dim Email As Match

        ' At least one of the three name fields must be non-empty; the others may stay blank.
        If Not (Len(txtSurname.Text) > 0 Or Len(txtGivenName.Text) > 0 Or Len(txtChristianName.Text) > 0) Then
            lblError.Text &= "You must enter in at least 1 name field.<br>"
            ErrCount += 1
        End If

        If Len(txtBDYear.Text) > 0 Then
            ' Any non-numeric year, "Year" included, adds this message.
            If Not IsNumeric(txtBDYear.Text) And (Not txtBDYear.Text = "" Or Not txtBDYear.Text = "Year") Then
                lblError.Text &= "Invalid birthday year.<br>"
                ErrCount += 1
            End If
            If IsNumeric(txtBDYear.Text) And (Not txtBDYear.Text = "" Or Not txtBDYear.Text = "Year") Then
                ' A numeric year must be four characters starting with 1 or 2: "1985" passes,
                ' while "985" or "3000" fail.
                If Not (Len(txtBDYear.Text) = 4 And InStr("12", Left(txtBDYear.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtBDYear.Text)) Then
                    lblError.Text &= "Invalid birthday year.<br>"
                    ErrCount += 1
                End If
            End If
            If IsNumeric(txtBDYear.Text) Then
                ' The future check is separate, so "3000" counts twice (format and future), while
                ' "2999" fails only here.
                If NZInt(txtBDYear.Text, 0) > Year(Now) Then
                    lblError.Text &= "Invalid birthday year (cannot be in the future).<br>"
                    ErrCount += 1
                End If
            End If
        End If

        If Len(txtHome.Text) > 0 Then
            ' The raw text is checked before any cleaning, so "91234567" passes while "9123 4567"
            ' (nine characters) and "51234567" fail.
            If Not (Len(txtHome.Text) = 8 And InStr("689", Left(txtHome.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtHome.Text)) Then
                lblError.Text &= "Invalid Tel 1 No.  (8 digits starting with 6, 8 or 9)<BR>"
                ErrCount += 1
            End If
        End If

        If Len(txtOffice.Text) > 0 Then
            If Not (Len(txtOffice.Text) = 8 And InStr("689", Left(txtOffice.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtOffice.Text)) Then
                lblError.Text &= "Invalid Tel 2 No. (8 digits starting with 6, 8 or 9)<BR>"
                ErrCount += 1
            End If
        End If

        If Len(txtMobile.Text) > 0 Then
            If Not (Len(txtMobile.Text) = 8 And InStr("689", Left(txtMobile.Text, 1), CompareMethod.Text) > 0 And IsNumeric(txtMobile.Text)) Then
                lblError.Text &= "Invalid Mobile No (8 digits starting with 6, 8 or 9)<BR>"
                ErrCount += 1
            End If
        End If

        If cbPRC.Checked Then
            ' A ticked PRC box needs both picker text and a parsed date other than
            ' DateTime.MinValue, which is the value the picker holds when nothing valid was
            ' parsed.
            If Not (Len(Trim(dtePRCDate.Text)) > 0 And dtePRCDate.xDate <> DateTime.MinValue) Then
                lblError.Text &= "Please input valid PRC date.<br>"
                ErrCount += 1
            End If
        End If

        If Len(txtEmail.Text) > 0 Then
            Email = Regex.Match(txtEmail.Text, "\w+([-+.']\w+)*@\w+([-.]\w+)*\.\w+([-.]\w+)*")
            If Email.Success = False Then
                lblError.Text &= "Please enter valid email address (example: abc@domain.com).<br>"
                ErrCount += 1
            End If
        End If
        lblError.Text &= "<br>"

        Return ErrCount
    End Function

    ''' <summary>
    ''' The option captions become ItemKey values in btnAdd_Click, so the Description column decides
    ''' the stored keys; no prompt item is added.
    ''' </summary>
    Private Sub Bind_Involvement()

        icblInvolvement.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'Involvement' ORDER BY DispOrder ASC"
        icblInvolvement.ConnectionString = ConnStr
        icblInvolvement.DataTextField = "Description"
        icblInvolvement.DataValueField = "LookupKey"
        icblInvolvement.Populate(False, "", "")

    End Sub

    ''' <summary>
    ''' The month's LookupKey, not its caption, is what btnAdd_Click passes on as the birth month.
    ''' </summary>
    Private Sub Bind_BDMonths()

        iddlBDMonth.SQLString = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'MonthOfYear' ORDER BY DispOrder ASC"
        iddlBDMonth.ConnectionString = ConnStr
        iddlBDMonth.DataTextField = "Description"
        iddlBDMonth.DataValueField = "LookupKey"
        iddlBDMonth.Populate(True, "--Month--", "")
    End Sub

    Private Sub Bind_ContactPerson()

        ' GroupID is concatenated only after NZInt, so the SQL receives a number. Roles tagged for
        ' the group are listed once each, and the subquery gives a name only to roles without an
        ' Organisation.
        iddlContactPerson.SQLString = "SELECT DISTINCT a.RoleID, (SELECT DisplayName FROM vwCtcPRoles WHERE Organisation IS NULL AND RoleID = a.RoleID) DisplayName FROM tblCtcRoleTags a INNER JOIN tblCtcGroupRoles b ON b.TagName = a.TagName WHERE b.GroupID = " & NZInt(GroupID, 0)
        iddlContactPerson.ConnectionString = ConnStr
        iddlContactPerson.DataTextField = "DisplayName"
        iddlContactPerson.DataValueField = "RoleID"
        iddlContactPerson.Populate(True, "--SG Member--", "")

    End Sub

    ''' <summary>
    ''' The first item is "--Day--", and btnAdd_Click passes SelectedItem.Text, so that text is
    ''' passed when no day is chosen; otherwise "1" to "31" is passed.
    ''' </summary>
    Private Sub Bind_BDDay()

        ddlBDDay.Items.Add("--Day--")

        For i As Integer = 1 To 31
            ddlBDDay.Items.Add(i.ToString)
        Next

    End Sub

End Class

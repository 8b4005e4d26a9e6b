' Registers new people from a data-entry form, but first looks for existing contacts that resemble
' the entry. The master page's search button, relabelled "Add", drives the flow. btnSearch_Click
' runs ValidatePage, then CheckDuplicate writes scored candidate RoleIDs into tblCtcTempDup for
' the current login. A positive result hands control to MP.ShowResult; otherwise btnAdd_Click
' creates the contact through CreatePersonRoleContact2 and records one involvement row per
' checkbox. Lookup lists are filled only on the first request, while handlers and the client
' script are attached on every request.
Imports IGWebAppSecure.Main
Imports iControls
Imports System.Text.RegularExpressions
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' Runs under an FBSearch1 master page, which supplies the Search, Add and Update buttons and the
''' result display that this page drives; lblError collects HTML error lines from ValidatePage and
''' btnAdd_Click.
''' </summary>
Public Class Input_Member
    Inherits System.Web.UI.Page

    Protected WithEvents divInfo As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents lblError As Global.System.Web.UI.WebControls.Label
    Protected WithEvents lblInfo As Global.System.Web.UI.WebControls.Label
    Protected WithEvents divBody As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents txtSurname As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtGivenName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtChristianName As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents rblGender As Global.System.Web.UI.WebControls.RadioButtonList
    ''' <summary>
    ''' Holds a "--Day--" prompt at index 0 followed by 1 to 31, so the selected index equals the
    ''' day number.
    ''' </summary>
    Protected WithEvents ddlBDDay As Global.System.Web.UI.WebControls.DropDownList
    Protected WithEvents iddlBDMonth As Global.iControls.iDropDownList
    Protected WithEvents txtBDYear As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' AgeCheck selects items by position 0 to 5, so the AgeBracket lookup rows, in DispOrder, must
    ''' run from youngest to oldest and number at least six.
    ''' </summary>
    Protected WithEvents irblAgeBracker As Global.iControls.iRadioButtonList
    Protected WithEvents txtMobile As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtHome As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtOffice As Global.System.Web.UI.WebControls.TextBox
    Protected WithEvents txtEmail As Global.System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Every item, checked or not, becomes one tblAttPersonDetails row in btnAdd_Click.
    ''' </summary>
    Protected WithEvents icblInvolvement As Global.iControls.iCheckBoxList

    ''' <summary>
    ''' Reassigned on every load; the implicit cast throws if the page runs under a master of
    ''' another type.
    ''' </summary>
    Private MP As FBSearch1

    Dim GroupID As Integer
    Dim CurLoginID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Startup scripts are not kept across postbacks, so this runs on each request rather than
        ' only on the first.
        cJSIDInit()

        MP = Master
        ' Handlers added with AddHandler are not remembered between requests; wiring them in Load,
        ' before postback events fire, lets the master's button clicks reach this page.
        AddHandler MP.btnMasterSearch.Click, AddressOf btnSearch_Click
        AddHandler MP.btnMasterAdd.Click, AddressOf btnAdd_Click
        AddHandler MP.btnMasterUpdate.Click, AddressOf btnUpdate_Click
        ' The search button doubles as this page's Add action and is routed to btnSearch_Click, so
        ' the duplicate check comes before any insert.
        MP.btnMasterSearch.Text = "Add"
        MP.btnMasterSearch.Width = 70

        GroupID = NZInt(Request.QueryString("GroupID"), 0)
        CurLoginID = NZInt(GetCurrentLoginID(), 0)

        lblError.Visible = False
        lblInfo.Visible = False

        ' List items filled here are restored from view state on postbacks, so they are not
        ' rebound.
        If Page.IsPostBack = False Then

            ' The registered cJSIDInit call passes these same controls' client IDs to the browser
            ' script, and CheckAge runs whenever any of the three birth fields changes.
            ddlBDDay.Attributes.Add("onchange", "CheckAge();")
            iddlBDMonth.Attributes.Add("onchange", "CheckAge();")
            txtBDYear.Attributes.Add("onchange", "CheckAge();")

            ' Bind_BDMonths fills irblAgeBracker and Bind_AgeBracket fills iddlBDMonth; each of
            ' these four calls fills a different control, so their order does not matter.
            Bind_BDMonths()
            Bind_AgeBracket()
            Bind_BDDay()
            Bind_Involvement()

        End If

    End Sub
    ''' <summary>
    ''' Emits a browser call to cJSIDInit with the client IDs of the day, month, year and
    ''' age-bracket controls, each passed through ScriptQuotes before being placed inside single
    ''' quotes; the fixed key means it is emitted at most once per response.
    ''' </summary>
    Private Sub cJSIDInit()
        ' cascading js declare

        Page.ClientScript.RegisterStartupScript(Me.GetType(), "cJSIDInit", "cJSIDInit('" & ScriptQuotes(ddlBDDay.ClientID) & "','" & ScriptQuotes(iddlBDMonth.ClientID) & "','" & ScriptQuotes(txtBDYear.ClientID) & "','" & ScriptQuotes(irblAgeBracker.ClientID) & "');", True)

    End Sub
    ''' <summary>
    ''' Does nothing when validation reports any error. Otherwise, a positive result from
    ''' CheckDuplicate shows the candidates through MP.ShowResult, and zero goes straight to
    ''' btnAdd_Click, which validates again.
    ''' </summary>
    Protected Sub btnSearch_Click(ByVal sender As Object, ByVal e As EventArgs)
        If ValidatePage() = 0 Then
            If CheckDuplicate() > 0 Then
                MP.ShowResult(Nothing)
            Else
                btnAdd_Click(sender, e)
            End If
        End If


    End Sub
    ''' <summary>
    ''' Builds one batch of INSERT SELECT statements that copy matching RoleIDs from vwCtcPRoles
    ''' into tblCtcTempDup under the current login, each tagged with a DispOrder score: mobile 400,
    ''' email 350, full name 300, home or office 250, two names 200, one name 100. ClearDupRec runs
    ''' before anything is built. Every statement skips RoleIDs already stored for this login, and
    ''' the statements run from highest score down, so a role matching several rules keeps only its
    ''' highest score. The caller treats a returned value above zero as duplicates found.
    ''' </summary>
    Private Function CheckDuplicate() As Integer
        Dim X As Integer
        ClearDupRec()
        Dim Query01 As String = ""
        Dim Query02 As String = ""
        Dim Query04 As String = ""
        Dim QueryPartial As String
        Dim QueryEnd As String
        ' The name rules depend on how many trimmed names are filled. All three add the 300 and
        ' 200 statements, exactly two add only the 200 statement, and exactly one adds a 100
        ' statement on that field alone.
        If Len(Trim(txtGivenName.Text)) > 0 And Len(Trim(txtSurname.Text)) > 0 And Len(Trim(txtChristianName.Text)) > 0 Then
            ' Check Name 100%
            Query01 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
            Query01 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 300 & " FROM vwCtcPRoles WHERE FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " AND MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"

            ' Check Name 50%
            Query02 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
            ' SQL binds AND tighter than OR, so the parenthesised condition means any two of the
            ' three names match together: given and surname, Christian and surname, or given and
            ' Christian.
            Query02 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 200 & " FROM vwCtcPRoles WHERE (FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " OR MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & " AND LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " OR FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & ") AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"

        ElseIf (Len(Trim(txtGivenName.Text)) > 0 And Len(Trim(txtSurname.Text)) > 0) Or (Len(Trim(txtGivenName.Text)) > 0 And Len(Trim(txtChristianName.Text)) > 0) Or (Len(Trim(txtChristianName.Text)) > 0 And Len(Trim(txtSurname.Text)) > 0) Then
            ' Check Name 50%
            Query02 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
            Query02 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 200 & " FROM vwCtcPRoles WHERE (FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " OR MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & " AND LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " OR FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & ") AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"

        ElseIf Len(Trim(txtGivenName.Text)) + Len(Trim(txtSurname.Text)) + Len(Trim(txtChristianName.Text)) > 0 Then
            ' Only one name is filled here, so the first non-empty field, checked in the order
            ' given name, surname, Christian name, picks the column compared.
            If Len(Trim(txtGivenName.Text)) > 0 Then
                Query04 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
                Query04 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 100 & " FROM vwCtcPRoles WHERE FirstName = " & SQLQuotes2(Trim(txtGivenName.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
            ElseIf Len(Trim(txtSurname.Text)) > 0 Then
                Query04 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
                Query04 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 100 & " FROM vwCtcPRoles WHERE LastName = " & SQLQuotes2(Trim(txtSurname.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
            Else
                Query04 += "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) "
                Query04 += "SELECT " & GetCurrentLoginID() & ", RoleID, " & 100 & " FROM vwCtcPRoles WHERE MiddleName = " & SQLQuotes2(Trim(txtChristianName.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
            End If
        End If

        ' Check mobile number
        Dim Query05 As Object
        ' Phones are compared as digits only, so an entry of 02-123-4567 is looked up as 021234567
        ' in Mobile.
        If Len(CleanPhoneNumbers(txtMobile.Text)) > 0 Then
            Query05 = "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) " & "SELECT " & GetCurrentLoginID() & ", RoleID, " & 400 & " FROM vwCtcPRoles WHERE Mobile = " & SQLQuotes2(CleanPhoneNumbers(txtMobile.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
        Else
            Query05 = ""
        End If

        Dim Query06 As String
        ' check email address
        If Len(Trim(txtEmail.Text)) > 0 Then
            ' The trimmed email is matched against both stored email columns.
            Query06 = "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) " & "SELECT " & GetCurrentLoginID() & ", RoleID, " & 350 & " FROM vwCtcPRoles WHERE (Email1 = " & SQLQuotes2(Trim(txtEmail.Text), DBType.DBStringN) & " OR Email2 = " & SQLQuotes2(Trim(txtEmail.Text), DBType.DBStringN) & ") AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
        Else
            Query06 = ""
        End If
        ' Query05, Query06 and Query01 hold the 400, 350 and 300 statements; their position in the
        ' batch decides which score a role keeps.
        QueryPartial = Query05 & Query06 & Query01

        Dim Query03 As Object
        ' check Home
        If Len(CleanPhoneNumbers(txtHome.Text)) > 0 Then
            Query03 = "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) " & "SELECT " & GetCurrentLoginID() & ", RoleID, " & 250 & " FROM vwCtcPRoles WHERE Tel1 = " & SQLQuotes2(CleanPhoneNumbers(txtHome.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
        Else
            Query03 = ""
        End If

        ' check Office
        If Len(CleanPhoneNumbers(txtOffice.Text)) > 0 Then
            ' Appends to the home statement, so home and office share the 250 score, and a role
            ' matching both is stored once.
            Query03 &= "INSERT INTO tblCtcTempDup(LoginID, RoleID, DispOrder) " & "SELECT " & GetCurrentLoginID() & ", RoleID, " & 250 & " FROM vwCtcPRoles WHERE Tel2 = " & SQLQuotes2(CleanPhoneNumbers(txtOffice.Text), DBType.DBStringN) & " AND RoleID NOT IN (SELECT RoleID FROM tblCtcTempDup WHERE LoginID = " & GetCurrentLoginID() & ");"
        End If

        ' The final order is 400, 350, 300, 250, 200, 100, and reordering these pieces would let a
        ' weaker rule claim a role first. Through btnSearch_Click, ValidatePage has already
        ' required surname, given name and mobile digits, so the mobile statement and at least the
        ' 200 name statement are always present.
        QueryEnd = QueryPartial & Query03 & Query02 & Query04
        X = ExecSQLNonQuery(QueryEnd, 240, False, "")
        Return X
    End Function

    ''' <summary>
    ''' Strips every character except ASCII digits, so 02-123-4567 becomes 021234567; text with no
    ''' digits becomes empty, which callers treat as not supplied.
    ''' </summary>
    Private Function CleanPhoneNumbers(Phone As String) As String
        Return Regex.Replace(Phone, "[^0-9]", "")
    End Function

    ''' <summary>
    ''' Creates the person and their involvement rows, with dim_index counting failures. On any
    ''' failure, the strJSAlertMsg passed to CreatePersonRoleContact2 is shown as a browser alert;
    ''' otherwise MP.SelectRole receives the new RoleID.
    ''' </summary>
    Protected Sub btnAdd_Click(ByVal sender As Object, ByVal e As EventArgs)
        Dim dim_index As Integer
        Dim NewRoleID As Integer
        Dim strJSAlertMsg As String = ""


        lblError.Visible = True
        lblError.Text = ""

        dim_index = 0

        Dim _LongQuery As String = String.Empty

        Dim FullName As String
        ' Puts the surname first and adds a space before each later part only when that part is
        ' present, so surname S and given name G with no Christian name give "S G".
        FullName = IIf(Len(txtSurname.Text) > 0, txtSurname.Text, "") & IIf(Len(txtGivenName.Text) > 0, " " & txtGivenName.Text, "") & IIf(Len(txtChristianName.Text) > 0, " " & txtChristianName.Text, "")
        ' Runs validation again, so a call from btnSearch_Click repeats the checks already made
        ' and resets lblError.
        If ValidatePage() = 0 Then

            ' Phone numbers are passed as digits only. The day argument is the dropdown text,
            ' which ValidatePage has ensured is 1 to 31 rather than the prompt, and the month is
            ' the chosen item's lookup key. The final argument asks for the new RoleID to be
            ' returned.
            NewRoleID = CreatePersonRoleContact2(Nothing, txtGivenName.Text, Nothing, txtSurname.Text, Nothing, FullName, rblGender.SelectedValue.ToString, ddlBDDay.SelectedItem.Text, iddlBDMonth.SelectedValue.ToString, txtBDYear.Text, Nothing, Nothing, "Default", Nothing, Nothing, Nothing, Nothing, Nothing, CleanPhoneNumbers(txtHome.Text), CleanPhoneNumbers(txtOffice.Text), Nothing, CleanPhoneNumbers(txtMobile.Text), txtEmail.Text, Nothing, Nothing, Nothing, Nothing, strJSAlertMsg, PersonRoleContactReturn.RoleID)

            If NewRoleID > 0 Then
                ' ItemKey is the item's display text, and ItemValue is the string True or False
                ' from CStr of Selected.
                For Each myInvolvement As ListItem In icblInvolvement.Items

                    ' Each statement is prefixed with a "; " separator, so the batch text begins
                    ' with one before the first INSERT.
                    _LongQuery &= "; " & _
                                   "INSERT INTO tblAttPersonDetails(RoleID, ItemKey, ItemValue, CreatedDate, CreatedBy) " & _
                                   "VALUES(" & _
                                       NZInt(NewRoleID, 0) & ", " & _
                                   SQLQuotes2(myInvolvement.Text, DBType.DBStringN) & ", " & _
                                   SQLQuotes2(CStr(myInvolvement.Selected), DBType.DBStringN) & ", " & _
                                   SQLQuotes2(Now(), DBType.DBDateTime) & ", " & _
                                       NZInt(GetCurrentLoginID, 0) & _
                                   ")"
                Next

                ' A result of zero or less counts as a failure here and adds a message.
                If NZInt(ExecSQLNonQuery(_LongQuery, 240, False, ""), 0) <= 0 Then
                    lblError.Text += "Unable to save attendance person details.<br>"
                    dim_index += 1
                End If
            Else
                dim_index += 1
            End If



            lblError.Text += "<br>"

            If dim_index > 0 Then
                JSAlert(Me.Page, strJSAlertMsg)
            Else
                MP.SelectRole(NewRoleID)

            End If


        End If
    End Sub

    Protected Sub btnUpdate_Click(ByVal sender As Object, ByVal e As EventArgs)

    End Sub
    ''' <summary>
    ''' Returns the number of problems found, with 0 meaning valid, and rewrites lblError with one
    ''' HTML line per problem. Format checks apply only to filled fields, and the required checks
    ''' follow. For example, an empty surname with no gender chosen returns 2 and lists both
    ''' messages.
    ''' </summary>
    Private Function ValidatePage() As Integer

        lblError.Visible = True
        lblError.Text = ""
        Dim dim_index As Integer = 0


        If Len(txtSurname.Text) > 0 Then
            ' Names may hold only ASCII letters, spaces, apostrophes and periods, so accented
            ' letters and hyphens fail.
            Dim m As Match = Regex.Match(txtSurname.Text, "^[a-zA-Z '.]*$")
            If Not m.Success Then
                lblError.Text += "Surname must be characters.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtGivenName.Text) > 0 Then
            Dim m As Match = Regex.Match(txtGivenName.Text, "^[a-zA-Z '.]*$")
            If Not m.Success Then
                lblError.Text += "Given name must be characters.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtChristianName.Text) > 0 Then
            Dim m As Match = Regex.Match(txtChristianName.Text, "^[a-zA-Z '.]*$")
            If Not m.Success Then
                lblError.Text += "Christian name must be characters.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtBDYear.Text) > 0 Then
            ' This accepts four-digit years from 1900 to 2999. An empty year is allowed.
            Dim m As Match = Regex.Match(txtBDYear.Text, "^19[0-9]{2}$|^2[0-9]{3}$")
            If Not m.Success Then
                lblError.Text += "Birth year must be numeric value between 1900 & 2999.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtMobile.Text) > 0 Then
            ' Mobile, home and office share this character rule, checked on the raw text before
            ' digits are stripped.
            Dim m As Match = Regex.Match(txtMobile.Text, "^[0-9-()]*$")
            If Not m.Success Then
                lblError.Text += "Mobile Number must be numeric value and '(', ')', '-' characters.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtHome.Text) > 0 Then
            Dim m As Match = Regex.Match(txtHome.Text, "^[0-9-()]*$")
            If Not m.Success Then
                lblError.Text += "Home Number must be numeric value and '(', ')', '-' characters.<br>"
                dim_index += 1
            End If
        End If

        If Len(txtOffice.Text) > 0 Then
            Dim m As Match = Regex.Match(txtOffice.Text, "^[0-9-()]*$")
            If Not m.Success Then
                lblError.Text += "Office Number must be numeric value and '(', ')', '-' characters.<br>"
                dim_index += 1
            End If
        End If

        '  lastname firstname must be specified

        If Len(txtSurname.Text) <= 0 Then
            ' The Christian name has no required check here, only the format check above.
            lblError.Text += "Please fill in surname field.<br>"
            dim_index += 1
        End If

        If Len(txtGivenName.Text) <= 0 Then
            lblError.Text += "Please fill in given name field.<br>"
            dim_index += 1
        End If

        ' Index 0 is the prompt entry in both birth dropdowns; the birth year has no required
        ' check.
        If ddlBDDay.SelectedIndex = 0 Then
            lblError.Text += "Please select birthday.<br>"
            dim_index += 1
        End If

        If iddlBDMonth.SelectedIndex = 0 Then
            lblError.Text += "Please select birth month.<br>"
            dim_index += 1
        End If

        ' Only the digits count here, so input such as "()-" is treated as empty.
        If Len(CleanPhoneNumbers(txtMobile.Text)) <= 0 Then
            lblError.Text += "Please fill in mobile number.<br>"
            dim_index += 1
        End If

        ' SelectedIndex is -1 when no gender option is chosen.
        If rblGender.SelectedIndex = -1 Then
            lblError.Text += "Please select gender.<br>"
            dim_index += 1
        End If

        lblError.Text += "<br>"

        Return dim_index
    End Function
    ''' <summary>
    ''' Pads one-digit day and month parts and parses the result exactly with en-US rules, so day 5,
    ''' month 3 and year 1990 become 03/05/1990 00:00:00. ParseExact throws if the year is not four
    ''' digits or the date does not exist. The computed age then picks an age bracket by position.
    ''' </summary>
    Private Function AgeCheck(ByVal bdday As String, ByVal bdmonth As String, ByVal bdyear As String) As Boolean
        If Len(bdday) < 2 Then
            bdday = "0" & bdday
        End If
        If Len(bdmonth) < 2 Then
            bdmonth = "0" & bdmonth
        End If
        Dim ymd As IFormatProvider
        ymd = New CultureInfo("en-US", True)
        Dim theDateTime As DateTime
        Dim date1 As String = bdmonth & "/" & bdday & "/" & bdyear & " 00:00:00"
        theDateTime = DateTime.ParseExact(date1, "MM/dd/yyyy HH:mm:ss", ymd, Globalization.DateTimeStyles.NoCurrentDateDefault)

        Dim i As Integer
        For i = 0 To irblAgeBracker.Items.Count - 1

            ' Ages map to brackets in whole years: under 18 is item 0, 19 to 25 item 1, 26 to 36
            ' item 2, 37 to 45 item 3, 46 to 55 item 4, and over 55 item 5.
            If GetAge(theDateTime, #1/1/1700#) < 18 Then

                irblAgeBracker.Items.Item(0).Selected = True

            ElseIf GetAge(theDateTime, #1/1/1700#) > 18 And GetAge(theDateTime, #1/1/1700#) <= 25 Then

                irblAgeBracker.Items.Item(1).Selected = True

            ElseIf GetAge(theDateTime, #1/1/1700#) > 25 And GetAge(theDateTime, #1/1/1700#) <= 36 Then

                irblAgeBracker.Items.Item(2).Selected = True

            ElseIf GetAge(theDateTime, #1/1/1700#) > 36 And GetAge(theDateTime, #1/1/1700#) <= 45 Then
                irblAgeBracker.Items.Item(3).Selected = True

            ElseIf GetAge(theDateTime, #1/1/1700#) > 45 And GetAge(theDateTime, #1/1/1700#) <= 55 Then
                irblAgeBracker.Items.Item(4).Selected = True

            ElseIf GetAge(theDateTime, #1/1/1700#) > 55 Then
                irblAgeBracker.Items.Item(5).Selected = True

            End If


        Next
    End Function
    ''' <summary>
    ''' Counts whole years from calendar month boundaries, then subtracts one when both dates fall
    ''' in the same month and the as-of day is earlier. Born 20 March 1990 and measured on 10 March
    ''' 2020 gives 360 months, 30 years, then 29; measured on 25 March, it stays 30. The result is
    ''' returned as a String, which the callers' numeric comparisons convert back.
    ''' </summary>
    Public Function GetAge(ByVal Birthdate As Date, Optional ByVal AsOf As Date = #1/1/1700#) As String
        If AsOf = "#1/1/1700#" Then
            AsOf = Date.Now
        End If
        Dim D1 As Integer
        Dim M1 As Integer
        Dim DoB As Long
        Dim DoA As Long
        Dim intMonthDiff As Integer
        Dim dblYears As Decimal

        Dim intYears As Integer

        DoB = DatePart(DateInterval.Day, Birthdate)


        DoA = DatePart(DateInterval.Day, AsOf)

        M1 = DatePart(DateInterval.Month, Birthdate)

        D1 = DatePart(DateInterval.Month, AsOf)

        ' DateDiff by month counts the month boundaries crossed and ignores the day, which is why
        ' the same-month day correction below is needed.
        intMonthDiff = DateDiff(DateInterval.Month, Birthdate, AsOf)

        dblYears = intMonthDiff / 12

        intYears = Math.Floor(dblYears)

        If M1 = D1 AndAlso DoA < DoB Then intYears = intYears - 1

        Return intYears
    End Function
    ''' <summary>
    ''' Fills the birth-month dropdown (text Description, value LookupKey) from MonthOfYear lookup
    ''' rows in DispOrder; its selected value is the month btnAdd_Click passes on.
    ''' </summary>
    Private Sub Bind_AgeBracket()
        Dim S As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'MonthOfYear' ORDER BY DispOrder ASC"
        iddlBDMonth.SQLString = S
        iddlBDMonth.ConnectionString = ConnStr
        iddlBDMonth.DataTextField = "Description"
        iddlBDMonth.DataValueField = "LookupKey"
        iddlBDMonth.Populate(True, "--Month--", "")
    End Sub
    ''' <summary>
    ''' Fills the involvement checkboxes from Involvement lookup rows; each item's Description text
    ''' becomes an ItemKey in btnAdd_Click.
    ''' </summary>
    Private Sub Bind_Involvement()
        Dim S As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'Involvement' ORDER BY DispOrder ASC"
        icblInvolvement.SQLString = S
        icblInvolvement.ConnectionString = ConnStr
        icblInvolvement.DataTextField = "Description"
        icblInvolvement.DataValueField = "LookupKey"
        icblInvolvement.Populate(False, "", "")
    End Sub
    ''' <summary>
    ''' Fills the age bracket radio list from AgeBracket lookup rows, whose DispOrder decides which
    ''' bracket each position in AgeCheck selects.
    ''' </summary>
    Private Sub Bind_BDMonths()
        Dim S As String = "SELECT LookupKey, Description FROM tblCtcLookup WHERE LookupCat = N'AgeBracket' ORDER BY DispOrder ASC"
        irblAgeBracker.SQLString = S
        irblAgeBracker.ConnectionString = ConnStr
        irblAgeBracker.DataTextField = "Description"
        irblAgeBracker.DataValueField = "LookupKey"
        irblAgeBracker.Populate(False, "", "")
    End Sub

    ''' <summary>
    ''' Item text and value are the same string, and btnAdd_Click reads the text as the day.
    ''' </summary>
    Private Sub Bind_BDDay()
        Dim X As Integer

        ddlBDDay.Items.Add("--Day--")

        For X = 1 To 31
            ddlBDDay.Items.Add(X.ToString)
        Next
    End Sub


End Class

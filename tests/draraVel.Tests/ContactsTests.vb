Public Class ContactsTests
    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim dt = WebApp.Query(sql, args)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>Adds a person through AddNewPerson.aspx and returns the new PersonID.</summary>
    Private Shared Function AddPerson(app As WebApp, name As String, Optional org As String = "") As Integer
        app.Get("AddNewPerson.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}, {"txtOrganisation", org}}, "btnSave")
        Return CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0", name))
    End Function

    ''' <summary>The posted name of a control in the grid row that shows the given text (other tests add fields and groups).</summary>
    Private Shared Function InRow(html As String, grid As String, control As String, text As String) As String
        Return Regex.Matches(html, "<tr.*?</tr>", RegexOptions.Singleline).Cast(Of Match)().Where(Function(r) r.Value.Contains(text)).
            Select(Function(r) Regex.Match(r.Value, "name=""(" & grid & "\$ctl\d+\$" & control & ")""").Groups(1).Value).First(Function(n) n <> "")
    End Function

    <Fact>
    Public Sub C04_AddNewPersonSavesPersonRolesFieldAndGroup()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim notes = InRow(app.Get("AddNewPerson.aspx"), "dgField", "txtTxt", ">Notes<")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {
            {"txtDisplayName", "Alice " & u}, {"txtFirstName", "Alice"}, {"txtLastName", u}, {"rblSex", "F"},
            {"txtPMobile", "9" & u.GetHashCode().ToString().Substring(1, 7)}, {"txtPEmail", u & "@example.com"},
            {"txtOrganisation", "Acme " & u}, {"txtDesignation", "CEO"},
            {notes, "note " & u}, {"dgTags$ctl03$cbxTag", "on"}}, "btnSave")
        Assert.Contains("Record successfully saved.", html)
        Dim pid = CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0 AND Sex = 'F'", "Alice " & u))
        Dim roles = WebApp.Query("SELECT RoleID, Organisation, Email1 FROM tblCtcRoles WHERE PersonID = @p0 ORDER BY RoleID", pid)
        Assert.Equal(2, roles.Rows.Count)
        Assert.Equal(u & "@example.com", roles.Rows(0)("Email1"))
        Assert.Equal("Acme " & u, roles.Rows(1)("Organisation"))
        ' Fields and groups go on the last role made: the organisation role.
        Assert.Equal("note " & u, Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Notes'", roles.Rows(1)("RoleID")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", roles.Rows(1)("RoleID"))))
    End Sub

    <Fact>
    Public Sub C05_DuplicatePersonIsListedAndPickedForTheOpener()
        Dim app = New WebApp().Login()
        Dim name = "Dup " & Uniq()
        Dim pid = AddPerson(app, name)
        app.Get("AddNewPerson.aspx?Tid=txtTo&hid=hTo&lid=hLid")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}, "btnSave")
        Assert.Contains("ParticularsSummary.aspx?PID=" & pid, html)
        Assert.Contains("btnSaveAnyway", html)
        html = app.PostBack(New Dictionary(Of String, String) From {{"dgDupRec$ctl01$cbxPick", "on"}}, Nothing, "dgDupRec$ctl01$cbxPick")
        Assert.Contains("[""txtTo""].value = '" & name & ", Personal'", html)
        Assert.Contains("window.close()", html)
        ' Save Anyway still creates the second person.
        app.Get("AddNewPerson.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}, "btnSave")
        Assert.Contains("Record successfully saved.", app.PostBack(Nothing, "btnSaveAnyway"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE DisplayName = @p0", name)))
    End Sub

    <Fact>
    Public Sub C04_OrganisationDetailsWithoutOrganisationAndFutureBirthYearAreRefused()
        Dim app = New WebApp().Login()
        Dim name = "Bad " & Uniq()
        app.Get("AddNewPerson.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtDesignation", "CEO"}, {"txtBirthdayYY", "2999"}}, "btnSave")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE DisplayName = @p0", name)))
    End Sub

    <Fact>
    Public Sub C01_AddNewOrganisationSavesItsThreeRoles()
        Dim app = New WebApp().Login()
        Dim org = "Globex " & Uniq()
        app.Get("AddNewOrg.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {
            {"txtOrganisation", org}, {"txtMEmail", "info@example.com"}, {"txtSCity", "Ship City"}, {"dgTags$ctl03$cbxTag", "on"}}, "btnSave")
        Assert.Contains("Record successfully saved.", html)
        Dim pid = CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0 AND EntityType = 'O'", org))
        Dim roles = WebApp.Query("SELECT RoleID, Organisation, Email1, City FROM tblCtcRoles WHERE PersonID = @p0 ORDER BY RoleID", pid)
        Assert.Equal({"Main", "Ship To", "Bill To"}, roles.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("Organisation"))).ToArray())
        Assert.Equal("Ship City", roles.Rows(1)("City"))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", roles.Rows(0)("RoleID"))))
    End Sub

    <Fact>
    Public Sub C11_PersonDetailsSavesParticularsAndRejectsAFutureYear()
        Dim app = New WebApp().Login()
        Dim name = "Pd " & Uniq()
        Dim pid = AddPerson(app, name)
        Assert.Contains(name, app.Get("PersonDetails.aspx?PID=" & pid))
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name & " B"}, {"rblSex", "M"}, {"ddlBirthdayMM", "3"}, {"txtBirthdayYY", "1990"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Dim row = WebApp.Query("SELECT Sex, BirthdayMM, BirthdayYY FROM tblCtcPersons WHERE PersonID = @p0", pid).Rows(0)
        Assert.Equal("M", row("Sex"))
        Assert.Equal(1990, CInt(row("BirthdayYY")))
        ' Once modified, the page still opens and shows the age.
        Assert.Contains("Current Age:", app.Get("PersonDetails.aspx?PID=" & pid))
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtBirthdayYY", "2999"}}, "btnSave")
        Assert.Contains("WOW! You actually can predict", html)
        Assert.Equal(1990, CInt(Scalar("SELECT BirthdayYY FROM tblCtcPersons WHERE PersonID = @p0", pid)))
    End Sub

    <Fact>
    Public Sub C15_PersonalContactDetailsAreSaved()
        Dim app = New WebApp().Login()
        Dim pid = AddPerson(app, "Pr " & Uniq())
        app.Get("PRoleDetails.aspx?PID=" & pid)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtAddress", "1 Main St"}, {"txtCity", "Springfield"}, {"txtMobile", "98765432"}, {"hHaveChanged", "1"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Dim row = WebApp.Query("SELECT Address, City, Mobile FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation IS NULL", pid).Rows(0)
        Assert.Equal("Springfield", row("City"))
        Assert.Equal("98765432", row("Mobile"))
    End Sub

    <Fact>
    Public Sub C26_C27_C16_FieldsAndGroupsAddedInPopupsAreEditedAndRemovedOnTheRole()
        Dim app = New WebApp().Login()
        Dim pid = AddPerson(app, "Fg " & Uniq())
        Dim rid = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0", pid))
        ' NewField lists Date Joined, Membership Type, Notes, NRIC.
        Dim fields = app.Get("NewField.aspx?RoleID=" & rid)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{InRow(fields, "dgField", "txtDte", ">Date Joined<"), "5 Jan 2020"}, {InRow(fields, "dgField", "txtTxt", ">NRIC<"), "s1234567d"}}, "btnAddField")
        Assert.Contains("hRefresh').value = 1", html)
        Assert.Equal("S1234567D", Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'NRIC'", rid))
        ' NewTag lists the masked group names and stores the real one.
        Dim tags = app.Get("NewTag.aspx?RoleID=" & rid)
        Assert.Contains("draraVel (Admin)", tags)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(tags, "dgTags", "cbxTag", ">draraVel (Admin)<"), "on"}}, "btnAddTag")
        Assert.Equal("ORG1 (Admin)", Scalar("SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @p0", rid))
        ' On PRoleDetails: a wrong NRIC check letter is refused, then the field and the group are removed.
        app.Get("PRoleDetails.aspx?PID=" & pid)
        html = app.PostBack(New Dictionary(Of String, String) From {{"dgField$ctl02$txtTxt", "S1234567A"}}, "btnFieldSave")
        Assert.Contains("Invalid NRIC Data Type(NRIC/FIN expected).", html)
        Assert.Equal("S1234567D", Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'NRIC'", rid))
        app.PostBack(Nothing, Nothing, "dgField$ctl01$ctl01")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Date Joined'", rid)))
        app.PostBack(Nothing, Nothing, "dgTag$ctl01$ctl00")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
    End Sub

    <Fact>
    Public Sub C20_C21_OrganisationRoleIsEditedAddedAndDeleted()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim pid = AddPerson(app, "Or " & u, "Acme " & u)
        app.Get("ORoleDetails.aspx?PID=" & pid)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDesignation", "CTO"}, {"hHaveChanged", "1"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Assert.Equal("CTO", Scalar("SELECT Designation FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Acme " & u))
        ' A new role needs an organisation; a bad e-mail is refused too.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlOrganisations", "-1"}}, Nothing, "ddlOrganisations")
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", ""}, {"txtEmail1", "no-mail"}}, "btnSave")
        Assert.Contains("Organisation is required", html)
        Assert.Contains("Invalid e-mail.", html)
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", "Initech " & u}, {"txtEmail1", ""}, {"hOrgChanged", "1"}}, "btnSave")
        Assert.Contains("New organisation record added successfully.", html)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Initech " & u)))
        Assert.Contains("Record deleted successfully.", app.PostBack(Nothing, "btnDeleteRole"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Initech " & u)))
    End Sub

    <Fact>
    Public Sub C33_C34_SummariesShowEachRole()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim pid = AddPerson(app, "Sm " & u, "Acme " & u)
        Dim html = app.Get("ParticularsSummary.aspx?PID=" & pid)
        Assert.Contains("Sm " & u, html)
        Assert.Contains("Acme " & u, html)
        html = app.Get("MobileParticularsSummary.aspx?PID=" & pid)
        Assert.Contains("data-role=""listview""", html)
        Assert.Contains("Last Name: Sm " & u, html)
        Assert.Contains("Could not find person (PersonID 0).", app.Get("MobileParticularsSummary.aspx?PID=0"))
    End Sub
End Class

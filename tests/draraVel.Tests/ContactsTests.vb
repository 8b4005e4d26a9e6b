''' <summary>
''' End-to-end tests of the contact pages, run through a logged-in WebApp client. Each test requests
''' a page, posts its form back, then checks both the reply HTML and the rows read back with
''' WebApp.Query. Tests Get a page before posting to it, and later posts act on that same page
''' state. A post names either a button or, for grid links and autopostback controls, the control
''' that raises the postback. Uniq and Letters give each run fresh names, so lookups by name in the
''' shared database find only this run's rows. AddPerson, NewOrg, BasicAdd and AddGroup set up
''' records, and InRow finds generated grid control names by the text shown in their row.
''' </summary>
Public Class ContactsTests
    ''' <summary>
    ''' Takes the first 8 of the 32 hex digits of a fresh GUID, so results contain only 0-9 and a-f.
    ''' Tests append it to names, e-mails and group names so that rows left by earlier runs are not
    ''' matched.
    ''' </summary>
    Private Shared Function Uniq() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Private Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Dim dt = WebApp.Query(sql, args)
        Return If(dt.Rows.Count = 0, Nothing, dt.Rows(0)(0))
    End Function

    ''' <summary>Adds a person through AddNewPerson.aspx and returns the new PersonID.</summary>
    Private Shared Function AddPerson(app As WebApp, name As String, Optional org As String = "") As Integer
        ' Only display name, last name and organisation are filled, and the organisation defaults
        ' to an empty string. The tests that pass one later select the role whose Organisation
        ' equals it.
        Return app.AddPerson(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}, {"txtOrganisation", org}})
    End Function

    ''' <summary>The posted name of a control in the grid row that shows the given text (other tests add fields and groups).</summary>
    Friend Shared Function InRow(html As String, grid As String, control As String, text As String) As String
        ' Cuts the HTML into table rows with a non-greedy match, where Singleline lets a row span
        ' lines, and keeps the rows containing the text. From those it takes the first name
        ' attribute shaped grid$ctlNN$control. Example: a row holding ">Notes<" and
        ' name="dgField$ctl04$txtTxt" gives dgField$ctl04$txtTxt. Callers pass the label with its
        ' angle brackets so it cannot match inside a longer label. If no kept row yields a name,
        ' First throws and the test fails.
        Return Regex.Matches(html, "<tr.*?</tr>", RegexOptions.Singleline).Cast(Of Match)().Where(Function(r) r.Value.Contains(text)).
            Select(Function(r) Regex.Match(r.Value, "name=""(" & grid & "\$ctl\d+\$" & control & ")""").Groups(1).Value).First(Function(n) n <> "")
    End Function

    ''' <summary>
    ''' The Notes box name is read from the blank page first because its ctl number depends on the
    ''' field list. The tag checkbox is addressed by its fixed grid position ctl03 instead. The
    ''' person is then found by display name together with sex F, so the lookup also proves the
    ''' radio value was saved.
    ''' </summary>
    <Fact>
    Public Sub C04_AddNewPersonSavesPersonRolesFieldAndGroup()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim notes = InRow(app.Get("AddNewPerson.aspx"), "dgField", "txtTxt", ">Notes<")
        ' The mobile is "9" followed by characters 1 to 7 of the hash text, which skips the first
        ' character (the minus sign when the hash is negative). The unique u in the e-mail and
        ' organisation lets each role row be told apart.
        Dim html = app.PostBack(New Dictionary(Of String, String) From {
            {"txtDisplayName", "Alice " & u}, {"txtFirstName", "Alice"}, {"txtLastName", u}, {"rblSex", "F"},
            {"txtPMobile", "9" & u.GetHashCode().ToString().Substring(1, 7)}, {"txtPEmail", u & "@example.com"},
            {"txtOrganisation", "Acme " & u}, {"txtDesignation", "CEO"},
            {notes, "note " & u}, {"dgTags$ctl03$cbxTag", "on"}}, "btnSave")
        Assert.Contains("Record successfully saved.", html)
        Dim pid = CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0 AND Sex = 'F'", "Alice " & u))
        ' Ordering by RoleID puts the personal role first and the organisation role second. The
        ' indexes below depend on that order: the personal e-mail is on row 0 and the organisation
        ' name on row 1.
        Dim roles = WebApp.Query("SELECT RoleID, Organisation, Email1 FROM tblCtcRoles WHERE PersonID = @p0 ORDER BY RoleID", pid)
        Assert.Equal(2, roles.Rows.Count)
        Assert.Equal(u & "@example.com", roles.Rows(0)("Email1"))
        Assert.Equal("Acme " & u, roles.Rows(1)("Organisation"))
        ' Fields and groups go on the last role made: the organisation role.
        Assert.Equal("note " & u, Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Notes'", roles.Rows(1)("RoleID")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", roles.Rows(1)("RoleID"))))
    End Sub

    ''' <summary>
    ''' The first Get opens the page as a picker for an opener, giving the names of the opener's
    ''' text box and hidden fields in Tid, hid and lid. The later plain Get starts a page with no
    ''' opener for the Save Anyway run.
    ''' </summary>
    <Fact>
    Public Sub C05_DuplicatePersonIsListedAndPickedForTheOpener()
        Dim app = New WebApp().Login()
        Dim name = "Dup " & Uniq()
        Dim pid = AddPerson(app, name)
        app.Get("AddNewPerson.aspx?Tid=txtTo&hid=hTo&lid=hLid")
        ' Posting the exact name of an existing person does not save. The reply lists the match
        ' with a link to its summary and offers btnSaveAnyway.
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}, "btnSave")
        Assert.Contains("ParticularsSummary.aspx?PID=" & pid, html)
        Assert.Contains("btnSaveAnyway", html)
        ' No button is named. The pick checkbox itself is the postback source, and the reply
        ' script fills the opener's txtTo with "name, Personal" and closes the window.
        html = app.PostBack(New Dictionary(Of String, String) From {{"dgDupRec$ctl01$cbxPick", "on"}}, Nothing, "dgDupRec$ctl01$cbxPick")
        Assert.Contains("[""txtTo""].value = '" & name & ", Personal'", html)
        Assert.Contains("window.close()", html)
        ' Save Anyway still creates the second person.
        app.Get("AddNewPerson.aspx")
        ' This post only raises the duplicate list again. The next post sends no fields and
        ' presses Save Anyway on that page state, so the count becomes 2: the first person plus
        ' the forced copy.
        app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}, "btnSave")
        Assert.Contains("Record successfully saved.", app.PostBack(Nothing, "btnSaveAnyway"))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE DisplayName = @p0", name)))
    End Sub

    ''' <summary>
    ''' Random.Next(9999999) returns 0 to 9999998, so tel lies between 60000000 and 69999998. The
    ''' first organisation stores it as its first phone. The second is posted with another unique
    ''' name and the number only as its second phone, so the phone is the one thing the two share.
    ''' </summary>
    <Fact>
    Public Sub C02_OrganisationSharingOnlyAPhoneNumberIsListedAsALikelyDuplicate()
        Dim app = New WebApp().Login()
        Dim tel = CStr(60000000 + New Random().Next(9999999)), org = "Initech " & Uniq()
        app.Get("AddNewOrg.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", org}, {"txtMTel1", tel}}, "btnSave")
        app.Get("AddNewOrg.aspx")
        ' the second phone is weighed as a phone (40), so one matching number still reaches the 10% list mark
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", "Umbrella " & Uniq()}, {"txtMTel2", tel}}, "btnSave")
        ' The dgDupRec id shows the duplicate grid was rendered. The first organisation's unique
        ' name shows it is one of the listed rows.
        Assert.Contains("id=""dgDupRec""", html)
        Assert.Contains(org, html)
    End Sub

    ''' <summary>
    ''' One post breaks four rules at once: a designation with no organisation, year 2999, a
    ''' malformed website, and mismatched passwords with login ticked. The reply must carry every
    ''' message, so the page reports all errors together rather than stopping at the first.
    ''' </summary>
    <Fact>
    Public Sub C04_OrganisationDetailsWithoutOrganisationAndFutureBirthYearAreRefused()
        Dim app = New WebApp().Login()
        Dim name = "Bad " & Uniq()
        app.Get("AddNewPerson.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtDesignation", "CEO"}, {"txtBirthdayYY", "2999"},
            {"txtPWebsite", "not a site"}, {"cbxLogin", "on"}, {"txtUsername", "u" & Uniq()}, {"txtPwd", "secret1"}, {"txtCfmPwd", "secret2"}}, "btnSave")
        Assert.Contains("Organisation is required for the organisation details entered.", html)
        Assert.Contains("Invalid birthday year.", html)
        Assert.Contains("Invalid website.", html)
        Assert.Contains("The passwords do not match.", html)
        ' The count uses the display name from the first post; 0 shows that neither refused post
        ' saved a person.
        Assert.Contains("Display Name is not entered.", app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", ""}}, "btnSave"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE DisplayName = @p0", name)))
    End Sub

    <Fact>
    Public Sub C04_AnApostropheInTheNameKeepsTheDefaultDisplayNameOffer()
        Dim app = New WebApp().Login()
        app.Get("AddNewPerson.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtFirstName", "Al"}, {"txtLastName", "O'Neil"}}, "btnSave")
        Assert.Contains("document.getElementById('txtDisplayName').value = 'Al O\u0027Neil';", html)
    End Sub

    ''' <summary>
    ''' The first post gives an organisation of a single space, which must count as empty. Its ship
    ''' city is set to the unique name, so the count by City proves that post stored nothing. A
    ''' website with spaces is refused, while a dotted one with a path and no scheme is later stored
    ''' exactly as entered.
    ''' </summary>
    <Fact>
    Public Sub C01_AddNewOrganisationSavesItsThreeRoles()
        Dim app = New WebApp().Login()
        Dim org = "Globex " & Uniq()
        app.Get("AddNewOrg.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", " "}, {"txtMEmail", "info@example.com"}, {"txtSCity", org}, {"txtMWebsite", "www example com"}}, "btnSave")
        Assert.Contains("Organisation is required", html)
        Assert.Contains("Invalid website.", html)
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE City = @p0", org)))
        html = app.PostBack(New Dictionary(Of String, String) From {
            {"txtOrganisation", org}, {"txtMEmail", "info@example.com"}, {"txtSCity", "Ship City"}, {"txtMWebsite", "www.example.com/about"}, {"dgTags$ctl03$cbxTag", "on"}}, "btnSave")
        Assert.Contains("Record successfully saved.", html)
        Dim pid = CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0 AND EntityType = 'O'", org))
        ' ISNULL shows the main role's NULL organisation as '-', so the three roles in RoleID
        ' order read main, Ship To, Bill To. The ship city is on row 1, and the website and the
        ' ticked tag are on the main role, row 0.
        Dim roles = WebApp.Query("SELECT RoleID, ISNULL(Organisation, '-') AS Organisation, Email1, City FROM tblCtcRoles WHERE PersonID = @p0 ORDER BY RoleID", pid)
        Assert.Equal({"-", "Ship To", "Bill To"}, roles.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("Organisation"))).ToArray())
        Assert.Equal("Ship City", roles.Rows(1)("City"))
        Assert.Equal("www.example.com/about", Scalar("SELECT Website1 FROM tblCtcRoles WHERE RoleID = @p0", roles.Rows(0)("RoleID")))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", roles.Rows(0)("RoleID"))))
    End Sub

    ''' <summary>
    ''' The edit renames the person and sets sex M, month 3 and year 1990, but only sex and year are
    ''' read back. The second post sends just year 2999, which is refused, and the stored year stays
    ''' 1990.
    ''' </summary>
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

    ''' <summary>
    ''' The address is posted with hHaveChanged set to 1, as in every role-detail save here. The
    ''' personal role is the one whose Organisation is NULL.
    ''' </summary>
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

    ''' <summary>
    ''' Field box names on NewField come from InRow because their ctl numbers follow the list. NRIC
    ''' is posted in lower case and read back in upper case, so the page upper-cases it before
    ''' storing. The reply sets the hidden hRefresh field to 1.
    ''' </summary>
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
        ' On PRoleDetails the positions are fixed: ctl02 is taken as the NRIC row and ctl01 as
        ' Date Joined, matching the order the two fields were added. The refused value leaves the
        ' stored NRIC unchanged.
        html = app.PostBack(New Dictionary(Of String, String) From {{"dgField$ctl02$txtTxt", "S1234567A"}}, "btnFieldSave")
        Assert.Contains("Invalid NRIC Data Type(NRIC/FIN expected).", html)
        Assert.Equal("S1234567D", Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'NRIC'", rid))
        ' Both deletes send no fields and no button, only the grid control as the postback source.
        ' dgField$ctl01$ctl01 removes Date Joined, and dgTag$ctl01$ctl00 removes the role's only
        ' group.
        app.PostBack(Nothing, Nothing, "dgField$ctl01$ctl01")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Date Joined'", rid)))
        app.PostBack(Nothing, Nothing, "dgTag$ctl01$ctl00")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
    End Sub

    ''' <summary>
    ''' Opened with PID alone, ORoleDetails shows the organisation role AddPerson created. The
    ''' designation is checked on the row matched by person and that organisation.
    ''' </summary>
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
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", ""}, {"txtEmail1", "no-mail"}, {"txtWebsite1", "http://"}}, "btnSave")
        Assert.Contains("Organisation is required", html)
        Assert.Contains("Invalid e-mail.", html)
        Assert.Contains("Invalid website.", html)
        ' The valid post clears e-mail and website and sets hOrgChanged to 1. The Delete that
        ' follows removes the role the page now shows, the new one, so its count drops back to 0.
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", "Initech " & u}, {"txtEmail1", ""}, {"txtWebsite1", ""}, {"hOrgChanged", "1"}}, "btnSave")
        Assert.Contains("New organisation record added successfully.", html)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Initech " & u)))
        Assert.Contains("Record deleted successfully.", app.PostBack(Nothing, "btnDeleteRole"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Initech " & u)))
    End Sub

    ''' <summary>
    ''' Both summaries are opened for the same person and organisation role. The mobile version
    ''' renders a jQuery Mobile listview and labels fields, such as "Last Name:". PID 0 matches no
    ''' person and must produce a message naming that id.
    ''' </summary>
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

    ''' <summary>
    ''' The regex captures the URL that the confirm's OK branch navigates to; it is relative, so it
    ''' is resolved against LastUrl. If the pattern misses, the capture is empty, the Uri resolves
    ''' to the current page, and the LastUrl check fails.
    ''' </summary>
    <Fact>
    Public Sub C28_C30_NewGroupOpensItsDetailsPageWhereFieldsAreLinked()
        Dim app = New WebApp().Login()
        Dim g = "Grp " & Uniq()
        app.Get("EditTagName.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtTagName", g}, {"txtDispOrder", "7"}}, "btnSave")
        Assert.Equal(7, CInt(Scalar("SELECT DispOrder FROM tblCtcTagNames WHERE TagName = @p0", g)))
        ' The admin holds Security on the new group, so the confirm offers its details page (Admin=1).
        html = app.Get(New Uri(New Uri(app.LastUrl), Regex.Match(html, "confirm\('Contact Group Added Successfully[^)]*\)\) \{window\.location\.href='([^']*)'").Groups(1).Value).ToString())
        Assert.Contains("EditTagNameDetails.aspx?TN=", app.LastUrl)
        Assert.Contains(g, html)
        ' Ticking Notes on the details page links that field to the group as a row in
        ' tblCtcTagFieldNames.
        html = app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgFieldNames", "cbxField", ">Notes<"), "on"}}, "btnSave")
        Assert.Contains("Contact Group Updated Successfully", html)
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcTagFieldNames WHERE TagName = @p0 AND FieldName = 'Notes'", g)))
    End Sub

    ''' <summary>
    ''' The group name contains a space, so it is escaped for the TN value. DO passes the current
    ''' order 3, and the edit post changes only txtDispOrder, from 3 to 9.
    ''' </summary>
    <Fact>
    Public Sub C29_GroupDisplayOrderIsChanged()
        Dim app = New WebApp().Login()
        Dim g = "Grp " & Uniq()
        app.Get("EditTagName.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtTagName", g}, {"txtDispOrder", "3"}}, "btnSave")
        app.Get("EditTagName.aspx?TN=" & Uri.EscapeDataString(g) & "&DO=3")
        Assert.Contains("Contact Group Updated Successfully", app.PostBack(New Dictionary(Of String, String) From {{"txtDispOrder", "9"}}, "btnSave"))
        Assert.Equal(9, CInt(Scalar("SELECT DispOrder FROM tblCtcTagNames WHERE TagName = @p0", g)))
    End Sub

    ''' <summary>
    ''' Switching ddlSecType to TagName by autopostback loads the permission rows for groups. Save
    ''' as template stores them under the name in hNewTemplateName, which is also the TemplateID
    ''' queried below. Permission rows are found by their label through InRow.
    ''' </summary>
    <Fact>
    Public Sub C31_C32_TemplateIsSavedAsNewNameUpdatedAndDeleted()
        Dim app = New WebApp().Login()
        Dim t = "Tpl" & Uniq()
        app.Get("TemplateSecurity.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"ddlSecType", "TagName"}}, Nothing, "ddlSecType")
        Assert.Contains(">Security<", html)
        html = app.PostBack(New Dictionary(Of String, String) From {{"hNewTemplateName", t}, {InRow(html, "dgPermission", "txtTarget", ">Security<"), "u{bob}"}}, "btnSaveAsTemplate")
        Assert.Contains(t & " Saved Successfully", html)
        ' Each lower permission gets the higher one's target appended.
        Assert.Equal("*;u{bob}", Scalar("SELECT Target FROM tblCtcTemplateSecurity WHERE TemplateID = @p0 AND Type = 'TagName' AND Permission = 2", t))
        ' Giving Edit its own target replaces the "*" at permission 2, and the Security target is
        ' still appended after it. Delete removes the template's rows of every type, as the final
        ' count checks.
        html = app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgPermission", "txtTarget", ">Edit<"), "u{carl}"}}, "btnSaveTemplate")
        Assert.Equal("u{carl};u{bob}", Scalar("SELECT Target FROM tblCtcTemplateSecurity WHERE TemplateID = @p0 AND Type = 'TagName' AND Permission = 2", t))
        Assert.Contains("is deleted successfully", app.PostBack(Nothing, "btnDeleteTemplate"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcTemplateSecurity WHERE TemplateID = @p0", t)))
    End Sub

    ''' <summary>
    ''' The bytes of the base64 literal are posted as me.png through the upload control's button and
    ''' file input. Success shows as a positive InfoID on the personal role. The thumbnail link is
    ''' then taken from the reloaded page, and fetching it must return bytes with an image content
    ''' type.
    ''' </summary>
    <Fact>
    Public Sub C12_PhotoIsUploadedToThePersonalRoleAndShownAgain()
        Dim app = New WebApp().Login()
        Dim pid = AddPerson(app, "Ph " & Uniq())
        app.Get("PersonDetails.aspx?PID=" & pid)
        Dim png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP4//8/AAX+Av6n1qS2AAAAAElFTkSuQmCC")
        app.PostBackFile(Nothing, "qafImgPhoto$btnUpload", "qafImgPhoto$file", "me.png", png)
        Dim info = CInt(Scalar("SELECT InfoID FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation IS NULL", pid))
        Assert.True(info > 0)
        Dim html = app.Get("PersonDetails.aspx?PID=" & pid)
        Dim src = Regex.Match(html, "iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx\?fileid=(\d+)")
        Assert.True(src.Success)
        ' The thumbnail of the stored photo comes back as an image.
        Assert.True(app.Download(src.Value).Length > 0)
        Assert.StartsWith("image/", app.LastContentType)
    End Sub

    ''' <summary>
    ''' Runs on both organisation-role pages, opened with PID and RID, after seeding a Notes field
    ''' and the Admin group through the popups. The field edit finds its box with InRow on the role
    ''' page. The group is the grid's only row, so its Delete is ctl01$ctl00.
    ''' </summary>
    <Theory>
    <InlineData("ORoleDetails.aspx")>
    <InlineData("ORoleDetails2.aspx")>
    Public Sub C22_C24_FieldAndGroupOnAnOrganisationRoleAreEditedAndRemoved(page As String)
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim pid = AddPerson(app, "Og " & u, "Acme " & u)
        Dim rid = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Acme " & u))
        Dim html = app.Get("NewField.aspx?RoleID=" & rid)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgField", "txtTxt", ">Notes<"), "hello"}}, "btnAddField")
        html = app.Get("NewTag.aspx?RoleID=" & rid)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgTags", "cbxTag", ">draraVel (Admin)<"), "on"}}, "btnAddTag")
        html = app.Get(page & "?PID=" & pid & "&RID=" & rid)
        Assert.Contains("draraVel (Admin)", html)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgField", "txtTxt", ">Notes<"), "bye"}}, "btnFieldSave")
        Assert.Equal("bye", Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Notes'", rid))
        app.PostBack(Nothing, Nothing, "dgTag$ctl01$ctl00")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
    End Sub

    ''' <summary>
    ''' On the split-address page only parts 1, 2 and 4 are posted, then read back by column index.
    ''' Adding a role follows the same steps as C20: -1 in ddlOrganisations, a refused empty
    ''' organisation, a valid one with hOrgChanged, then Delete of that new role.
    ''' </summary>
    <Fact>
    Public Sub C23_C24_SplitAddressIsSavedAndARoleIsAddedAndDeleted()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim pid = AddPerson(app, "Os " & u, "Acme " & u)
        app.Get("ORoleDetails2.aspx?PID=" & pid)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtAddrP1", "10"}, {"txtAddrP2", "Main Rd"}, {"txtAddrP4", "Tower"}, {"hHaveChanged", "1"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Dim row = WebApp.Query("SELECT AddrP1, AddrP2, AddrP4 FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Acme " & u).Rows(0)
        Assert.Equal({"10", "Main Rd", "Tower"}, {row(0), row(1), row(2)})
        app.PostBack(New Dictionary(Of String, String) From {{"ddlOrganisations", "-1"}}, Nothing, "ddlOrganisations")
        Assert.Contains("Organisation is required", app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", ""}}, "btnSave"))
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", "Initech " & u}, {"hOrgChanged", "1"}}, "btnSave")
        Assert.Contains("New organisation record added successfully.", html)
        Assert.Contains("Record deleted successfully.", app.PostBack(Nothing, "btnDeleteRole"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Initech " & u)))
    End Sub

    ''' <summary>
    ''' The NotEqual check first shows the organisation role is not yet the default, so the later
    ''' Equal proves DefaultRole set it. Here the group is added through the page's group-role
    ''' picker rather than the NewTag popup.
    ''' </summary>
    <Fact>
    Public Sub C25_RoleIsEditedAndMadeTheDefault()
        Dim app = New WebApp().Login()
        Dim u = Uniq()
        Dim pid = AddPerson(app, "Od " & u, "Acme " & u)
        Dim rid = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = @p1", pid, "Acme " & u))
        Assert.NotEqual(rid, CInt(Scalar("SELECT DefaultRoleID FROM tblCtcPersons WHERE PersonID = @p0", pid)))
        app.Get("ORoleDetails2DALVOFEN.aspx?PID=" & pid & "&RID=" & rid)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDesignation", "Boss"}, {"DefaultRole", "on"}, {"hHaveChanged", "1"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Assert.Equal("Boss", Scalar("SELECT Designation FROM tblCtcRoles WHERE RoleID = @p0", rid))
        Assert.Equal(rid, CInt(Scalar("SELECT DefaultRoleID FROM tblCtcPersons WHERE PersonID = @p0", pid)))
        ' A group picked here is stored on the role; its Delete removes it again.
        AddGroup(app, "draraVel (Member)", "ORG1 (Member)")
        Assert.Equal("ORG1 (Member)", Scalar("SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @p0", rid))
        Assert.Contains("draraVel (Member)", app.Get("ORoleDetails2DALVOFEN.aspx?PID=" & pid & "&RID=" & rid))
        app.PostBack(Nothing, Nothing, "dgTag$ctl01$ctl00")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
    End Sub

    ''' <summary>Picks a contact group in the group-role picker and adds it to the page's list (btnsaveroles).</summary>
    Private Shared Function AddGroup(app As WebApp, label As String, tag As String) As String
        ' The autocomplete box carries the shown label, and its hidden field carries the tag that
        ' is actually stored. None of the callers here use the returned reply.
        Return app.PostBack(New Dictionary(Of String, String) From {{"grouproles$actb", label}, {"grouproles$actb$hfld", tag}}, "btnsaveroles")
    End Function

    ''' <summary>
    ''' The group is picked before the refused save and is still stored after the successful one, so
    ''' the picked list survives a refused postback. The main role is found by OrgType 'Main' and
    ''' gets the tag, while the ship city lands on the Ship To role.
    ''' </summary>
    <Fact>
    Public Sub C03_AddNewOrg2SavesThreeRolesWithThePickedGroup()
        Dim app = New WebApp().Login()
        Dim org = "Glx " & Uniq()
        app.Get("AddNewOrg2.aspx")
        AddGroup(app, "draraVel (Member)", "ORG1 (Member)")
        Assert.Contains("Organisation is required", app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", ""}, {"txtSCity", org}}, "btnSave"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoles WHERE City = @p0", org)))
        Assert.Contains("Record successfully saved.", app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", org}, {"txtSCity", "Ship City"}}, "btnSave"))
        Dim pid = CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0 AND EntityType = 'O'", org))
        Dim main = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0 AND OrgType = 'Main'", pid))
        Assert.Equal("ORG1 (Member)", Scalar("SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @p0", main))
        Assert.Equal("Ship City", Scalar("SELECT City FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation = 'Ship To'", pid))
    End Sub

    <Fact>
    Public Sub C06_AddNewPerson2AddsPickedGroupsAndTheGroupsDefaultRole()
        Dim app = New WebApp().Login()
        Dim name = "Np " & Uniq()
        app.Get("AddNewPerson2.aspx")
        AddGroup(app, "draraVel (Admin)", "ORG1 (Admin)")
        AddGroup(app, "draraVel (Leader)", "ORG1 (Leader)")
        ' This list holds only the groups picked on this page: the first row's Delete drops Admin.
        app.PostBack(Nothing, Nothing, "dgcontactgroup$ctl01$ctl00")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", name}, {"txtLastName", name}}, "btnSave")
        Assert.Contains("Record successfully saved.", html)
        ' The Leader role's bitmask has bit 2, so the person joins the group's default role (Member) too.
        Dim tags = WebApp.Query("SELECT T.TagName FROM tblCtcRoleTags T INNER JOIN tblCtcRoles R ON R.RoleID = T.RoleID INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.DisplayName = @p0 ORDER BY T.TagName", name)
        ' Ordering by TagName makes the expected array independent of insertion order. Only these
        ' two tags exist, so Admin, deleted from the pick list, was never stored.
        Assert.Equal({"ORG1 (Leader)", "ORG1 (Member)"}, tags.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>Adds an organisation on AddNewOrg.aspx by its name alone; returns its PersonID.</summary>
    Private Shared Function NewOrg(app As WebApp, org As String) As Integer
        ' Only the name is posted. The PersonID is then found by display name, so a refused save
        ' gives Nothing from Scalar and 0 here.
        app.Get("AddNewOrg.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"txtOrganisation", org}}, "btnSave")
        Return CInt(Scalar("SELECT PersonID FROM tblCtcPersons WHERE DisplayName = @p0", org))
    End Function

    ''' <summary>
    ''' Two details pages edit the same person row. OrganisationDetails saves display name and
    ''' remarks, and the DALVOFEN variant saves last name and writes txtID to EntityKey. Remarks are
    ''' looked up together with the new display name, so one query checks both values.
    ''' </summary>
    <Fact>
    Public Sub C13_C14_OrganisationParticularsAreSaved()
        Dim app = New WebApp().Login()
        Dim org = "Gx " & Uniq()
        Dim pid = NewOrg(app, org)
        app.Get("OrganisationDetails.aspx?PID=" & pid)
        Assert.Contains("Record updated successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", org & " Ltd"}, {"txtRemarks", "rem"}}, "btnSave"))
        Assert.Equal("rem", Scalar("SELECT Remarks FROM tblCtcPersons WHERE PersonID = @p0 AND DisplayName = @p1", pid, org & " Ltd"))
        app.Get("OrganisationDetailsDALVOFEN.aspx?PID=" & pid)
        Assert.Contains("Record updated successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtLastName", org & " Co"}, {"txtID", "UEN" & pid}}, "btnSave"))
        Dim row = WebApp.Query("SELECT LastName, EntityKey FROM tblCtcPersons WHERE PersonID = @p0", pid).Rows(0)
        Assert.Equal({org & " Co", "UEN" & pid}, {row(0), row(1)})
        ' The logo goes to the Main role (the organisation's own role) and is shown again.
        app.Get("OrganisationDetails.aspx?PID=" & pid)
        Dim png = Convert.FromBase64String("iVBORw0KGgoAAAANSUhEUgAAAAEAAAABCAYAAAAfFcSJAAAADUlEQVR42mP4//8/AAX+Av6n1qS2AAAAAElFTkSuQmCC")
        ' The upload reply must not contain the page's retrieval error text. The logo attaches to
        ' the role whose Organisation is NULL, which gets a positive InfoID.
        Assert.DoesNotContain("Error retriving", app.PostBackFile(Nothing, "qafImgPhoto$btnUpload", "qafImgPhoto$file", "logo.png", png))
        Assert.True(CInt(Scalar("SELECT InfoID FROM tblCtcRoles WHERE PersonID = @p0 AND Organisation IS NULL", pid)) > 0)
        Assert.Contains("ThumbnailAccess.aspx?fileid=", app.Get("OrganisationDetails.aspx?PID=" & pid))
        ' The Addresses tab still lists Main first and saves its address (C20).
        Assert.Contains(">Main</option>", app.Get("ORoleDetails.aspx?PID=" & pid))
        Assert.Contains("Record updated successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtCity", "Logo City"}, {"hHaveChanged", "1"}}, "btnSave"))
        Assert.Equal("Logo City", Scalar("SELECT City FROM tblCtcRoles WHERE PersonID = @p0 AND OrgType = 'Main'", pid))
        ' ... and on the split-address variant (C23).
        Assert.Contains(">Main</option>", app.Get("ORoleDetails2.aspx?PID=" & pid))
        Assert.Contains("Record updated successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtCity", "Logo Town"}, {"hHaveChanged", "1"}}, "btnSave"))
        Assert.Equal("Logo Town", Scalar("SELECT City FROM tblCtcRoles WHERE PersonID = @p0 AND OrgType = 'Main'", pid))
    End Sub

    ''' <summary>
    ''' After saving sex F and a birthday of 5 March 1990, the page is fetched fresh, and the
    ''' checked radio and selected month must match the stored values. The day is posted but not
    ''' checked.
    ''' </summary>
    <Fact>
    Public Sub C13_OrganisationDetailsShowsTheStoredSexAndBirthday()
        Dim app = New WebApp().Login()
        Dim org = "Gb " & Uniq()
        Dim pid = NewOrg(app, org)
        app.Get("OrganisationDetails.aspx?PID=" & pid)
        app.PostBack(New Dictionary(Of String, String) From {{"txtDisplayName", org}, {"rblSex", "F"}, {"ddlBirthdayDD", "5"}, {"ddlBirthdayMM", "3"}, {"txtBirthdayYY", "1990"}}, "btnSave")
        Dim html = app.Get("OrganisationDetails.aspx?PID=" & pid)
        Assert.Contains("value=""F"" checked=""checked""", html)
        Assert.Contains("<option selected=""selected"" value=""3"">Mar</option>", html)
    End Sub

    ''' <summary>
    ''' The contact and its info row are inserted in one batch, so the last SCOPE_IDENTITY returns
    ''' the new ContactInfoID. Opening PRoleDetails with Tel and CIID prefills txtTel1. Saving with
    ''' no other fields stores that number on the personal role and writes the role's id into the
    ''' info row.
    ''' </summary>
    <Fact>
    Public Sub C17_UnmatchedMessageIsLinkedToThePersonWithItsNumber()
        Dim app = New WebApp().Login()
        Dim pid = AddPerson(app, "Tl " & Uniq())
        Dim ciid = CInt(WebApp.Query("INSERT INTO tblCtcContact (Subject, Medium) VALUES (N'Incoming call', N'Tel'); INSERT INTO tblCtcContactInfo (ContactID, Status) VALUES (SCOPE_IDENTITY(), 'P'); SELECT CAST(SCOPE_IDENTITY() AS int)").Rows(0)(0))
        Assert.Contains("value=""61234567"" name=""txtTel1""", app.Get("PRoleDetails.aspx?PID=" & pid & "&Tel=61234567&CIID=" & ciid))
        Assert.Contains("hRefresh').value=1", app.PostBack(Nothing, "btnSave"))
        Dim rid = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0 AND Tel1 = '61234567'", pid))
        Assert.Equal(rid, CInt(Scalar("SELECT RoleID FROM tblCtcContactInfo WHERE ContactInfoID = @p0", ciid)))
    End Sub

    ''' <summary>
    ''' Both pages seed a Notes field and the Admin group through the popups, save split-address
    ''' parts, and edit the field using the box name InRow finds in the save reply. They differ only
    ''' in how the group is removed.
    ''' </summary>
    <Theory>
    <InlineData("PRoleDetails3.aspx")>
    <InlineData("draraVel.aspx")>
    Public Sub C18_C19_C37_C38_SplitAddressFieldAndGroupOnThePersonalRole(page As String)
        Dim app = New WebApp().Login()
        Dim pid = AddPerson(app, "P3 " & Uniq())
        Dim rid = CInt(Scalar("SELECT RoleID FROM tblCtcRoles WHERE PersonID = @p0", pid))
        Dim html = app.Get("NewField.aspx?RoleID=" & rid)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgField", "txtTxt", ">Notes<"), "hello"}}, "btnAddField")
        html = app.Get("NewTag.aspx?RoleID=" & rid)
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgTags", "cbxTag", ">draraVel (Admin)<"), "on"}}, "btnAddTag")
        app.Get(page & "?PID=" & pid)
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtAddrP1", "5"}, {"txtAddrP2", "Elm St"}, {"hHaveChanged", "1"}}, "btnSave")
        Assert.Contains("Record updated successfully.", html)
        Assert.Equal("Elm St", Scalar("SELECT AddrP2 FROM tblCtcRoles WHERE RoleID = @p0", rid))
        app.PostBack(New Dictionary(Of String, String) From {{InRow(html, "dgField", "txtTxt", ">Notes<"), "bye"}}, "btnFieldSave")
        Assert.Equal("bye", Scalar("SELECT FieldData FROM tblCtcRoleData WHERE RoleID = @p0 AND FieldName = 'Notes'", rid))
        If page = "PRoleDetails3.aspx" Then
            ' Removing a group asks for a reason (RemoveRoleTag posts the tag in base64 and the reason).
            Dim tag = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("ORG1 (Admin)"))
            ' The argument is the tag in base64, the ChrW(&H2022) separator, then the reason. A
            ' one-space reason counts as none, so the tag stays until the next post gives a real
            ' reason.
            Assert.Contains("Please provide the removal reason", app.PostBack(Nothing, Nothing, "RoleTagRemove", tag & ChrW(&H2022) & " "))
            Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
            app.PostBack(Nothing, Nothing, "RoleTagRemove", tag & ChrW(&H2022) & "moved away")
        Else
            app.PostBack(Nothing, Nothing, "dgTag$ctl01$ctl00")
        End If
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcRoleTags WHERE RoleID = @p0", rid)))
    End Sub

    ''' <summary>
    ''' The window.open calls sit inside HTML attributes, so their quotes are rendered as &amp;#39;.
    ''' The iframe check shows the content frame is on the page.
    ''' </summary>
    <Fact>
    Public Sub C10_ContactHomeOffersNewContactAndNewOrganisation()
        Dim html = New WebApp().Login().Get("ContactHome.aspx")
        Assert.Contains("window.open(&#39;AddNewPerson.aspx&#39;", html)
        Assert.Contains("window.open(&#39;AddNewOrg.aspx&#39;", html)
        Assert.Contains("<iframe id=""ifrContent""", html)
    End Sub

    ''' <summary>Quick-adds a person on BasicAddPerson.aspx; returns the page's answer.</summary>
    Private Shared Function BasicAdd(app As WebApp, last As String, sex As String, mobile As String, Optional tel2 As String = "") As String
        ' Sex takes the radio id rbtnMale or rbtnFemale, or Nothing to post no gender, and tel2
        ' defaults to empty. The first name is always Al, which the duplicate lists below show as
        ' "last Al".
        app.Get("BasicAddPerson.aspx")
        Return app.PostBack(New Dictionary(Of String, String) From {{"txtLastName", last}, {"txtFirstName", "Al"}, {"Sex", sex}, {"txtPMobile", mobile}, {"txtPTel2", tel2}}, "btnSave")
    End Function

    <Fact>
    Public Sub C07_QuickAddSavesANewPersonOrHandsDuplicatesToTheParent()
        Dim app = New WebApp().Login()
        Dim last = "Ba" & Uniq()
        ' The mobile is "8" followed by |hash of last| mod 10,000,000, padded to seven digits; a
        ' hash of 123 gives 80000123. The same person name therefore always gets the same mobile.
        Dim mobile = "8" & CStr(Math.Abs(last.GetHashCode()) Mod 10000000).PadLeft(7, "0"c)
        ' No gender: the code's own message.
        Assert.Contains("Gender Required", BasicAdd(app, last, Nothing, mobile))
        ' The male add is saved and the reply calls parent.doCancel(); the join on last name and
        ' mobile confirms sex M was stored.
        Assert.Contains("parent.doCancel()", BasicAdd(app, last, "rbtnMale", mobile))
        Assert.Equal("M", Scalar("SELECT P.Sex FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE P.LastName = @p0 AND R.Mobile = @p1", last, mobile))
        ' A female with the same name and mobile is handed to the parent as duplicates. The person
        ' count stays 1, so she is not saved as a person yet.
        Assert.Contains("parent.showDuplicates()", BasicAdd(app, last, "rbtnFemale", mobile))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE LastName = @p0", last)))
    End Sub

    <Fact>
    Public Sub C08_C09_DuplicatesOfAQuickAddArePickedSavedAnywayOrCancelled()
        Dim app = New WebApp().Login()
        Dim last = "Bd" & Uniq()
        Dim mobile = "9" & CStr(Math.Abs(last.GetHashCode()) Mod 10000000).PadLeft(7, "0"c)
        ' The male is saved. The female with the same mobile and a second phone matches him and is
        ' held as a temporary entry, whose id the site keeps in the TempPersonID cookie.
        BasicAdd(app, last, "rbtnMale", mobile)
        BasicAdd(app, last, "rbtnFemale", mobile, "61112222")
        Dim html = app.Get("BasicDuplicateCheck.aspx?Tid=txtTo&hid=hTo&lid=hLid")
        Assert.Contains(last & " Al (", html)
        Dim pick = InRow(html, "dgDupRec", "cbxPick", last & " Al (")
        ' Picking the listed row writes "last Al, Personal" into the opener's txtTo.
        Assert.Contains("['txtTo'].value = '" & last & " Al, Personal';", app.PostBack(New Dictionary(Of String, String) From {{pick, "on"}}, Nothing, pick))
        ' Save Anyway keeps the second entry, with its gender and second phone, and clears its temporary rows.
        Dim saved = app.Cookies.GetCookies(New Uri(WebApp.BaseUrl))("TempPersonID").Value
        app.Get("BasicDuplicateCheck.aspx")
        Assert.Contains("Succefully Save", app.PostBack(Nothing, "btnSaveAnyway"))
        Assert.Equal("61112222", Scalar("SELECT R.Tel2 FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE P.LastName = @p0 AND P.Sex = 'F'", last))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcTempPersons WHERE PersonID = @p0", CInt(saved))))
        ' Cancel removes the temporary entry.
        BasicAdd(app, last, "rbtnFemale", mobile)
        Dim temp = app.Cookies.GetCookies(New Uri(WebApp.BaseUrl))("TempPersonID").Value
        app.Get("BasicDuplicateCheck.aspx")
        app.PostBack(Nothing, "btnCancel")
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcTempPersons WHERE PersonID = @p0", CInt(temp))))
        Assert.Equal(2, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE LastName = @p0", last)))
    End Sub

    ''' <summary>A unique surname of letters only (the member forms refuse digits in names).</summary>
    Private Shared Function Letters() As String
        ' Each hex digit of Uniq is added to 'a' as a number, so 0-9 become a-j and a-f become
        ' k-p. For example, "3f0a" becomes "dpak".
        Return New String(Uniq().Select(Function(c) ChrW(AscW("a"c) + Convert.ToInt32(c.ToString(), 16))).ToArray())
    End Function

    ''' <summary>
    ''' Prefix on the names of form controls inside the member pages' content placeholder. Only the
    ''' search button is posted outside it, as ctl00$btnSearch.
    ''' </summary>
    Private Const P As String = "ctl00$ContentPlaceHolder1$"

    <Theory>
    <InlineData("Input_Member.aspx")>
    <InlineData("Search_Step2_PRC.aspx")>
    Public Sub C35_C36_MemberIsQuickAddedThenFoundAsADuplicate(page As String)
        ' Runs on both member forms with GroupID=1. The same dictionary is posted three times:
        ' first with mobile "12a" to draw the mobile message, then with a real mobile to add the
        ' person, and finally unchanged to hit the duplicate path.
        Dim app = New WebApp().Login()
        Dim last = "Im" & Letters()
        Dim form As New Dictionary(Of String, String) From {{P & "txtSurname", last}, {P & "txtGivenName", "Bo"}, {P & "rblGender", "F"}, {P & "ddlBDDay", "5"},
            {P & "iddlBDMonth", "3"}, {P & "txtBDYear", "1990"}, {P & "txtMobile", "12a"}, {P & "icblInvolvement$1", "Choir"}}
        app.Get(page & "?GroupID=1")
        Assert.Contains("Mobile N", app.PostBack(form, "ctl00$btnSearch"))
        ' The real mobile is "9" plus |hash of last| mod 10,000,000 padded to seven digits, and
        ' the role is later found by that mobile.
        form(P & "txtMobile") = "9" & CStr(Math.Abs(last.GetHashCode()) Mod 10000000).PadLeft(7, "0"c)
        Dim html = app.PostBack(form, "ctl00$btnSearch")
        Dim rid = CInt(Scalar("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.LastName = @p0 AND P.Sex = 'F' AND R.Mobile = @p1", last, form(P & "txtMobile")))
        ' The new role goes back to the picker; the involvement ticked is stored.
        Assert.Contains(".value = '" & rid & "';", html)
        Assert.Equal("True", Scalar("SELECT ItemValue FROM tblAttPersonDetails WHERE RoleID = @p0 AND ItemKey = 'Choir'", rid))
        ' The same person again: the duplicate list is shown instead of a second add.
        app.Get(page & "?GroupID=1")
        Assert.Contains("showResult();", app.PostBack(form, "ctl00$btnSearch"))
        Assert.Equal(1, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE LastName = @p0", last)))
        ' The person count stays 1, showing no second add. The test also pins the DispOrder stored
        ' in tblCtcTempDup for the matched role at 400.
        Assert.Equal(400, CInt(Scalar("SELECT DispOrder FROM tblCtcTempDup WHERE RoleID = @p0", rid)))
    End Sub

    <Fact>
    Public Sub C35_MemberBornBefore1900IsRefused()
        ' Every other field is valid, so year 1850 alone draws the message, and no person with the
        ' letters-only surname is saved.
        Dim app = New WebApp().Login()
        Dim last = "Im" & Letters()
        app.Get("Input_Member.aspx?GroupID=1")
        Assert.Contains("Birth year must be numeric value between 1900", app.PostBack(New Dictionary(Of String, String) From {{P & "txtSurname", last}, {P & "txtGivenName", "Bo"}, {P & "rblGender", "F"},
            {P & "ddlBDDay", "5"}, {P & "iddlBDMonth", "3"}, {P & "txtBDYear", "1850"}, {P & "txtMobile", "91234567"}}, "ctl00$btnSearch"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE LastName = @p0", last)))
    End Sub

    <Fact>
    Public Sub C36_PrcTickedWithAnImpossibleDateIsRefused()
        ' Only the surname, the ticked PRC box and 31 February 2020 are posted. The date must be
        ' refused and no person saved.
        Dim app = New WebApp().Login(), last = "Prc" & Letters()
        app.Get("Search_Step2_PRC.aspx?GroupID=1")
        Assert.Contains("Please input valid PRC date.", app.PostBack(New Dictionary(Of String, String) From {{P & "txtSurname", last}, {P & "cbPRC", "on"}, {P & "dtePRCDate", "31 Feb 2020"}}, "ctl00$btnSearch"))
        Assert.Equal(0, CInt(Scalar("SELECT COUNT(*) FROM tblCtcPersons WHERE LastName = @p0", last)))
    End Sub

    <Fact>
    Public Sub C30_GroupRoleNameDepthAndBitmaskAreSaved()
        Dim app = New WebApp().Login()
        ' GroupsTests.NewTeam's result is used as the GroupID of the roles page. The Edit link
        ' sits HTML-encoded inside a window.open attribute, so it is captured between &#39; marks
        ' and then decoded.
        Dim gid = GroupsTests.NewTeam(app, "Grp " & Uniq())
        ' The Edit link of the team's Member role (mask 3 from the Team template) opens EditTagName with the role's tag.
        Dim edit = System.Net.WebUtility.HtmlDecode(Regex.Match(app.Get("GroupRoles.aspx?GroupID=" & gid), "window\.open\(&#39;([^&]*EditTagName\.aspx\?TN=[^&]*\(Member\)[^']*?)&#39;").Groups(1).Value)
        ' ParseQueryString unescapes TN, giving the plain role tag used later to find the
        ' tblCtcGroupRoles row.
        Dim g = System.Web.HttpUtility.ParseQueryString(edit.Split("?"c)(1))("TN")
        Dim html = app.Get(New Uri(New Uri(app.LastUrl), edit).ToString())
        Assert.Contains("value=""Member"" name=""txtRoles""", html)
        Assert.Contains("checked=""checked"" value=""2""", html)
        ' The ticked boxes post their values (2 and 4): the stored mask is their sum.
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtRoles", "Helpers"}, {"txtDepth", "3"}, {"chkbitmask$1", "2"}, {"chkbitmask$2", "4"}}, "btnSave")
        Assert.Contains("Contact Group Updated Successfully", html)
        Dim row = WebApp.Query("SELECT RoleName, GroupDepthAccess, GroupRoleBitMask FROM tblCtcGroupRoles WHERE TagName = @p0", g).Rows(0)
        Assert.Equal({"Helpers", "3", "6"}, {CStr(row(0)), CStr(row(1)), CStr(row(2))})
    End Sub
End Class

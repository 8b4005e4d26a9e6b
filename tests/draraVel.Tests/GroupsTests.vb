''' <summary>
''' End-to-end tests that drive the group pages through a WebApp client, loading pages with Get and
''' replaying postbacks with form fields and event targets, then checking both the returned HTML and
''' rows read straight from the database. Shared helpers build the fixtures. NewTeam creates a
''' uniquely named team under a parent group, NewPerson and NewLogin make contacts and logins,
''' AddMember puts them in a team's Member role, and Target pulls postback targets out of rendered
''' links. Most tests log in as the admin and create their own team with a Uniq name, so runs do not
''' collide and the name can later be used to look the group up. Each test loads a page with Get
''' before posting back and chains later postbacks on the page that comes back. Tests that need a
''' second user sign in with a fresh WebApp using the fixed password that NewLogin sets.
''' </summary>
Public Class GroupsTests
    ''' <summary>Creates a Team under the group ParentID through SubGroup.aspx with its Leader (the admin) and Member roles; returns its GroupID.</summary>
    Friend Shared Function NewTeam(app As WebApp, name As String, Optional parentID As Integer = 1) As Integer
        ' Opens the create form for the parent group; the two postbacks that follow work on this
        ' page.
        app.Get("SubGroup.aspx?GroupID=" & parentID)
        ' This postback only switches the group-type drop-down, with the drop-down as its event
        ' target. The save postback after it sends dgRoles grid fields for the Team type.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}}, Nothing, "ddlGroupType")
        ' The save ticks chkCreate in grid rows ctl02 and ctl04, which per the summary are the
        ' Leader and Member roles. No leader field is sent, so the page's default leader (the
        ' admin) is kept.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}, {"txtName", name}, {"txtDesc", "About " & name},
                     {"dgRoles$ctl02$chkCreate", "on"}, {"dgRoles$ctl04$chkCreate", "on"}}, "btnSave")
        ' Looks the new group up by its name. If the save failed there is no row, and Rows(0)
        ' throws, so a failed create shows up here as an exception rather than as a failed
        ' assertion.
        Return CInt(WebApp.Query("SELECT GroupID FROM tblCtcGroups WHERE GroupName = @p0", name).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Gives a readable prefix a short random suffix: the "N" format is 32 hex digits with no
    ''' hyphens, and only the first 8 are kept. For example, "Team" becomes something like "Team
    ''' 3f2a9c1b".
    ''' </summary>
    Private Shared Function Uniq(prefix As String) As String
        Return prefix & " " & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>A contact (person with one role) added through the search picker's Add for a test; returns its RoleID.</summary>
    Private Shared Function NewPerson(name As String) As Integer
        ' Each call logs in a fresh admin session. The mail local part is the name with its spaces
        ' removed, so "Pat 1a2b3c4d" becomes "Pat1a2b3c4d" before the domain.
        Return SearchTests.AddContact(New WebApp().Login(), name, name.Replace(" ", "") & "@example.com")
    End Function

    ''' <summary>Assigns the role RoleID (picked by name) to the group's Member role on GroupRoles.aspx.</summary>
    Private Shared Sub AddMember(app As WebApp, groupID As Integer, rid As Integer, name As String)
        app.Get("GroupRoles.aspx?GroupID=" & groupID)
        ' The autocomplete posts both the visible text and the RoleID in its hidden $hfld field.
        ' The check on the success text makes a failed assignment stop the calling test here.
        Assert.Contains("Assigned to role successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtRoleID$actb", name}, {"txtRoleID$actb$hfld", CStr(rid)}, {"ddlRoles", "Member"}}, "btnAssign"))
    End Sub

    ''' <summary>The __doPostBack target of the link (ID ending in idSuffix) whose text is linkText.</summary>
    Private Shared Function Target(html As String, idSuffix As String, linkText As String) As String
        ' Matches the HTML-encoded link markup __doPostBack(&#39;target&#39;,&#39;&#39;)">
        ' followed by the exact link text and "<". It captures the whole target ending in
        ' $idSuffix, such as dgRoles$ctl03$lnkRoleName. The link text is escaped but idSuffix is
        ' used as a pattern. If nothing matches, the result is an empty string.
        Return Regex.Match(html, "__doPostBack\(&#39;([^&]*\$" & idSuffix & ")&#39;,&#39;&#39;\)"">" & Regex.Escape(linkText) & "<").Groups(1).Value
    End Function

    <Fact>
    Public Sub G19_CreateSubGroupStoresGroupLinkRolesAndLeader()
        Dim app = New WebApp().Login()
        Dim name = Uniq("Team")
        Dim id = NewTeam(app, name)
        Assert.Contains("alert('Team:" & name & " has been created')", app.LastHtml)
        ' Exactly one hierarchy row must link the default parent, group 1, to the new group.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroupHierarchy WHERE ParentGroupID = 1 AND ChildGroupID = @p0", id).Rows(0)(0))
        Dim roles = WebApp.Query("SELECT RoleName FROM tblCtcGroupRoles WHERE GroupID = @p0 ORDER BY RoleName", id)
        ' Both roles ticked in NewTeam must exist, read in name order so the array comparison is
        ' stable.
        Assert.Equal({"Leader", "Member"}, roles.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The Leader role's tag must be held by RoleID 1, which per NewTeam's summary is the
        ' logged-in admin.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName WHERE GR.GroupID = @p0 AND GR.RoleName = 'Leader' AND RT.RoleID = 1", id).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub G19_MissingNameOrLeaderShowsTheMessage()
        Dim app = New WebApp().Login()
        app.Get("SubGroup.aspx?GroupID=1")
        app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}}, Nothing, "ddlGroupType")
        ' An empty name is rejected first, before any role is checked.
        Assert.Contains("Name is required", app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}, {"txtName", ""}}, "btnSave"))
        ' The Leader row is ticked, but its autocomplete text and hidden id are blanked, so the
        ' leader check fails while the name is valid.
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}, {"txtName", Uniq("NoLeader")}, {"dgRoles$ctl02$chkCreate", "on"},
                                {"dgRoles$ctl02$actbDef$actb", ""}, {"dgRoles$ctl02$actbDef$actb$hfld", ""}}, "btnSave")
        Assert.Contains("Leader is required", html)
        ' Guards against the page showing the error and still creating the group.
        Assert.DoesNotContain("has been created", html)
    End Sub

    <Fact>
    Public Sub G19_SaveWithoutTheLeaderMakesNoGroup()
        Dim app = New WebApp().Login()
        Dim name = Uniq("NoLeader")
        app.Get("SubGroup.aspx?GroupID=1")
        app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}}, Nothing, "ddlGroupType")
        Assert.Contains("Leader is required", app.PostBack(New Dictionary(Of String, String) From {{"ddlGroupType", "Team"}, {"txtName", name}, {"dgRoles$ctl02$chkCreate", "on"},
                        {"dgRoles$ctl02$actbDef$actb", ""}, {"dgRoles$ctl02$actbDef$actb$hfld", ""}}, "btnSave"))
        ' No group row may exist under the unique name, so validation must stop before any insert.
        Assert.Equal(0, CInt(WebApp.Query("SELECT COUNT(*) FROM tblCtcGroups WHERE GroupName = @p0", name).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub G02_G03_RelatedGroupsShowsParentChildrenAndRefreshes()
        Dim app = New WebApp().Login()
        Dim parentName = Uniq("Parent")
        Dim parent = NewTeam(app, parentName)
        Dim html = app.Get("RelatedGroups.aspx?GroupID=" & parent)
        ' The rendered page must carry the application name, and the next check requires a link
        ' back to the sub-group form for this parent.
        Assert.Contains("draraVel", html)
        Assert.Contains("SubGroup.aspx?GroupID=" & parent, html)
        Dim child = Uniq("Child")
        ' A second client shares the login cookies and creates the child, so the page already held
        ' in app is now stale.
        Dim other As New WebApp() With {.Cookies = app.Cookies}
        NewTeam(other, child, parent)
        ' The stale HTML must not show the child yet; this proves the refresh below is what brings
        ' it in.
        Assert.DoesNotContain(child, app.LastHtml)
        ' A postback with event target __Page and argument MyCustomArgument reloads the
        ' related-groups list on the same page.
        html = app.PostBack(Nothing, Nothing, "__Page", "MyCustomArgument")
        Assert.Contains(child, html)
        Assert.Contains(">Administrator<", html)
        ' the child's name opens the group viewer (BCMain/tabs.htm) in a pop-up: the child's tabs
        Dim viewer = System.Net.WebUtility.HtmlDecode(Regex.Match(html, "window\.open\(&#39;([^&]*(?:&amp;[^&]*)*)&#39;,[^>]*>" & child & "<").Groups(1).Value)
        ' The captured URL is relative, so it is resolved against the last loaded URL before the
        ' viewer JSON is fetched.
        Dim tabs = app.ViewerJson(New Uri(New Uri(app.LastUrl), viewer).ToString())
        Assert.Contains("""GroupName"":""Team: " & child & """", tabs)
        ' The tab list must point to the child's own GroupRoles page, using the GroupID read back
        ' by the child's name.
        Assert.Contains("/draraVel/Groups/GroupRoles.aspx?GroupID=" & CInt(WebApp.Query("SELECT GroupID FROM tblCtcGroups WHERE GroupName = @p0", child).Rows(0)(0)) & """", tabs)
    End Sub

    <Fact>
    Public Sub G01_ProfileShowsAndUpdatesTheGroup()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("Prof"))
        ' The profile lists leaders as names followed by "; ". The new team's leader is the admin.
        Assert.Contains("Administrator; ", app.Get("Profile.aspx?GroupID=" & id))
        Dim newName = Uniq("Renamed")
        ' Update is raised by using the lbnUpdate link as the event target. The page reports the
        ' change with an alert script.
        Assert.Contains("alert('Team Profile updated')", app.PostBack(New Dictionary(Of String, String) From {{"txtName", newName}, {"txtDescription", "New text"}}, Nothing, "lbnUpdate"))
        Assert.Equal(newName, WebApp.Query("SELECT GroupName FROM tblCtcGroups WHERE GroupID = @p0", id).Rows(0)(0))
        ' Without a GroupID the profile refuses even the admin.
        Assert.Contains("You do not have permission to view this page!", app.Get("Profile.aspx"))
        ' a login outside the team may not read its profile
        Dim user = Uniq("prof").Replace(" ", "")
        NewLogin(user)
        ' Uses the fixed password that NewLogin gives every test login. This user is in no role of
        ' the team.
        Dim html = New WebApp().Login(user, "pw12345").Get("Profile.aspx?GroupID=" & id)
        Assert.Contains("You do not have permission to view this page!", html)
        ' Beyond the message, the renamed group name must not leak into the page.
        Assert.DoesNotContain(newName, html)
    End Sub

    <Fact>
    Public Sub G16_G17_TreeShowsGroupsAndMovesDelinksDeletes()
        Dim app = New WebApp().Login()
        Dim a = Uniq("TreeA"), b = Uniq("TreeB")
        Dim idA = NewTeam(app, a), idB = NewTeam(app, b)
        Dim html = app.Get("GroupTree.aspx")
        ' Reads the node path for a GroupID from app.LastHtml each time it is called, so it always
        ' reflects the page loaded most recently. A path is digits joined by underscores, such as
        ' 1_4.
        Dim path = Function(v As Integer) Regex.Match(app.LastHtml, "data-path=""([0-9_]+)"" data-value=""" & v & """").Groups(1).Value
        Assert.Contains("data-text=""" & a & """", html)
        ' The tree's drop argument is "drop|source path|target path", so this moves B under A.
        app.PostBack(Nothing, Nothing, "rtvGroups", "drop|" & path(idB) & "|" & path(idA))
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroupHierarchy WHERE ParentGroupID = @p0 AND ChildGroupID = @p1", idA, idB).Rows(0)(0))
        ' Selects B's node through the tree's value and delinks it from its parent.
        app.PostBack(New Dictionary(Of String, String) From {{"rtvGroups", path(idB)}}, Nothing, "lbnDelink")
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroupHierarchy WHERE ChildGroupID = @p0", idB).Rows(0)(0))
        ' Rebuild permissions must report success once the hierarchy has changed.
        Assert.Contains("Permissions have been rebuilt.", app.PostBack(Nothing, Nothing, "lbnRebuild"))
        ' B is a root now but still has its leader, so spCtc_DeleteGroup refuses; after the leader goes it is deleted.
        html = app.Get("GroupRoles.aspx?GroupID=" & idB)
        ' Opens the Leader role so its holders are listed with their delete commands.
        html = app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Leader"))
        ' Fires the first cmdDel in the role grid, which removes the leader from the role.
        app.PostBack(Nothing, Nothing, Regex.Match(html, "dgRoles\$ctl\d+\$cmdDel").Value)
        ' Reloads the tree so that path(idB) and the delete postback use a current page.
        app.Get("GroupTree.aspx")
        ' Selects B's node by its path and deletes the group.
        app.PostBack(New Dictionary(Of String, String) From {{"rtvGroups", path(idB)}}, Nothing, "lbnDelete")
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroups WHERE GroupID = @p0", idB).Rows(0)(0))
        ' The tree returned after the delete must no longer show B.
        Assert.DoesNotContain(b, app.LastHtml)
    End Sub

    <Fact>
    Public Sub G16_TreeStateIsKeptInTheCookie()
        Dim app = New WebApp().Login()
        ' EPN lists the expanded nodes between bars, and LSN is also passed.
        app.Get("GroupTree.aspx?EPN=|1|&LSN=1")
        ' The second Get carries neither value but still shows "|1|" as expanded, so the state
        ' must have been saved between requests.
        Assert.Contains("id=""hExpandedNodes"" type=""hidden"" value=""|1|""", app.Get("GroupTree.aspx"))
    End Sub

    <Fact>
    Public Sub G18_G09_SearchOpensTheResultListOfGroupsRolesPeople()
        Dim app = New WebApp().Login()
        Dim name = Uniq("Findme")
        NewTeam(app, name)
        app.Get("GroupTree.aspx")
        ' Searches only the first field in the list of fields.
        Dim fields As New Dictionary(Of String, String) From {{"txtSearch", name}, {"cblFields$0", "on"}}
        ' The search result is opened by an iFrNav script call whose URL carries the search id
        ' (SID), and this captures that number.
        Dim sid = Regex.Match(app.PostBack(fields, "btnSearch"), "iFrNav\(""GroupResult.aspx\?SID=(\d+)""\)").Groups(1).Value
        Assert.NotEqual("", sid)
        Dim html = app.Get("GroupResult.aspx?SID=" & sid)
        Assert.Contains(name, html)
        ' The result list shows the team together with its roles, such as Leader.
        Assert.Contains(">Leader<", html)
        app.Get("GroupTree.aspx")
        ' The tree is reloaded before the second search, and only the search text is swapped, to a
        ' name that cannot match.
        fields("txtSearch") = Uniq("Nothing")
        Assert.Contains("No result found.", app.PostBack(fields, "btnSearch"))
        ' SID 0 matches no stored search and yields an empty list.
        Assert.Contains("No matching records found.", app.Get("GroupResult.aspx?SID=0"))
    End Sub

    <Fact>
    Public Sub G10_G11_G12_BrowseAssignRemoveAndDeleteRoles()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("Roles"))
        Dim person = Uniq("Pat")
        Dim rid = NewPerson(person)
        Dim html = app.Get("GroupRoles.aspx?GroupID=" & id)
        ' The roles page links to AddRoles for this group.
        Assert.Contains("AddRoles.aspx?GID=" & id, html)
        html = app.PostBack(New Dictionary(Of String, String) From {{"txtRoleID$actb", person}, {"txtRoleID$actb$hfld", CStr(rid)}, {"ddlRoles", "Member"}}, "btnAssign")
        Assert.Contains("Assigned to role successfully.", html)
        Assert.Contains(">" & person & "<", html)
        ' Clicking the Member role link selects it, showing the role name and a remove prompt for
        ' each holder.
        html = app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member"))
        Assert.Contains("id=""lblCurrentRole"">Member<", html)
        Assert.Contains("Please confirm action: Remove (" & person & " from Member)", html)
        ' Uses the same grid row, with the suffix swapped to the delete-role link. Deletion is
        ' refused while the role still has a holder.
        Assert.Contains("Cannot delete group role record as it is in use", app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member").Replace("lnkRoleName", "lbnDelRole")))
        ' Reloads the page so the role links can be found again on a fresh render.
        html = app.Get("GroupRoles.aspx?GroupID=" & id)
        html = app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member"))
        ' The first cmdDel in the selected role's grid removes the only member.
        html = app.PostBack(Nothing, Nothing, Regex.Match(html, "dgRoles\$ctl\d+\$cmdDel").Value)
        Assert.Contains(person & " has been removed from role: Member.", html)
        ' Once the role is empty, the same delete-role link succeeds.
        Assert.Contains("Member has been deleted.", app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member").Replace("lnkRoleName", "lbnDelRole")))
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblCtcGroupRoles WHERE GroupID = @p0 AND RoleName = 'Member'", id).Rows(0)(0))
        ' Without a GroupID the roles page refuses access.
        Assert.Contains("You do not have permission to view this page.", app.Get("GroupRoles.aspx"))
    End Sub

    <Fact>
    Public Sub G13_RemovalNeedsAReasonWhichIsLogged()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("Roles2"))
        Dim person = Uniq("Sam")
        Dim rid = NewPerson(person)
        ' The second roles page removes people through a script prompt for a reason instead of the
        ' grid command.
        app.Get("GroupRoles2.aspx?GroupID=" & id)
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"txtRoleID$actb", person}, {"txtRoleID$actb$hfld", CStr(rid)}, {"ddlRoles", "Member"}}, "btnAssign")
        html = app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member"))
        ' The rendered RemoveGroupRole call must carry the person's RoleID as its first argument.
        Assert.Contains("RemoveGroupRole(" & rid & ",", html)
        ' The argument is RoleID, "•", the role name as Base64 of its UTF-8 bytes, and another
        ' "•", with the reason appended after it. For example, RoleID 42 gives "42•TWVtYmVy•".
        Dim arg = rid & "•" & Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("Member")) & "•"
        ' A reason of only a space is treated as missing.
        Assert.Contains("alert('Please provide the removal reason to remove person from role.')", app.PostBack(Nothing, Nothing, "GroupRoleRemove", arg & " "))
        Assert.Contains("Remove from role: Member successful.", app.PostBack(Nothing, Nothing, "GroupRoleRemove", arg & "Moved away"))
        ' The reason given is written to the role tag log against the removal.
        Assert.Equal("Moved away", WebApp.Query("SELECT Reason FROM tblCtcRoleTagsLog WHERE RoleID = @p0 AND Action = 'Remove'", rid).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub G04_G05_TestSendThenSendQueuesTheGroupMessage()
        Dim app = New WebApp().Login()
        ' The module handler is requested before the comms page is used, as in G06 as well.
        app.Get("InitModule.ashx")
        Dim id = NewTeam(app, Uniq("Mail"))
        Dim subject = Uniq("News")
        app.Get("GroupComms.aspx?GroupID=" & id)
        ' The message source is an external URL, and two comma-separated test recipients are
        ' given.
        Dim f As New Dictionary(Of String, String) From {{"MsgSrc", "rbnExURL"}, {"txtSubject", subject}, {"txtSenderName", "Boss"}, {"txtTestSend", "t1@example.com,t2@example.com"}}
        ' Copies f and ticks the Member role on the copy only, so f stays without a role. The team
        ' has no members yet, so the count is 0.
        Assert.Contains("There are 0 contacts.", app.PostBack(New Dictionary(Of String, String)(f) From {{"cblGroupRoleName$1", "Member"}}, "btnSend"))
        Dim member = Uniq("Mo")
        ' Adds a member so that the later full send has a second recipient.
        AddMember(app, id, NewPerson(member), member)
        ' Reloads the comms page before the test send so it posts from a fresh form.
        app.Get("GroupComms.aspx?GroupID=" & id)
        Assert.Contains("alert('Message Sent')", app.PostBack(f, "btnTestSend"))
        ' The test send records one contact-info row for each test address under the message
        ' subject.
        Dim test = WebApp.Query("SELECT CI.ContactedVia FROM tblCtcContactInfo CI INNER JOIN tblCtcContact C ON C.ContactID = CI.ContactID WHERE C.Subject = @p0 ORDER BY CI.ContactedVia", subject)
        Assert.Equal({"t1@example.com", "t2@example.com"}, test.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' no role ticked: the whole group, its creator and the member
        Assert.Contains("alert('Your request is being processed')", app.PostBack(f, "btnSend"))
        ' Only rows with a negative RecCount are read. This keeps out the test-send rows saved
        ' under the same subject, so only the two real recipients are compared.
        Dim sent = WebApp.Query("SELECT C.FromAddress, C.RecCount, CI.ContactedVia, CI.Status FROM tblCtcContactInfo CI INNER JOIN tblCtcContact C ON C.ContactID = CI.ContactID WHERE C.Subject = @p0 AND C.RecCount < 0 ORDER BY CI.ContactedVia", subject)
        ' The sender is stored as the address and the sender name joined by "|".
        Assert.Equal("admin@draravel.local|Boss", sent.Rows(0)("FromAddress"))
        Assert.Equal({"admin@draravel.local", member.Replace(" ", "") & "@example.com"}, sent.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r("ContactedVia"))).ToArray())
    End Sub

    <Fact>
    Public Sub G06_ReopenIsReadOnlyDuplicateIsEditable()
        Dim app = New WebApp().Login()
        app.Get("InitModule.ashx")
        Dim subject = Uniq("Old")
        app.Get("GroupComms.aspx?GroupID=1")
        ' Sends to the Admin role of group 1, the first item in the role list, with a reply
        ' address.
        Assert.Contains("alert('Your request is being processed')", app.PostBack(New Dictionary(Of String, String) From {{"MsgSrc", "rbnExURL"}, {"txtSubject", subject}, {"txtSenderName", "Ann"}, {"txtReplyAdd", "r@example.com"}, {"cblGroupRoleName$0", "Admin"}}, "btnSend"))
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject = @p0", subject).Rows(0)(0))
        ' Opening an existing message by CID shows it read-only, without a Send button.
        Dim html = app.Get("GroupComms.aspx?GroupID=1&CID=" & cid)
        Assert.Contains("This message cannot be edited.", html)
        Assert.DoesNotContain("name=""btnSend""", html)
        ' DCID opens the same message as an editable copy with its subject and sender filled in.
        html = app.Get("GroupComms.aspx?GroupID=1&DCID=" & cid)
        Assert.Contains("value=""" & subject & """", html)
        Assert.Contains("value=""Ann""", html)
        Assert.Contains("name=""btnSend""", html)
        ' A CID with no matching record gives a not-found message.
        Assert.Contains("Contact record not found.", app.Get("GroupComms.aspx?GroupID=1&CID=99999999"))
        Assert.Contains("Missing GroupID - cannot continue.", app.Get("GroupComms.aspx"))
    End Sub

    ''' <summary>A person with a role and, made through LoginDetails by the admin, a (non-admin) login; returns its RoleID.</summary>
    Friend Shared Function NewLogin(user As String) As Integer
        Dim rid = NewPerson(user)
        Dim app = New WebApp().Login()
        ' LoginDetails is keyed by the PersonID behind the new RoleID, not by the RoleID itself.
        app.Get("LoginDetails.aspx?PID=" & CInt(WebApp.Query("SELECT PersonID FROM tblCtcRoles WHERE RoleID = @p0", rid).Rows(0)(0)))
        ' The status "A" and the fixed password are the values that later Login calls rely on.
        Assert.Contains("Login account create successfully.", app.PostBack(New Dictionary(Of String, String) From {{"txtUsername2", user}, {"txtPwd2", "pw12345"}, {"txtCfmPwd2", "pw12345"}, {"ddlStatus", "A"}}, "btnSave"))
        Return rid
    End Function

    <Fact>
    Public Sub G07_GroupProfileEditsFieldsAndDataRows()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("GP"))
        Dim html = app.Get("GroupProfile.aspx?GroupID=" & id)
        ' The profile opens with disabled inputs and no Save button.
        Assert.Contains("disabled=""disabled""", html)
        Assert.DoesNotContain("name=""btnSave""", html)
        ' The update link switches the page into edit mode, which the save below posts from.
        html = app.PostBack(Nothing, Nothing, "lbnUpdate")
        Dim desc = Uniq("Desc"), place = Uniq("Hall")
        ' Row ctl02 of dgField holds the description. Rows ctl01 and ctl02 of dgFieldCG hold the
        ' meeting day drop-down and the meeting place text.
        html = app.PostBack(New Dictionary(Of String, String) From {{"dgField$ctl02$txtTxt", desc}, {"dgFieldCG$ctl01$ddllvCG", "Friday"}, {"dgFieldCG$ctl02$txtTxtCG", place}}, "btnSave")
        Assert.Contains("alert('Team Profile updated')", html)
        Assert.Contains(place, html)
        ' The description field is saved into the group row itself.
        Assert.Equal(desc, WebApp.Query("SELECT GroupDescription FROM tblCtcGroups WHERE GroupID = @p0", id).Rows(0)(0))
        Dim data = WebApp.Query("SELECT FieldName, FieldData FROM tblCtcGroupFieldData WHERE GroupID = @p0 ORDER BY FieldName", id)
        ' The other fields go to a name/value table, read in name order and compared as
        ' "name=value" pairs.
        Assert.Equal({"Meeting Day=Friday", "Meeting Place=" & place}, data.Rows.Cast(Of System.Data.DataRow).Select(Function(r) r(0) & "=" & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub G08_PhotoUploadIsStoredShownAndReplaced()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("Pic"))
        ' With no photo stored, the placeholder image is shown.
        Assert.Contains("images/draraVel/NoPhoto.gif", app.Get("GroupProfile.aspx?GroupID=" & id))
        ' These fixed bytes are both the upload and the expected download, so the round trip is
        ' checked byte for byte.
        Dim gif = Convert.FromBase64String("R0lGODlhAQABAIAAAAAAAP///yH5BAEAAAAALAAAAAABAAEAAAICRAEAOw==")
        ' Uploads through the picture control: its upload button is the event target and its file
        ' input carries the bytes.
        app.PostBackFile(Nothing, "qafImgPhoto$btnUpload", "qafImgPhoto$file", "me.gif", gif)
        Dim info = CInt(WebApp.Query("SELECT InfoID FROM tblCtcGroups WHERE GroupID = @p0", id).Rows(0)(0))
        ' The photo hangs off the group's InfoID and is stored as Photo.gif, whatever the uploaded
        ' file was called.
        Dim file1 = CInt(WebApp.Query("SELECT UF.FileID FROM tblKBNuggetFiles NF INNER JOIN tblKBUploadFiles UF ON UF.FileID = NF.FileID WHERE NF.InfoID = @p0 AND UF.FileName = 'Photo.gif'", info).Rows(0)(0))
        Dim html = app.Get("GroupProfile.aspx?GroupID=" & id)
        Assert.Contains("src=""/draraVel/iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & file1 & """", html)
        Assert.Contains("Click to replace the photo", html)
        ' The thumbnail handler must return exactly the uploaded bytes.
        Assert.Equal(gif, app.Download("iKB/InfoNugget/ExtFunc/ThumbnailAccess.aspx?fileid=" & file1))
        app.Get("GroupProfile.aspx?GroupID=" & id)
        html = app.PostBackFile(Nothing, "qafImgPhoto$btnUpload", "qafImgPhoto$file", "new.gif", gif)
        ' Replacing the photo keeps a single file row for the group's info, not two.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblKBNuggetFiles WHERE InfoID = @p0", info).Rows(0)(0))
        ' The page after the replacement no longer points at the old file id.
        Assert.DoesNotContain("fileid=" & file1 & """", html)
    End Sub

    <Fact>
    Public Sub G14_TabsForMembersSummaryForOthers()
        Dim app = New WebApp().Login()
        Dim name = Uniq("Tabs")
        Dim id = NewTeam(app, name)
        Dim html = app.Get("GroupTabs.aspx?GroupID=" & id & "&Key=4")
        ' Key=4 selects the profile tab, and the tab link HTML-encodes its ampersand.
        Assert.Contains("<li class=""selected""><a href=""/draraVel/draraVel/Groups/GroupProfile.aspx?GroupID=" & id & "&amp;Key=4""", html)
        ' The frame-loading script uses the same URL with a raw ampersand.
        Assert.Contains("f.src='/draraVel/draraVel/Groups/GroupProfile.aspx?GroupID=" & id & "&Key=4'", html)
        Dim user = Uniq("tab").Replace(" ", "")
        NewLogin(user)
        ' A login outside the team gets a summary instead of the tabs.
        html = New WebApp().Login(user, "pw12345").Get("GroupTabs.aspx?GroupID=" & id)
        Assert.Contains("Team: " & name, html)
        Assert.Contains("<b>Description:</b> About " & name & "<BR><BR><b>Leader:</b> Administrator", html)
        ' The summary view shows no Members tab link.
        Assert.DoesNotContain("Members</a>", html)
    End Sub

    <Fact>
    Public Sub G15_BackupTabsPageServes()
        ' Requested without logging in. The page must render a form that posts back to the same
        ' path.
        Dim html = New WebApp().Get("GroupTabs.aspx1")
        Assert.Contains("<form method=""post"" action=""GroupTabs.aspx1""", html)
    End Sub

    <Fact>
    Public Sub G20_RebuildRestoresRoleGroupAccessRows()
        Dim app = New WebApp().Login()
        Dim id = NewTeam(app, Uniq("RGDA"))
        ' Counts the access rows again on each call, so before and after can be compared.
        Dim count = Function() CInt(WebApp.Query("SELECT COUNT(*) FROM tblCtcRoleGDA WHERE GroupID = @p0", id).Rows(0)(0))
        Dim before = count()
        Assert.True(before > 0)
        ' Deletes the group's rows straight in the database to simulate lost access data.
        WebApp.Query("DELETE FROM tblCtcRoleGDA WHERE GroupID = @p0", id)
        app.Get("TestBuildRGDA.aspx")
        ' Rebuilding must restore the same number of rows that NewTeam created.
        Assert.Contains("Process Done", app.PostBack(Nothing, "Button1"))
        Assert.Equal(before, count())
    End Sub

    <Fact>
    Public Sub G22_SharedFilesFrameListsTheGroupFolder()
        Dim app = New WebApp().Login()
        Dim group = Uniq("Files")
        Dim id = NewTeam(app, group)
        ' The folder is found relative to the test assembly, five levels up into the site's
        ' App_Data, in a sub-folder named after the group.
        Dim folder = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(WebApp).Assembly.Location), "../../../../../src/App_Data/Files/draraVel", group)
        IO.Directory.CreateDirectory(folder)
        IO.File.WriteAllText(IO.Path.Combine(folder, "minutes.txt"), "agenda " & group)
        ' The page embeds the file viewer in a frame with a relative src. The leading "../" is
        ' dropped and the captured URL is HTML-decoded.
        Dim frame = Net.WebUtility.HtmlDecode(Regex.Match(app.Get("CtcEditFiles.aspx?GroupID=" & id), "src=""\.\./(iFM/viewFolder\.aspx\?[^""]+)""").Groups(1).Value)
        Assert.Contains(">minutes.txt<", app.Get(frame))
        ' Adding File= to the viewer URL returns the file's raw content.
        Assert.Equal("agenda " & group, app.Get(frame & "&File=minutes.txt"))
        Assert.Contains("Path=%5cGeneral", app.Get("CtcEditFiles.aspx?GroupID=1"))   ' a group outside the hierarchy gets the general folder
    End Sub

    <Fact>
    Public Sub G12_MemberRequestsRemovalAndLeadersAreMailed()
        Dim admin = New WebApp().Login()
        Dim group = Uniq("Req")
        Dim id = NewTeam(admin, group)
        Dim user = Uniq("req").Replace(" ", ""), other = Uniq("Oli")
        ' The first entry is a login that will act as the member. The second is a plain contact
        ' whose removal is requested.
        Dim rids = {NewLogin(user), NewPerson(other)}
        AddMember(admin, id, rids(0), user)
        AddMember(admin, id, rids(1), other)
        Dim app = New WebApp().Login(user, "pw12345")
        Dim html = app.Get("GroupRoles.aspx?GroupID=" & id)
        html = app.PostBack(Nothing, Nothing, Target(html, "lnkRoleName", "Member"))
        ' A member who is not a leader gets no Remove command in the grid.
        Assert.DoesNotContain(">Remove<", html)
        ' Takes the cmdDel target that follows the "Request removal" text for the other person,
        ' which spans tags without crossing into other links.
        Dim del = Regex.Match(html, "Request removal \(" & other & " from Member\).*?__doPostBack\(&#39;([^&]*cmdDel)&#39;").Groups(1).Value
        Assert.Contains("A message has been sent requesting " & other & " to be removed from the role: Member.", app.PostBack(Nothing, Nothing, del))
        ' The request goes out as a message whose subject names the person, the group and the
        ' role.
        Dim sent = WebApp.Query("SELECT CI.ContactedVia FROM tblCtcContact C INNER JOIN tblCtcContactInfo CI ON CI.ContactID = C.ContactID WHERE C.Subject = @p0", "Request to remove " & other & " from " & group & " (Member)")
        Assert.Equal("admin@draravel.local", sent.Rows(0)(0))
        ' Requesting removal leaves the person in the role; only the leader can act on it.
        Assert.Equal(1, WebApp.Query("SELECT COUNT(*) FROM tblCtcRoleTags RT INNER JOIN tblCtcGroupRoles GR ON GR.TagName = RT.TagName WHERE GR.GroupID = @p0 AND RT.RoleID = @p1", id, rids(1)).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub G09_EditLinkOpensThePersonOnlyForGroupEditors()
        Dim app = New WebApp().Login()
        Dim name = Uniq("EditLink")
        Dim id = NewTeam(app, name)
        app.Get("GroupTree.aspx")
        Dim sid = Regex.Match(app.PostBack(New Dictionary(Of String, String) From {{"txtSearch", name}, {"cblFields$0", "on"}}, "btnSearch"), "GroupResult.aspx\?SID=(\d+)").Groups(1).Value
        ' As admin, the result's Edit link opens the leader's person page, PersonDetails with
        ' PID=1.
        Assert.Contains("window.open(&#39;PersonDetails.aspx?PID=1&#39;", app.Get("GroupResult.aspx?SID=" & sid))
        Dim user = Uniq("res").Replace(" ", "")
        Dim rid = NewLogin(user)
        ' Adding the user to Member and then rebuilding the access rows lets them see the group in
        ' search results.
        AddMember(app, id, rid, user)
        app.Get("TestBuildRGDA.aspx")
        app.PostBack(Nothing, "Button1")
        ' Reuses the search id from the admin's search under the new user's login.
        Dim html = New WebApp().Login(user, "pw12345").Get("GroupResult.aspx?SID=" & sid)
        Assert.Contains(name, html)
        ' The new user sees the Edit link, but it is rendered disabled.
        Assert.Contains("class=""aspNetDisabled"">Edit</a>", html)
        ' No person page link at all reaches the member's page.
        Assert.DoesNotContain("PersonDetails.aspx?PID=", html)
    End Sub

    <Fact>
    Public Sub G21_EventPageStoresAndReloadsItsAttendanceSettings()
        Dim app = New WebApp().Login()
        Dim subject = Uniq("Rally")
        ' The same day text is used for the query date and for the event's start and end, so they
        ' agree.
        app.Get("CalendarDetails.aspx?Date=" & Uri.EscapeDataString(WebApp.DayText(1) & " 10:00"))
        app.PostBack(New Dictionary(Of String, String) From {{"txtSubject", subject}, {"dtStart", WebApp.DayText(1) & " 10:00"}, {"dtEnd", WebApp.DayText(1) & " 11:00"}, {"chkShowAsAttendanceAgenda", "on"}, {"chkLockEventDate", "on"}}, "btnSaveDetails")
        Dim cid = CInt(WebApp.Query("SELECT ContactID FROM tblCtcContact WHERE Subject = @p0", subject).Rows(0)(0))
        Dim row = WebApp.Query("SELECT AttendanceEvent, AttendanceDateLock FROM tblCtcAttendanceSetUp WHERE ContactID = @p0", cid).Rows(0)
        ' Both ticked boxes must be saved as true in the attendance setup row.
        Assert.True(CBool(row(0)) AndAlso CBool(row(1)))
        Dim html = app.Get("CalendarDetails.aspx?CID=" & cid)
        ' The checked attribute may come before or after the id, so both orders are accepted.
        Assert.Matches("id=""chkShowAsAttendanceAgenda""[^>]*checked=""checked""|checked=""checked""[^>]*id=""chkShowAsAttendanceAgenda""", html)
        app.PostBack(Nothing, "btnSaveDetails")
        ' A save posted with no field values supplied must store AttendanceEvent as false.
        Assert.False(CBool(WebApp.Query("SELECT AttendanceEvent FROM tblCtcAttendanceSetUp WHERE ContactID = @p0", cid).Rows(0)(0)))
    End Sub
End Class

Imports System.IO
Imports System.Net
Imports System.IO.Compression

''' <summary>
''' Covers the contact search bars, step numbering and search within results, the shortlist, the
''' result and admin lists, exports, and the pickers that write a chosen contact back into an opener
''' form.
''' </summary>
Public Class SearchTests
    ''' <summary>
    ''' The option value posted as ddlSearch1 to choose a name search. It is sent as it stands, so
    ''' it must equal the value of an option the bars offer.
    ''' </summary>
    Const NameField As String = "tlk|DisplayName|FirstName|MiddleName|LastName|OtherName"

    ''' <summary>Adds a person through the FB picker's search pane (SearchURL, button Add) and returns the new RoleID.</summary>
    Friend Shared Function AddContact(app As WebApp, name As String, email As String) As Integer
        ' The tid, hid and lid keys name the opener fields the picker writes into; S24 checks that
        ' t1 and h1 receive the name and the RoleID.
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        ' The ctl00$ContentPlaceHolder1$ prefixes are the names ASP.NET gives controls inside a
        ' master page's content placeholder, and the button sits directly on the master page.
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$ContentPlaceHolder1$txtName", name}, {"ctl00$ContentPlaceHolder1$txtEmail", email}}, "ctl00$btnAdd")
        ' The role is found by display name and e-mail. Callers pass a tagged address, so Rows(0)
        ' is the contact just added.
        Return CInt(WebApp.Query("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.DisplayName = @p0 AND R.Email1 = @p1", name, email).Rows(0)(0))
    End Function

    ''' <summary>Runs a name search in the search bar (SearchBasic by default) and returns the search step (hCSID).</summary>
    Private Shared Function SearchName(app As WebApp, text As String, Optional page As String = "SearchBasic.aspx?bp=SearchResult.aspx", Optional newSearch As Boolean = True) As Integer
        ' Passing Nothing as page searches from the page already loaded, which search within
        ' results needs.
        If page IsNot Nothing Then app.Get(page)
        ' rblSearchOptions "1" starts a new search and "2" searches within the previous step.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", text}, {"rblSearchOptions", If(newSearch, "1", "2")}}, "btnSearch")
        ' The step number comes from the hidden hCSID field. If the field is missing, CInt of the
        ' empty group value throws, so a failed search stops the test at once.
        Return CInt(Regex.Match(app.LastHtml, "id=""hCSID"" type=""hidden"" value=""(\d+)""").Groups(1).Value)
    End Function

    Private Shared Function StepRoles(csid As Integer) As List(Of Integer)
        ' Reads the RoleIDs stored under LoginID 1 for one SearchID. The tests read step 0 as the
        ' saved shortlist, -1 as the initial-letter list, and positive numbers as the steps taken
        ' from hCSID.
        Return WebApp.Query("SELECT RoleID FROM tblCtcShortlist WHERE LoginID = 1 AND SearchID = @p0", csid).Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CInt(r(0))).ToList()
    End Function

    Private Shared Function Uid() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>JavaScript's String.replace with a text pattern: the first match only; an empty pattern puts repl in front.</summary>
    Private Shared Function JsReplace(s As String, find As String, repl As String) As String
        ' For example, s "x/SearchResult.aspx?a=1" with find "SearchResult.aspx" and repl
        ' "PleaseWait.aspx" gives "x/PleaseWait.aspx?a=1". If find is empty, IndexOf returns 0, so
        ' repl is put in front.
        Dim i = s.IndexOf(find)
        Return If(i < 0, s, s.Substring(0, i) & repl & s.Substring(i + find.Length))
    End Function

    ''' <summary>
    ''' Opens the frameset at url as a browser does and searches in its bar frame: the frames get the addresses Search.aspx's
    ''' script writes (the bar tp with bp and the other keys, the results bp with the other keys); the bar's Search button swaps
    ''' its result page in the result frame's address for PleaseWait.aspx, and the bar's answer sends the result frame from
    ''' there to the result page with the bar's keys and the search step. Returns the result frame's page.
    ''' </summary>
    Private Shared Function FramesetSearch(app As WebApp, url As String, fields As Dictionary(Of String, String)) As String
        ' The address after any redirect is the base that the relative frame addresses resolve
        ' against.
        Dim html = app.Get(url), frameset = New Uri(app.LastUrl)
        ' These checks pin down the exact script text that the frame addresses below copy. If the
        ' frameset's script changes, they fail instead of the copy drifting from it.
        Assert.Contains("<frameset id=""frmTop""", html)
        Assert.Contains("<frame name=""SearchBar"" id=""SearchBar"" src=""' + tp + '?bp=' + encodeURIComponent(bp) + (rest ? '&' + rest : '') + '"">", html)
        Assert.Contains("<frame name=""SearchResult"" id=""SearchResult"" src=""' + bp + (rest ? '?' + rest : '') + '"">", html)
        ' The query is split into raw key=value pieces that are still URL-encoded, and their order
        ' is kept.
        Dim keys = frameset.Query.TrimStart("?"c).Split("&"c).Where(Function(k) k <> "").ToList()
        ' Gives the value of the first piece named k, or dflt when there is none.
        Dim key = Function(k As String, dflt As String) If(keys.Where(Function(kv) kv.StartsWith(k & "=")).Select(Function(kv) kv.Substring(k.Length + 1)).FirstOrDefault(), dflt)
        ' With no keys, as for a plain Search.aspx, the bar is SearchBasic.aspx and the result
        ' frame is SearchResult.aspx.
        Dim tp = key("tp", "SearchBasic.aspx"), bp = key("bp", "SearchResult.aspx")
        Dim rest = String.Join("&", keys.Where(Function(kv) Not kv.StartsWith("tp=") AndAlso Not kv.StartsWith("bp=")))
        ' For example, "Search.aspx?tp=LSPicker.aspx&bp=LSResult.aspx&tid=a" gives the bar
        ' "LSPicker.aspx?bp=LSResult.aspx&tid=a" and the result frame "LSResult.aspx?tid=a". bp is
        ' not encoded here; for the plain page names used, encodeURIComponent would leave it
        ' unchanged.
        Dim bar = New Uri(frameset, tp & "?bp=" & bp & If(rest = "", "", "&" & rest)).ToString()
        Dim result = New Uri(frameset, bp & If(rest = "", "", "?" & rest)).ToString()
        ' Loading the bar also makes it the page the next PostBack posts. The button's onclick is
        ' decoded so the quotes in its script can be matched.
        Dim onclick = WebUtility.HtmlDecode(Regex.Match(app.Get(bar), "<input[^>]*name=""btnSearch""[^>]*>").Value)
        ' Applies the button script's replace, first match only as in JavaScript, to the result
        ' frame's address. This gives the address the result frame shows while the search runs.
        Dim wait = JsReplace(result, Regex.Match(onclick, "\.replace\('([^']*)','PleaseWait\.aspx'\)").Groups(1).Value, "PleaseWait.aspx")
        app.PostBack(fields, "btnSearch")
        ' The bar's reply script names the real result page (group 1) and appends the bar's own
        ' query and "&csid=" with the step (group 2).
        Dim answer = Regex.Match(app.LastHtml, "\.replace\('PleaseWait\.aspx','([^']*)'\) \+ window\.parent\.frames\['SearchBar'\]\.document\.location\.search \+ '&csid=(\d+)'")
        ' This uses LastUrl while it is still the bar, so it must come before the next Get. For
        ' example, wait "PleaseWait.aspx?tid=a", answer "LSResult.aspx", bar query
        ' "?bp=LSResult.aspx&tid=a" and step 3 give "LSResult.aspx?bp=LSResult.aspx&tid=a&csid=3".
        Dim page = JsReplace(wait.Split("?"c)(0), "PleaseWait.aspx", answer.Groups(1).Value) & New Uri(app.LastUrl).Query & "&csid=" & answer.Groups(2).Value
        ' The wait page is loaded, as the result frame would load it, and must answer before the
        ' real result page.
        Assert.Contains("Please wait", app.Get(wait))
        Return app.Get(page)
    End Function

    <Fact>
    Public Sub S01_S02_SearchFramesetBarShowsPleaseWaitThenTheResults()
        Dim app = New WebApp().Login(), name = "Framed " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        ' the site's root opens Search.aspx with no keys: SearchBasic.aspx in the bar, SearchResult.aspx below
        Dim html = FramesetSearch(app, "Search.aspx", Fields("ddlSearch1", NameField, "txtSearch1", name, "rblSearchOptions", "1"))
        ' The contact added at the start must be among the rows the result frame shows.
        Assert.Contains("<td>" & name & "<", html)
    End Sub

    <Fact>
    Public Sub S01_PleaseWaitServesThroughTheHost()
        Dim app As New WebApp()
        Assert.Contains("Please wait", app.Get("PleaseWait.aspx"))
        ' PostBack with no fields or button posts the wait page back to itself, and it must still
        ' render.
        Assert.Contains("Please wait", app.PostBack(Nothing))
    End Sub

    <Fact>
    Public Sub S24_FBPickerAddsTypedPersonAndReturnsItToTheOpener()
        Dim app = New WebApp().Login(), name = "Fbadd " & Uid()
        Dim rid = AddContact(app, name, name.Replace(" ", ".") & "@example.org")
        ' The response script fills the opener's text field with the name followed by a comma, and
        ' its hidden field with the new RoleID.
        Assert.Contains("forms[0][""t1""].value = '" & name & ",'", app.LastHtml)
        Assert.Contains("forms[0][""h1""].value = '" & rid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S06_SearchBasicFindsAContactAddedThroughAPage()
        Dim app = New WebApp().Login(), name = "Finder " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        ' A tagged name matches only the contact just added, so the step holds exactly that role.
        ' The page carries the step to the result frame through the csid key.
        Assert.Equal({rid}, StepRoles(csid))
        Assert.Contains("&csid=" & csid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S06_SearchWithinResultsNarrowsThePreviousStep()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim a = AddContact(app, "Narrow " & tag & " Alpha", Uid() & "@example.org")
        Dim b = AddContact(app, "Narrow " & tag & " Beta", Uid() & "@example.org")
        Dim first = SearchName(app, "Narrow " & tag)
        Assert.Equal(2, StepRoles(first).Count)
        ' Searching within results with "Beta" alone is safe even if other contacts match it,
        ' because only the previous step is searched. The step number must go up by exactly one.
        Dim second = SearchName(app, "Beta", Nothing, False)
        Assert.Equal(first + 1, second)
        Assert.Equal({b}, StepRoles(second))
    End Sub

    <Fact>
    Public Sub S03_S06_S08_S10_SearchWithoutCriteriaAsksForOne()
        Dim app = New WebApp().Login()
        For Each page In {"Search.2", "SearchBasic", "SearchBasic2", "SearchBasic2_RMS"}
            app.Get(page & ".aspx?bp=SearchResult.aspx")
            ' Text that is only a space counts as no criterion on each of the four bars.
            app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", " "}}, "btnSearch")
            Assert.Contains("Please select a search criteria to perform search", app.LastHtml)
        Next
    End Sub

    <Fact>
    Public Sub S07_ShortlistSaveRemoveAndClear()
        Dim app = New WebApp().Login(), name = "Shorty " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        SearchName(app, name)
        ' The saved shortlist is emptied first, so the save that follows is the only thing in it.
        app.PostBack(Nothing, "btnClearSL")
        Assert.Empty(StepRoles(0))
        ' Saving copies the current step's roles into step 0, and the label shows the count of 1.
        app.PostBack(Nothing, "btnSaveSL")
        Assert.Equal({rid}, StepRoles(0))
        Assert.Contains("id=""lblSL"">1<", app.LastHtml)
        ' Remove takes the current results out of the shortlist again, which leaves it empty.
        app.PostBack(Nothing, "btnRemoveSL")
        Assert.Empty(StepRoles(0))
    End Sub

    <Fact>
    Public Sub S12_ResultListShowsTheStepAndTicksIntoTheShortlist()
        Dim app = New WebApp().Login(), name = "Resulty " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        app.PostBack(Nothing, "btnClearSL")
        ' The result list is opened directly with the step number, as the result frame would be.
        Dim html = app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=" & csid)
        Assert.Contains(">" & name & "<", html)
        Assert.Contains("1 Individual<", html)
        ' Ticking the row's checkbox posts back through its own auto-postback and adds that role
        ' to the shortlist.
        app.PostBack(New Dictionary(Of String, String) From {{"dgResult$ctl01$cbxSL", "on"}}, Nothing, "dgResult$ctl01$cbxSL")
        Assert.Equal({rid}, StepRoles(0))
        ' With csid 999 the list must render empty with its no-records message.
        Assert.Contains("No matching records found.", app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=999"))
    End Sub

    <Fact>
    Public Sub S13_ExportsTheSearchResultToExcel()
        Dim app = New WebApp().Login(), name = "Exporty " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=" & csid)
        app.PostBack(New Dictionary(Of String, String) From {{"ddlExport", "ExcelExportResult"}}, Nothing, "ddlExport")
        ' LastBytes holds an .xlsx package, which is a zip archive. Cell texts are kept in
        ' xl/sharedStrings.xml, so both the name and the "Row No" header must appear there.
        Using zip As New ZipArchive(New MemoryStream(app.LastBytes)), r As New StreamReader(zip.GetEntry("xl/sharedStrings.xml").Open())
            Dim xml = r.ReadToEnd()
            Assert.Contains(">" & name & "<", xml)
            Assert.Contains(">Row No<", xml)
        End Using
    End Sub

    <Fact>
    Public Sub S17_S18_AdminListMergesTwoDuplicateRoles()
        Dim app = New WebApp().Login(), name = "Dupe " & Uid()
        ' Two roles with the same display name but different addresses make a duplicate pair. keep
        ' is created first, so it has the lower RoleID.
        Dim keep = AddContact(app, name, Uid() & "@example.org")
        Dim remove = AddContact(app, name, Uid() & "@example.org")
        ' The Admin=1 bar sends results to the administration list, whose heading is checked.
        Dim csid = SearchName(app, name, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin.aspx")
        Assert.Contains("Contact Administration", app.LastHtml)
        Dim html = app.Get("SearchResult_admin.aspx?Admin=1&csid=" & csid)
        ' Collects the grid's row control ids from the merge-sub links in page order.
        Dim rows = Regex.Matches(html, "dgResult\$(ctl\d+)\$lbnMergeSub").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(2, rows.Count)
        ' Rows are sorted by name, then RoleID: the second row holds the later role.
        app.PostBack(Nothing, Nothing, "dgResult$" & rows(1) & "$lbnMergeSub")
        Assert.Contains("Remove: " & name, app.LastHtml)
        ' Merging into the first row deletes the role marked for removal and leaves the kept one.
        app.PostBack(Nothing, Nothing, "dgResult$" & rows(0) & "$lbnMergeMain")
        Assert.Contains("Merge records executed.", app.LastHtml)
        Assert.Equal(0, WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE RoleID = @p0", remove).Rows.Count)
        Assert.Equal(1, WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE RoleID = @p0", keep).Rows.Count)
    End Sub

    <Fact>
    Public Sub S19_AdminListDeletesAContact()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim gone = AddContact(app, "Delme " & tag & " A", Uid() & "@example.org")
        Dim stays = AddContact(app, "Delme " & tag & " B", Uid() & "@example.org")
        Dim csid = SearchName(app, "Delme " & tag, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin.aspx")
        app.Get("SearchResult_admin.aspx?Admin=1&csid=" & csid)
        ' Deletes the first row. The query joins through the role, so it returns nothing once that
        ' role is gone.
        app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnDelete")
        Assert.Contains("Delete record executed.", app.LastHtml)
        Assert.Equal(0, WebApp.Query("SELECT P.PersonID FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE R.RoleID = @p0", gone).Rows.Count)
        ' The other contact is still listed after the delete.
        Assert.Contains("Delme " & tag & " B", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S23_S26_FBPickerFindsDuplicateAndReturnsTheChosenOne()
        Dim app = New WebApp().Login(), name = "Dupfind " & Uid(), mail = Uid() & "@example.org"
        Dim rid = AddContact(app, name, mail)
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        ' Searching with the name and address of an existing contact must make the page call
        ' showResult() instead of adding a new contact.
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$ContentPlaceHolder1$txtName", name}, {"ctl00$ContentPlaceHolder1$txtEmail", mail}}, "ctl00$btnSearch")
        Assert.Contains("showResult();", app.LastHtml)
        Dim html = app.Get("ResultURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        ' Finds the control id in the grid row whose cell holds the name. The tempered
        ' (?:(?!</tr>).)* keeps the match inside one table row.
        Dim row = Regex.Match(html, "(ctl00\$ContentPlaceHolder1\$dgResult\$ctl\d+\$ctl00)(?:(?!</tr>).)*>" & name & "<", RegexOptions.Singleline).Groups(1).Value
        ' Posting that row's control sends the chosen RoleID back to the opener's hidden field.
        app.PostBack(Nothing, Nothing, row)
        Assert.Contains("forms[0][""h1""].value = '" & rid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S25_FBPickerUpdatesTheSelectedContact()
        Dim app = New WebApp().Login(), mail = Uid() & "@example.org"
        Dim rid = AddContact(app, "Before " & Uid(), mail)
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        ' The hidden hRID names the role to change, so Update renames that role instead of adding
        ' a contact. The opener and the database both get the new name.
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$hRID", CStr(rid)}, {"ctl00$ContentPlaceHolder1$txtName", "After " & rid}, {"ctl00$ContentPlaceHolder1$txtEmail", mail}}, "ctl00$btnUpdate")
        Assert.Contains("forms[0][""t1""].value = 'After " & rid & ",'", app.LastHtml)
        Assert.Equal("After " & rid, WebApp.Query("SELECT P.DisplayName FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE R.RoleID = @p0", rid).Rows(0)(0))
    End Sub
    <Fact>
    Public Sub S27_S29_LSPickerSearchesAndAutoPicksTheSingleHit()
        Dim app = New WebApp().Login(), name = "Lspick " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        app.Get("LSPicker.aspx?bp=LSResult.aspx&type=0&cid=LS")
        ' "-1" is posted as the tag filter together with a name search.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", name}, {"ddlSTagsFilter", "-1"}}, "btnSearch")
        ' The step number is read from the csid in the response link.
        Dim csid = CInt(Regex.Match(app.LastHtml, "&csid=(\d+)'").Groups(1).Value)
        Assert.Equal({rid}, StepRoles(csid))
        ' With exactly one hit, the result page writes the name and RoleID straight into the
        ' opener's fields. Here the fields are indexed with single quotes.
        Dim html = app.Get("LSResult.aspx?bp=LSResult.aspx&type=0&tid=t1&hid=h1&lid=l1&csid=" & csid)
        Assert.Contains("forms[0]['t1'].value = '" & name & "'", html)
        Assert.Contains("forms[0]['h1'].value = '" & rid & "'", html)
    End Sub

    <Fact>
    Public Sub S28_LSPickerListsContactsByInitialLetter()
        Dim app = New WebApp().Login(), name = "Qlist " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        app.Get("LSPicker.aspx?bp=LSResult.aspx&type=0&cid=LS")
        ' Choosing a letter posts back through the letter list's auto-postback with no button.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlLKeyFilter", "Q"}, {"ddlLTagsFilter", "-1"}}, Nothing, "ddlLKeyFilter")
        ' The response links the result frame with csid=-2, while the roles are read from SearchID
        ' -1.
        Assert.Contains("&csid=-2'", app.LastHtml)
        Assert.Contains(rid, StepRoles(-1))
    End Sub

    <Fact>
    Public Sub S35_MobileSearchListsMatchesOrAsksForCriteria()
        Dim app = New WebApp().Login(), name = "Mobi " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        app.Get("MobileSearch.aspx")
        ' A matching name lists the contact, while a random tagged name gives the no-results
        ' message.
        Assert.Contains(">" & name & "<", app.PostBack(New Dictionary(Of String, String) From {{"txtName", name}}, "btnSearch"))
        Assert.Contains("No results meet your criteria", app.PostBack(New Dictionary(Of String, String) From {{"txtName", "zz" & Uid()}}, "btnSearch"))
    End Sub

    <Fact>
    Public Sub S36_S37_JSONSearchListsLookupsAndRefusesAnEmptySearch()
        Dim app = New WebApp().Login()
        ' The achievements list must include "Orientation", which the attendance test posts as a
        ' criterion. An empty search must be refused.
        Assert.Contains("""Orientation""", app.Get("JSONSearch.ashx?Action=getachievements"))
        Assert.Contains("Nothing to search.", app.Get("JSONSearch.ashx?Action=search"))
    End Sub

    <Fact>
    Public Sub S36_JSONSearchWithOnlyBlankCriteriaHasNothingToSearch()
        Dim app = New WebApp().Login()
        ' One criterion with an empty value still counts as nothing to search.
        Assert.Contains("Nothing to search.", app.Get("JSONSearch.ashx?Action=search&data=" & Uri.EscapeDataString("{""GeneralSearch"":[{""Field"":""DisplayName"",""Value"":""""}]}")))
    End Sub
    <Fact>
    Public Sub S38_S39_EntityPickerAnswersTypeAheadAndDescription()
        ' Uses a plain WebClient with no session cookies, so these service calls are made without
        ' signing in.
        Using wc As New System.Net.WebClient()
            ' The script service takes a JSON body. Its replies follow the ASP.NET convention of
            ' wrapping the result in "d".
            wc.Headers("Content-Type") = "application/json; charset=utf-8"
            ' A type-ahead for the text "Admin" must list role 1 with its text and value.
            Assert.Contains("{""Text"":""Administrator (1)"",""Value"":""1""}", wc.UploadString(WebApp.BaseUrl & "EntityPicker.asmx/GetAllRolesActive", "{""context"":{""Text"":""Admin"",""NumberOfItems"":0}}"))
            wc.Headers("Content-Type") = "application/json; charset=utf-8"
            ' The description for RoleID 1 must be the same text the type-ahead shows.
            Assert.Equal("{""d"":""Administrator (1)""}", wc.UploadString(WebApp.BaseUrl & "EntityPicker.asmx/GetDescription", "{""RoleID"":1}"))
        End Using
    End Sub

    ' --- Search.2 (SearchBasicCust), search.3, SearchBasic2 and its RMS variant ---

    Private Shared Function Fields(ParamArray kv() As String) As Dictionary(Of String, String)
        Dim d As New Dictionary(Of String, String)
        ' Takes the values as key/value pairs. A trailing key with no value is ignored, so
        ' Fields("a","1","b") gives only a=1, and a repeated key keeps its last value.
        For i = 0 To kv.Length - 2 Step 2
            d(kv(i)) = kv(i + 1)
        Next
        Return d
    End Function

    <Fact>
    Public Sub S03_SearchBasicCustRunsANameSearch()
        Dim app = New WebApp().Login(), name = "Cust " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        ' Search.2 works like the basic bar: a new step holds only the contact searched for.
        Dim csid = SearchName(app, name, "Search.2.aspx?bp=SearchResult.aspx")
        Assert.Equal({rid}, StepRoles(csid))
        Assert.Contains("&csid=" & csid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S04_SearchBasicCustSavesIntersectsAndRemovesTheShortlist()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim a = AddContact(app, "Custsl " & tag & " Alpha", Uid() & "@example.org")
        Dim b = AddContact(app, "Custsl " & tag & " Bravo", Uid() & "@example.org")
        SearchName(app, "Custsl " & tag, "Search.2.aspx?bp=SearchResult.aspx")
        app.PostBack(Nothing, "btnClearSL")
        ' After clearing, the save holds both contacts. They are sorted before the compare because
        ' the stored order is not checked.
        app.PostBack(Nothing, "btnSaveSL")
        Assert.Equal({a, b}, StepRoles(0).OrderBy(Function(r) r))
        ' A new search for one name on the same bar becomes the current step.
        SearchName(app, "Custsl " & tag & " Bravo", Nothing)
        ' Intersect keeps only the shortlist roles that are also in the current step, which leaves
        ' b.
        app.PostBack(Nothing, "btnIntersectSL")
        Assert.Equal({b}, StepRoles(0))
        ' Viewing the shortlist shows the count of 1 left after the intersect.
        Assert.Contains("id=""lblSL"">1<", app.PostBack(Nothing, "btnViewSL"))
        app.PostBack(Nothing, "btnRemoveSL")
        Assert.Empty(StepRoles(0))
    End Sub

    <Fact>
    Public Sub S03_S06_TagStepNarrowsOnlyThePreviousStep()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim a = AddContact(app, "Tagx " & tag & " Alpha", Uid() & "@example.org")
        Dim b = AddContact(app, "Tagx " & tag & " Bravo", Uid() & "@example.org")
        For Each r In {a, b}
            ' Ticks the "Mailing List" row's checkbox, named by ContactsTests.InRow, on each
            ' contact's tag page.
            app.PostBack(Fields(ContactsTests.InRow(app.Get("NewTag.aspx?RoleID=" & r), "dgTags", "cbxTag", ">Mailing List<"), "on"), "btnAddTag")
        Next
        For Each page In {"Search.2.aspx?bp=SearchResult.aspx", "SearchBasic.aspx?bp=SearchResult.aspx", "SearchBasic2.aspx?bp=SearchResult.aspx", "SearchBasic2_RMS.aspx?bp=SearchResult.aspx"}
            SearchName(app, "Tagx " & tag & " Bravo", page)
            app.PostBack(Nothing, "btnSaveSL")   ' B now sits in the shortlist, outside the next search
            ' A new search for Alpha resets the steps, so this is step 1 and the tag-only search
            ' within it is step 2.
            SearchName(app, "Tagx " & tag & " Alpha", Nothing)
            ' Empty name fields with only a tag make a tag-only step inside step 1. Bravo is
            ' tagged too but lies outside step 1, so only Alpha stays.
            app.PostBack(Fields("ddlSearch1", "", "txtSearch1", "", "ddlTagNames", "Mailing List", "rblSearchOptions", "2"), "btnSearch")
            Assert.Equal({a}, StepRoles(2))
        Next
    End Sub

    <Fact>
    Public Sub S06_LeadersTickedAloneNarrowThePreviousStepToGroupLeaders()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim lead = AddContact(app, "Lead " & tag, Uid() & "@example.org")
        AddContact(app, "Lead " & tag & " Two", Uid() & "@example.org")
        ' A new team is created and its group roles page is opened to assign a role.
        app.Get("GroupRoles.aspx?GroupID=" & GroupsTests.NewTeam(app, "Team " & tag))
        ' The type-ahead's visible text and its hidden RoleID field are both posted to assign the
        ' first contact as Leader.
        app.PostBack(Fields("txtRoleID$actb", "Lead " & tag, "txtRoleID$actb$hfld", CStr(lead), "ddlRoles", "Leader"), "btnAssign")
        For Each page In {"Search.2.aspx?bp=SearchResult.aspx", "SearchBasic.aspx?bp=SearchResult.aspx", "SearchBasic2.aspx?bp=SearchResult.aspx", "SearchBasic2_RMS.aspx?bp=SearchResult.aspx"}
            ' The tagged name matches both contacts, so step 1 holds two roles before the
            ' leaders-only step.
            SearchName(app, "Lead " & tag, page)
            ' With only the group-leaders box ticked, searching within step 1 leaves just the
            ' contact assigned as Leader.
            app.PostBack(Fields("ddlSearch1", "", "txtSearch1", "", "cbxGroupLeaders", "on", "rblSearchOptions", "2"), "btnSearch")
            Assert.Equal({lead}, StepRoles(2))
        Next
    End Sub

    <Fact>
    Public Sub S06_S08_S10_AttendanceStepsNarrowThePreviousStep()
        Dim app = New WebApp().Login(), name = "Attn " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        For Each page In {"SearchBasic.aspx?bp=SearchResult.aspx", "SearchBasic2.aspx?bp=SearchResult.aspx", "SearchBasic2_RMS.aspx?bp=SearchResult.aspx"}
            app.Get(page)
            ' "Attended" ticked with no achievement chosen is no step of its own.
            app.PostBack(Fields("ddlSearch1", NameField, "txtSearch1", name, "chkAttended", "on", "rblSearchOptions", "1"), "btnSearch")
            ' A new search restarts the numbering, so its step is 1 on each bar.
            Assert.Contains("id=""hCSID"" type=""hidden"" value=""1""", app.LastHtml)
            Assert.Equal({rid}, StepRoles(1))
            If page.StartsWith("SearchBasic2_RMS") Then Continue For   ' its achievement lists are never filled
            ' Nobody attended the orientation, so "not attended" keeps the previous step, not all contacts.
            app.PostBack(Fields("ddlSearch1", "", "txtSearch1", "", "chkNotAttend", "on", "ddlNotAttendAchievements", "Orientation", "rblSearchOptions", "2"), "btnSearch")
            ' Step 2 must still hold the contact after the not-attended step.
            Assert.Equal({rid}, StepRoles(2))
        Next
    End Sub

    <Fact>
    Public Sub S05_ConfigurableSearchLoadsItsUserControls()
        Dim app = New WebApp().Login()
        ' The page loads the user control whose text box is checked for.
        Assert.Contains("name=""GeneralSearch$TextBox1""", app.Get("search.3.aspx"))
        ' A postback must keep the value typed into the control's text box.
        Assert.Contains("value=""kept""", app.PostBack(Fields("GeneralSearch$TextBox1", "kept")))
    End Sub

    <Fact>
    Public Sub S08_S09_SearchBasic2SplitsWordsAndKeepsTheShortlistByProcedures()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim a = AddContact(app, "Sbtwo " & tag & " Alpha", Uid() & "@example.org")
        Dim b = AddContact(app, "Sbtwo " & tag & " Beta", Uid() & "@example.org")
        ' The words are given in a different order from the name, and only Alpha's role matches,
        ' so this bar matches the words separately.
        Dim csid = SearchName(app, "Alpha Sbtwo " & tag, "SearchBasic2.aspx?bp=SearchResult.aspx")
        Assert.Equal({a}, StepRoles(csid))
        app.PostBack(Nothing, "btnClearSL")
        app.PostBack(Nothing, "btnSaveSL")
        ' A new search for both contacts is saved on top of Alpha. The shortlist then counts 2,
        ' with Alpha not counted twice.
        SearchName(app, "Sbtwo " & tag, Nothing)
        app.PostBack(Nothing, "btnSaveSL")
        Assert.Contains("id=""lblSL"">2<", app.LastHtml)
        ' Searching for Beta and intersecting leaves only b.
        SearchName(app, "Beta Sbtwo " & tag, Nothing)
        app.PostBack(Nothing, "btnIntersectSL")
        Assert.Equal({b}, StepRoles(0))
        app.PostBack(Nothing, "btnRemoveSL")
        Assert.Empty(StepRoles(0))
    End Sub

    <Fact>
    Public Sub S10_S11_RMSSearchMatchesTheWholePhraseAndKeepsTheShortlist()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim a = AddContact(app, "Rms " & tag & " Alpha", Uid() & "@example.org")
        ' ShowGr=1 makes the page show its group filters. This page also stays loaded for the
        ' searches below, which pass Nothing as page.
        Assert.Contains("id=""GroupFilters""", app.Get("SearchBasic2_RMS.aspx?bp=SearchResult.aspx&ShowGr=1"))
        ' The same words in another order find nothing on this bar, while the name's own order
        ' finds the contact.
        Assert.Empty(StepRoles(SearchName(app, "Alpha Rms " & tag, Nothing)))
        Dim csid = SearchName(app, "Rms " & tag & " Alpha", Nothing)
        Assert.Equal({a}, StepRoles(csid))
        app.PostBack(Nothing, "btnClearSL")
        app.PostBack(Nothing, "btnSaveSL")
        Assert.Equal({a}, StepRoles(0))
        app.PostBack(Nothing, "btnRemoveSL")
        Assert.Empty(StepRoles(0))
    End Sub

    ' --- result list variants ---

    <Fact>
    Public Sub S14_RMSResultShowsCustomFieldsAndTicksIntoTheShortlist()
        Dim app = New WebApp().Login(), name = "Rmsres " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        ' Sets the contact's "Membership Type" custom field to "Life", using the value list in
        ' that row of the field grid.
        app.PostBack(Fields(ContactsTests.InRow(app.Get("NewField.aspx?RoleID=" & rid), "dgField", "ddllv", ">Membership Type<"), "Life"), "btnAddField")
        Dim csid = SearchName(app, name)
        app.PostBack(Nothing, "btnClearSL")
        ' The RMS result list shows the custom field on the row.
        Assert.Contains("<div>Membership Type: Life</div>", app.Get("SearchResultRMS.aspx?bp=SearchResultRMS.aspx&csid=" & csid))
        ' The custom-field joins stay on postbacks.
        Assert.Contains("<div>Membership Type: Life</div>", app.PostBack(Fields("dgResult$ctl01$cbxSL", "on"), Nothing, "dgResult$ctl01$cbxSL"))
        Assert.Equal({rid}, StepRoles(0))
    End Sub

    ''' <summary>
    ''' Shared steps for result lists that are variants of one another: list the contact, tick it
    ''' into the shortlist, export the shortlist, then untick it.
    ''' </summary>
    Private Shared Sub ResultPageListsTicksAndExports(page As String)
        Dim app = New WebApp().Login(), name = "Variant " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        app.PostBack(Nothing, "btnClearSL")
        Assert.Contains(">" & name & "<", app.Get(page & "?bp=" & page & "&csid=" & csid))
        app.PostBack(Fields("dgResult$ctl01$cbxSL", "on"), Nothing, "dgResult$ctl01$cbxSL")
        Assert.Equal({rid}, StepRoles(0))
        app.PostBack(Fields("ddlExport", "ExcelExportShortlist"), Nothing, "ddlExport")
        ' A zip package, which an .xlsx file is, begins with the bytes "PK", so a first byte of
        ' "P" shows a file came back instead of a page.
        Assert.Equal(AscW("P"c), CInt(app.LastBytes(0)))
        ' Reloading the list brings back the grid, because the export answered with a file instead
        ' of a page.
        app.Get(page & "?bp=" & page & "&csid=" & csid)
        ' The checkbox is posted as the event target without its field, so it arrives unticked and
        ' the role leaves the shortlist.
        app.PostBack(Nothing, Nothing, "dgResult$ctl01$cbxSL")   ' untick
        Assert.Empty(StepRoles(0))
    End Sub

    <Fact>
    Public Sub S15_CCSResultListsTicksAndExports()
        ResultPageListsTicksAndExports("SearchResult_CCS.aspx")
    End Sub

    <Fact>
    Public Sub S16_SeltanoResultListsTicksAndExports()
        ResultPageListsTicksAndExports("SearchResult_Seltano.aspx")
    End Sub

    <Fact>
    Public Sub S20_RMSAdminListMergesTwoRoles()
        Dim app = New WebApp().Login(), name = "Rmsdup " & Uid()
        Dim keep = AddContact(app, name, Uid() & "@example.org")
        Dim remove = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name, "SearchBasic.aspx?Admin=1&bp=SearchResult_RMS.aspx")
        app.Get("SearchResult_RMS.aspx?Admin=1&csid=" & csid)
        ' Marks the second row for removal. The page must name the role with its "Personal" label
        ' and RoleID.
        app.PostBack(Nothing, Nothing, "dgResult$ctl02$lbnMergeSub")
        Assert.Contains("Remove: " & name & ", Personal (" & remove & ")", app.LastHtml)
        ' Merging into the first row must delete the role marked for removal.
        Assert.Contains("Merge records executed.", app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnMergeMain"))
        Assert.Empty(WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE RoleID = @p0", remove).Rows)
    End Sub

    <Fact>
    Public Sub S21_SeltanoAdminListDeletesAContact()
        Dim app = New WebApp().Login(), tag = Uid()
        Dim gone = AddContact(app, "Seldel " & tag & " Alpha", Uid() & "@example.org")
        AddContact(app, "Seldel " & tag & " Bravo", Uid() & "@example.org")
        Dim csid = SearchName(app, "Seldel " & tag, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin_Seltano.aspx")
        app.Get("SearchResult_admin_Seltano.aspx?Admin=1&csid=" & csid)
        ' Deletes the first row. The other contact must still be listed afterwards.
        Assert.Contains("Delete record executed.", app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnDelete"))
        Assert.Contains(">Seldel " & tag & " Bravo<", app.LastHtml)
        Assert.Empty(WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE RoleID = @p0", gone).Rows)
    End Sub

    <Fact>
    Public Sub S20_RMSAdminListDeletingTheLastContactSaysItWasDeleted()
        Dim app = New WebApp().Login(), name = "Rmsdel " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name, "SearchBasic.aspx?Admin=1&bp=SearchResult_RMS.aspx")
        app.Get("SearchResult_RMS.aspx?Admin=1&csid=" & csid)
        ' Deleting the only contact must show the empty list and the delete message together.
        Dim html = app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnDelete")
        Assert.Contains("No matching records found.", html)
        Assert.Contains("Delete record executed.", html)
    End Sub

    <Fact>
    Public Sub S21_SeltanoAdminListRecountsAfterADelete()
        Dim app = New WebApp().Login(), tag = Uid()
        AddContact(app, "Selcnt " & tag & " Alpha", Uid() & "@example.org")
        AddContact(app, "Selcnt " & tag & " Bravo", Uid() & "@example.org")
        Dim csid = SearchName(app, "Selcnt " & tag, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin_Seltano.aspx")
        ' The count label drops from 2 to 1 on the same postback as the delete.
        Assert.Contains(">2 Individuals<", app.Get("SearchResult_admin_Seltano.aspx?Admin=1&csid=" & csid))
        Assert.Contains(">1 Individual<", app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnDelete"))
    End Sub

    <Fact>
    Public Sub S22_CCSAdminListExportsTheResult()
        Dim app = New WebApp().Login(), name = "Ccsexp " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin_ccs.aspx")
        Assert.Contains(">" & name & "<", app.Get("SearchResult_admin_ccs.aspx?Admin=1&csid=" & csid))
        ' The export comes back as a zip package, so the name is looked for in its shared strings
        ' part, as in S13.
        app.PostBack(Fields("ddlExport", "ExcelExportResult"), Nothing, "ddlExport")
        Using zip As New ZipArchive(New MemoryStream(app.LastBytes)), r As New StreamReader(zip.GetEntry("xl/sharedStrings.xml").Open())
            Assert.Contains(">" & name & "<", r.ReadToEnd())
        End Using
    End Sub

    ' --- FB picker frames, prototypes, pickers, paging ---

    <Fact>
    Public Sub S30_FBFramesetHandsTheKeysToBothPanes()
        ' The frameset moves tp out of the bar's address and bp out of the result's. The
        ' attributes are HTML-encoded, hence &amp;.
        Dim html = New WebApp().Login().Get("FBSearch.aspx?tp=SearchURL.aspx&bp=ResultURL.aspx&tid=t1&hid=h1&type=0")
        Assert.Contains("src=""SearchURL.aspx?bp=ResultURL.aspx&amp;tid=t1&amp;hid=h1&amp;type=0""", html)
        Assert.Contains("value=""ResultURL.aspx?tp=SearchURL.aspx&amp;tid=t1&amp;hid=h1&amp;type=0""", html)
    End Sub

    <Fact>
    Public Sub S31_FBSearchMasterReturnsTheIdAndPostsTheOpenerBack()
        Dim app = New WebApp().Login(), name = "Fbmaster " & Uid()
        ' With shid=1 and PB=y, adding a contact writes the name with its RoleID into the opener's
        ' field and posts the opener back.
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0&shid=1&PB=y")
        app.PostBack(Fields("ctl00$ContentPlaceHolder1$txtName", name, "ctl00$ContentPlaceHolder1$txtEmail", Uid() & "@example.org"), "ctl00$btnAdd")
        Dim rid = WebApp.Query("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.DisplayName = @p0", name).Rows(0)(0)
        ' One or more spaces are allowed between the comma and the bracketed RoleID.
        Assert.Matches("\[""t1""\]\.value = '" & name & ", +\(" & rid & "\)'", app.LastHtml)
        Assert.Contains("WID.__doPostBack(""t1"",'');", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S32_FBResultMasterSaysWhenNothingWasFound()
        Dim app = New WebApp().Login()
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        ' An unknown name and address must leave the result pane with its "No records found."
        ' message.
        app.PostBack(Fields("ctl00$ContentPlaceHolder1$txtName", "Nobody " & Uid(), "ctl00$ContentPlaceHolder1$txtEmail", Uid() & "@nowhere.example"), "ctl00$btnSearch")
        Assert.Contains(">No records found.<", app.Get("ResultURL.aspx?tid=t1&hid=h1&lid=l1&type=0"))
    End Sub

    <Fact>
    Public Sub S33_S34_WebPartPageLoadsBothUserControls()
        Dim app = New WebApp().Login()
        Assert.Contains("Hello World", app.Get("WPSearch.aspx"))
        ' Posting the second control's text box must return the typed value.
        Assert.Contains("value=""typed""", app.PostBack(Fields("myControl2$TextBox1", "typed"), "Button1"))
    End Sub

    <Fact>
    Public Sub S40_S41_S47_TestPickerSuggestsAndReturnsThePickedRole()
        Dim app = New WebApp().Login(), name = "Acpick " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        app.Get("TestPicker.aspx")
        ' The page's FB picker opens the search frameset with its own text and hidden field ids as
        ' tid and hid.
        Assert.Contains("FBSearch.aspx?tid=draraVelPickerFBTB1_txtDisplay&amp;hid=draraVelPickerFBTB1_hfld", app.LastHtml)
        ' Posts the __CALLBACKID and __CALLBACKPARAM fields of an ASP.NET client callback to the
        ' type-ahead. The reply lists the role as a pair of RoleID and "name (RoleID)".
        Assert.Contains("[""" & rid & """,""" & name & " (" & rid & ")""]", app.PostBack(Fields("__CALLBACKID", "draraVelPickerACTB1$actb", "__CALLBACKPARAM", "1|" & name)))
        app.Get("TestPicker.aspx")
        ' Submits both pickers filled with the same role, and the page must alert that RoleID and
        ' keep the type-ahead's hidden value.
        app.PostBack(Fields("draraVelPickerFBTB1$hfld", CStr(rid), "draraVelPickerFBTB1$txtDisplay", name, "draraVelPickerACTB1$actb", name, "draraVelPickerACTB1$actb$hfld", CStr(rid)), "Button1")
        Assert.Contains("alert('" & rid & "')", app.LastHtml)
        Assert.Contains("name=""draraVelPickerACTB1$actb$hfld"" value=""" & rid & """", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S42_GroupPickerSuggestsAGroupThatTheSearchFilters()
        Dim app = New WebApp().Login()
        app.Get("TestPicker.aspx")
        ' The group type-ahead must offer group 1 for the typed prefix.
        Assert.Contains("[""1"",""draraVel""]", app.PostBack(Fields("__CALLBACKID", "draraVelPickerGRTB1$actb", "__CALLBACKPARAM", "1|drara")))
        app.Get("SearchBasic.aspx?bp=SearchResult.aspx")
        ' Posting only the group filter with a new search must put role 1 into step 1.
        app.PostBack(Fields("grtbGroups$actb", "draraVel", "grtbGroups$actb$hfld", "1", "rblSearchOptions", "1"), "btnSearch")
        Assert.Contains(1, StepRoles(1))
    End Sub

    <Fact>
    Public Sub S04_S05_S07_S09_S11_ShortlistMsgAndSmsOpenTheSchedulerNewContactAndOrganisationTheirPages()
        Dim app = New WebApp().Login()
        For Each bar In {"SearchBasic.aspx?bp=SearchResult.aspx", "Search.2.aspx?bp=SearchResult.aspx", "SearchBasic2.aspx?bp=SearchResult.aspx", "SearchBasic2_RMS.aspx?bp=SearchResult_RMS.aspx", "search.3.aspx"}
            ' Each pair is a shortlist button and the scheduler message type it should open.
            For Each b In {Tuple.Create("btnMsgSL", "Email"), Tuple.Create("btnSMSSL", "SMS")}
                app.Get(bar)
                ' The button redirects to the scheduler with MS set, and the matching option must
                ' be selected there.
                Assert.Matches("<option selected=""selected"" value=""\d+"">" & b.Item2 & "</option>", app.PostBack(Nothing, b.Item1))
                Assert.Contains("EventScheduler.aspx?MS=" & b.Item2, app.LastUrl)
            Next
            ' SearchBasic2 and its RMS variant are left out of the new contact and organisation
            ' link check.
            If bar.StartsWith("SearchBasic2") Then Continue For
            Dim html = app.Get(bar)
            For Each l In {Tuple.Create("rlbnNewContact", "AddNewPerson.aspx"), Tuple.Create("rlbnNewOrganisation", "AddNewOrg.aspx")}
                ' Takes the address that the link's onclick opens with window.open, where &#39; is
                ' the encoded quote.
                Dim url = Regex.Match(html, "id=""" & l.Item1 & """ onclick=""window\.open\(&#39;([^&]*)&#39;").Groups(1).Value
                Assert.Equal(l.Item2, url)
                ' A new client sharing the cookies opens the page signed in, as the popup window
                ' would, and the form must post to that same page.
                Assert.Contains("action=""" & l.Item2 & """", New WebApp() With {.Cookies = app.Cookies}.Get(url))
            Next
        Next
    End Sub

    <Fact>
    Public Sub S43_GroupRolePickerSuggestsTheGroupsRolesAndAddsThePick()
        Dim app = New WebApp().Login()
        app.Get("AddNewPerson2.aspx")
        ' A callback to the group-role type-ahead must list an entry for each of the three group
        ' roles.
        Dim list = app.PostBack(Fields("__CALLBACKID", "grouproles$actb", "__CALLBACKPARAM", "1|drara"))
        Assert.Contains("[""ORG1 (Leader)"",""draraVel (Leader)""]", list)
        Assert.Contains("[""ORG1 (Admin)"",""draraVel (Admin)""]", list)
        Assert.Contains("[""ORG1 (Member)"",""draraVel (Member)""]", list)
        ' An unknown group name must return none of them.
        Assert.DoesNotContain("ORG1", app.PostBack(Fields("__CALLBACKID", "grouproles$actb", "__CALLBACKPARAM", "1|nosuchgroup")))
        app.Get("AddNewPerson2.aspx")
        ' Saving the picked group role must add it as a row on the page.
        Assert.Contains("<td>draraVel (Leader)</td>", app.PostBack(Fields("grouproles$actb", "draraVel (Leader)", "grouproles$actb$hfld", "ORG1 (Leader)"), "btnsaveroles"))
    End Sub

    <Fact>
    Public Sub S44_TextBoxPickerOpensTheSearchFramesAndGetsThePickBack()
        Dim app = New WebApp().Login(), name = "Tbpick " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        ' The project contact page's picker opens the search frameset through window.open. The
        ' address after the "/draraVel/" prefix is captured and then entity-decoded.
        Dim url = WebUtility.HtmlDecode(Regex.Match(app.Get("PjtContact.aspx"), "window\.open\(&#39;/draraVel/(draraVel/Contacts/Search/Search\.aspx\?[^&]*(?:&amp;[^&#]*)*)&#39;").Groups(1).Value)
        Assert.Contains("tp=LSPicker.aspx&bp=LSResult.aspx&tid=txtNewRecipient_txtDisplay&hid=txtNewRecipient_hfld", url)
        ' Runs the same search as a browser would through the frames. With a single hit, the
        ' result frame writes the RoleID into the page's hidden field.
        Dim html = FramesetSearch(app, url, Fields("ddlSearch1", NameField, "txtSearch1", name, "ddlSTagsFilter", "-1"))
        Assert.Contains("forms[0]['txtNewRecipient_hfld'].value = '" & rid & "'", html)
    End Sub

    <Fact>
    Public Sub S45_ResultGridPagesTenRowsAtATime()
        Dim app = New WebApp().Login(), tag = Uid()
        ' Eleven contacts one more than a page. The two-digit numbers (01 to 11) make text order
        ' follow number order, so 11 comes last.
        For i = 1 To 11
            AddContact(app, "Pg" & tag & " " & i.ToString("00"), Uid() & "@example.org")
        Next
        Dim csid = SearchName(app, "Pg" & tag)
        ' Counts the cells holding one of the tagged names on a page.
        Dim rows = Function(h As String) Regex.Matches(h, "<td>Pg" & tag & " \d\d<").Count
        Assert.Equal(10, rows(app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=" & csid)))
        Assert.Contains("id=""lblTotalPages"">2<", app.LastHtml)
        ' The next page holds only the eleventh contact, and the next button is shown disabled.
        Assert.Contains("<td>Pg" & tag & " 11<", app.PostBack(Nothing, Nothing, "NextPage"))
        Assert.Equal(1, rows(app.LastHtml))
        Assert.Contains("id=""NextPage"" class=""PagingDisabled""", app.LastHtml)
        ' Choosing page 1 in the page list brings back a full page of 10.
        Assert.Equal(10, rows(app.PostBack(Fields("cmbPage", "1"), Nothing, "cmbPage")))
    End Sub

    <Fact>
    Public Sub S46_TypeAheadTestPageListsAndPicksARole()
        Dim app = New WebApp().Login(), tag = "Typeah " & Uid()
        AddContact(app, tag & " Alpha", Uid() & "@example.org")
        Dim rid = AddContact(app, tag & " Bravo", Uid() & "@example.org")
        app.Get("test.aspx")
        ' Typing in txtRole posts back and fills ddlRole with the matching roles, Bravo's RoleID
        ' among them.
        Assert.Contains("value=""" & rid & """>", app.PostBack(Fields("txtRole", tag), Nothing, "txtRole"))
        ' Picking a role stores it in the hidden hRoleID, and the list is no longer rendered.
        app.PostBack(Fields("txtRole", tag, "ddlRole", CStr(rid)), Nothing, "ddlRole")
        Assert.Contains("id=""hRoleID"" type=""hidden"" value=""" & rid & """", app.LastHtml)
        Assert.DoesNotContain("id=""ddlRole""", app.LastHtml)
    End Sub
End Class

Imports System.IO
Imports System.IO.Compression

Public Class SearchTests
    Const NameField As String = "tlk|DisplayName|FirstName|MiddleName|LastName|OtherName"

    ''' <summary>Adds a person through the FB picker's search pane (SearchURL, button Add) and returns the new RoleID.</summary>
    Private Shared Function AddContact(app As WebApp, name As String, email As String) As Integer
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$ContentPlaceHolder1$txtName", name}, {"ctl00$ContentPlaceHolder1$txtEmail", email}}, "ctl00$btnAdd")
        Return CInt(WebApp.Query("SELECT R.RoleID FROM tblCtcRoles R INNER JOIN tblCtcPersons P ON P.PersonID = R.PersonID WHERE P.DisplayName = @p0 AND R.Email1 = @p1", name, email).Rows(0)(0))
    End Function

    ''' <summary>Runs a name search in the search bar (SearchBasic by default) and returns the search step (hCSID).</summary>
    Private Shared Function SearchName(app As WebApp, text As String, Optional page As String = "SearchBasic.aspx?bp=SearchResult.aspx", Optional newSearch As Boolean = True) As Integer
        If page IsNot Nothing Then app.Get(page)
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", text}, {"rblSearchOptions", If(newSearch, "1", "2")}}, "btnSearch")
        Return CInt(Regex.Match(app.LastHtml, "id=""hCSID"" type=""hidden"" value=""(\d+)""").Groups(1).Value)
    End Function

    Private Shared Function StepRoles(csid As Integer) As List(Of Integer)
        Return WebApp.Query("SELECT RoleID FROM tblCtcShortlist WHERE LoginID = 1 AND SearchID = @p0", csid).Rows.Cast(Of System.Data.DataRow)().Select(Function(r) CInt(r(0))).ToList()
    End Function

    Private Shared Function Uid() As String
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    <Fact>
    Public Sub S02_SearchFramesetHandsItsKeysToBothFrames()
        Dim html = New WebApp().Get("Search.aspx?tp=LSPicker.aspx&bp=LSResult.aspx&tid=txt1")
        Assert.Contains("name=""SearchBar""", html)
        Assert.Contains("name=""SearchResult""", html)
        Assert.Contains("frmTop", html)
    End Sub

    <Fact>
    Public Sub S01_PleaseWaitServesThroughTheHost()
        Dim app As New WebApp()
        Assert.Contains("Please wait", app.Get("PleaseWait.aspx"))
        Assert.Contains("Please wait", app.PostBack(Nothing))
    End Sub

    <Fact>
    Public Sub S24_FBPickerAddsTypedPersonAndReturnsItToTheOpener()
        Dim app = New WebApp().Login(), name = "Fbadd " & Uid()
        Dim rid = AddContact(app, name, name.Replace(" ", ".") & "@example.org")
        Assert.Contains("forms[0][""t1""].value = '" & name & ",'", app.LastHtml)
        Assert.Contains("forms[0][""h1""].value = '" & rid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S06_SearchBasicFindsAContactAddedThroughAPage()
        Dim app = New WebApp().Login(), name = "Finder " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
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
        Dim second = SearchName(app, "Beta", Nothing, False)
        Assert.Equal(first + 1, second)
        Assert.Equal({b}, StepRoles(second))
    End Sub

    <Fact>
    Public Sub S06_SearchWithoutCriteriaAsksForOne()
        Dim app = New WebApp().Login()
        app.Get("SearchBasic.aspx?bp=SearchResult.aspx")
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", " "}}, "btnSearch")
        Assert.Contains("Please select a search criteria to perform search", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S07_ShortlistSaveRemoveAndClear()
        Dim app = New WebApp().Login(), name = "Shorty " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        SearchName(app, name)
        app.PostBack(Nothing, "btnClearSL")
        Assert.Empty(StepRoles(0))
        app.PostBack(Nothing, "btnSaveSL")
        Assert.Equal({rid}, StepRoles(0))
        Assert.Contains("id=""lblSL"">1<", app.LastHtml)
        app.PostBack(Nothing, "btnRemoveSL")
        Assert.Empty(StepRoles(0))
    End Sub

    <Fact>
    Public Sub S12_ResultListShowsTheStepAndTicksIntoTheShortlist()
        Dim app = New WebApp().Login(), name = "Resulty " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        app.PostBack(Nothing, "btnClearSL")
        Dim html = app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=" & csid)
        Assert.Contains(">" & name & "<", html)
        Assert.Contains("1 Individual<", html)
        app.PostBack(New Dictionary(Of String, String) From {{"dgResult$ctl01$cbxSL", "on"}}, Nothing, "dgResult$ctl01$cbxSL")
        Assert.Equal({rid}, StepRoles(0))
        Assert.Contains("No matching records found.", app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=999"))
    End Sub

    <Fact>
    Public Sub S13_ExportsTheSearchResultToExcel()
        Dim app = New WebApp().Login(), name = "Exporty " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name)
        app.Get("SearchResult.aspx?bp=SearchResult.aspx&csid=" & csid)
        app.PostBack(New Dictionary(Of String, String) From {{"ddlExport", "ExcelExportResult"}}, Nothing, "ddlExport")
        Using zip As New ZipArchive(New MemoryStream(app.LastBytes)), r As New StreamReader(zip.GetEntry("xl/sharedStrings.xml").Open())
            Dim xml = r.ReadToEnd()
            Assert.Contains(">" & name & "<", xml)
            Assert.Contains(">Row No<", xml)
        End Using
    End Sub

    <Fact>
    Public Sub S17_S18_AdminListMergesTwoDuplicateRoles()
        Dim app = New WebApp().Login(), name = "Dupe " & Uid()
        Dim keep = AddContact(app, name, Uid() & "@example.org")
        Dim remove = AddContact(app, name, Uid() & "@example.org")
        Dim csid = SearchName(app, name, "SearchBasic.aspx?Admin=1&bp=SearchResult_admin.aspx")
        Assert.Contains("Contact Administration", app.LastHtml)
        Dim html = app.Get("SearchResult_admin.aspx?Admin=1&csid=" & csid)
        Dim rows = Regex.Matches(html, "dgResult\$(ctl\d+)\$lbnMergeSub").Cast(Of Match)().Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(2, rows.Count)
        ' Rows are sorted by name, then RoleID: the second row holds the later role.
        app.PostBack(Nothing, Nothing, "dgResult$" & rows(1) & "$lbnMergeSub")
        Assert.Contains("Remove: " & name, app.LastHtml)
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
        app.PostBack(Nothing, Nothing, "dgResult$ctl01$lbnDelete")
        Assert.Contains("Delete record executed.", app.LastHtml)
        Assert.Equal(0, WebApp.Query("SELECT P.PersonID FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE R.RoleID = @p0", gone).Rows.Count)
        Assert.Contains("Delme " & tag & " B", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S23_S26_FBPickerFindsDuplicateAndReturnsTheChosenOne()
        Dim app = New WebApp().Login(), name = "Dupfind " & Uid(), mail = Uid() & "@example.org"
        Dim rid = AddContact(app, name, mail)
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$ContentPlaceHolder1$txtName", name}, {"ctl00$ContentPlaceHolder1$txtEmail", mail}}, "ctl00$btnSearch")
        Assert.Contains("showResult();", app.LastHtml)
        Dim html = app.Get("ResultURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        Dim row = Regex.Match(html, "(ctl00\$ContentPlaceHolder1\$dgResult\$ctl\d+\$ctl00)(?:(?!</tr>).)*>" & name & "<", RegexOptions.Singleline).Groups(1).Value
        app.PostBack(Nothing, Nothing, row)
        Assert.Contains("forms[0][""h1""].value = '" & rid & "'", app.LastHtml)
    End Sub

    <Fact>
    Public Sub S25_FBPickerUpdatesTheSelectedContact()
        Dim app = New WebApp().Login(), mail = Uid() & "@example.org"
        Dim rid = AddContact(app, "Before " & Uid(), mail)
        app.Get("SearchURL.aspx?tid=t1&hid=h1&lid=l1&type=0")
        app.PostBack(New Dictionary(Of String, String) From {{"ctl00$hRID", CStr(rid)}, {"ctl00$ContentPlaceHolder1$txtName", "After " & rid}, {"ctl00$ContentPlaceHolder1$txtEmail", mail}}, "ctl00$btnUpdate")
        Assert.Contains("forms[0][""t1""].value = 'After " & rid & ",'", app.LastHtml)
        Assert.Equal("After " & rid, WebApp.Query("SELECT P.DisplayName FROM tblCtcPersons P INNER JOIN tblCtcRoles R ON R.PersonID = P.PersonID WHERE R.RoleID = @p0", rid).Rows(0)(0))
    End Sub
    <Fact>
    Public Sub S27_S29_LSPickerSearchesAndAutoPicksTheSingleHit()
        Dim app = New WebApp().Login(), name = "Lspick " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        app.Get("LSPicker.aspx?bp=LSResult.aspx&type=0&cid=LS")
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSearch1", NameField}, {"txtSearch1", name}, {"ddlSTagsFilter", "-1"}}, "btnSearch")
        Dim csid = CInt(Regex.Match(app.LastHtml, "&csid=(\d+)'").Groups(1).Value)
        Assert.Equal({rid}, StepRoles(csid))
        Dim html = app.Get("LSResult.aspx?bp=LSResult.aspx&type=0&tid=t1&hid=h1&lid=l1&csid=" & csid)
        Assert.Contains("forms[0]['t1'].value = '" & name & "'", html)
        Assert.Contains("forms[0]['h1'].value = '" & rid & "'", html)
    End Sub

    <Fact>
    Public Sub S28_LSPickerListsContactsByInitialLetter()
        Dim app = New WebApp().Login(), name = "Qlist " & Uid()
        Dim rid = AddContact(app, name, Uid() & "@example.org")
        app.Get("LSPicker.aspx?bp=LSResult.aspx&type=0&cid=LS")
        app.PostBack(New Dictionary(Of String, String) From {{"ddlLKeyFilter", "Q"}, {"ddlLTagsFilter", "-1"}}, Nothing, "ddlLKeyFilter")
        Assert.Contains("&csid=-2'", app.LastHtml)
        Assert.Contains(rid, StepRoles(-1))
    End Sub

    <Fact>
    Public Sub S35_MobileSearchListsMatchesOrAsksForCriteria()
        Dim app = New WebApp().Login(), name = "Mobi " & Uid()
        AddContact(app, name, Uid() & "@example.org")
        app.Get("MobileSearch.aspx")
        Assert.Contains(">" & name & "<", app.PostBack(New Dictionary(Of String, String) From {{"txtName", name}}, "btnSearch"))
        Assert.Contains("No results meet your criteria", app.PostBack(New Dictionary(Of String, String) From {{"txtName", "zz" & Uid()}}, "btnSearch"))
    End Sub

    <Fact>
    Public Sub S36_S37_JSONSearchListsLookupsAndRefusesAnEmptySearch()
        Dim app = New WebApp().Login()
        Assert.Contains("""Orientation""", app.Get("JSONSearch.ashx?Action=getachievements"))
        Assert.Contains("Nothing to search.", app.Get("JSONSearch.ashx?Action=search"))
    End Sub
    <Fact>
    Public Sub S38_S39_EntityPickerAnswersTypeAheadAndDescription()
        Using wc As New System.Net.WebClient()
            wc.Headers("Content-Type") = "application/json; charset=utf-8"
            Assert.Contains("{""Text"":""Administrator (1)"",""Value"":""1""}", wc.UploadString(WebApp.BaseUrl & "EntityPicker.asmx/GetAllRolesActive", "{""context"":{""Text"":""Admin"",""NumberOfItems"":0}}"))
            wc.Headers("Content-Type") = "application/json; charset=utf-8"
            Assert.Equal("{""d"":""Administrator (1)""}", wc.UploadString(WebApp.BaseUrl & "EntityPicker.asmx/GetDescription", "{""RoleID"":1}"))
        End Using
    End Sub
End Class

Imports System.Diagnostics
Imports System.IO
Imports ClosedXML.Excel
Imports NPOI.HSSF.UserModel

Public Class ImportExportTests
    ''' <summary>
    ''' Each map entry is "Alias=code|table|column|length", and entries are joined by "&amp;". Test
    ''' I03 reads back a Length of 200 for Email1, which matches the last piece of its entry. Tests
    ''' build other maps by appending entries to this one, or by marking an alias as a key.
    ''' </summary>
    Private Const PersonMap As String = "FirstName=003|tblCtcPersons|FirstName|100&LastName=005|tblCtcPersons|LastName|200&Email1=048|tblCtcRoles|Email1|200&ContactGroup=999|tblCtcRoleTags|TagName|300"

    Private Shared Function Tag() As String
        ' The "N" format has no hyphens, so this gives 8 hex characters from a new GUID. Names,
        ' e-mails and tags built with it differ on each run, so queries by value on the shared
        ' database find only this test's rows.
        Return Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ''' <summary>Saves a new map on IEMaps as its Save button does (the page's script fills hMapName and hNewMapsValue); returns its MapID.</summary>
    Private Shared Function NewMap(app As WebApp, name As String, fields As String, Optional type As String = "B") As Integer
        ' Every PostBack in these tests follows a Get of the same page, so the form it posts comes
        ' from that page.
        app.Get("IEMaps.aspx")
        ' The ddlMaps value -1 saves a new map rather than editing one. "B" is the default map
        ' type, and the export tests pass "E" instead.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", "-1"}, {"ddlMapTypes", type}, {"hMapName", name}, {"hNewMapsValue", fields}}, "btnSave")
        ' This relies on the name being unique. If the save failed, Rows(0) throws here, so a
        ' refused save fails the calling test at this line.
        Return CInt(WebApp.Query("SELECT MapID FROM tblCtcIEMaps WHERE MapName = @p0", name).Rows(0)(0))
    End Function

    ''' <summary>
    ''' Each inner array becomes one row, written from cell A1; ClosedXML cells are 1-based, hence
    ''' the +1. The sheet is named People, and the import page lists it as "People$".
    ''' </summary>
    Private Shared Function Workbook(ParamArray rows()() As Object) As Byte()
        Using wb As New XLWorkbook(), ms As New MemoryStream()
            Dim ws = wb.Worksheets.Add("People")
            For r = 0 To rows.Length - 1
                For c = 0 To rows(r).Length - 1
                    ws.Cell(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            ' ToArray copies the whole stream buffer, whatever the current position is after
            ' SaveAs.
            wb.SaveAs(ms)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>The same as an Excel 97-2003 workbook (.xls).</summary>
    Private Shared Function Workbook97(ParamArray rows()() As Object) As Byte()
        ' NPOI's HSSF classes write the older binary .xls format. Rows and cells here are 0-based,
        ' and every value is written as text through CStr.
        Dim wb As New HSSFWorkbook()
        Dim ws = wb.CreateSheet("People")
        For r = 0 To rows.Length - 1
            Dim row = ws.CreateRow(r)
            For c = 0 To rows(r).Length - 1
                row.CreateCell(c).SetCellValue(CStr(rows(r)(c)))
            Next
        Next
        Using ms As New MemoryStream()
            ' The workbook must be written while the stream is still open, before Using disposes
            ' it.
            wb.Write(ms)
            Return ms.ToArray()
        End Using
    End Function

    <Fact>
    Public Sub I03_NewMapStoresItsFieldsInOrder()
        Dim app = New WebApp().Login(), name = "Map " & Tag()
        ' "&Skip=" adds a fifth entry that has no field definition. The assertions expect
        ' FieldCount 5 and a NULL alias in last place, so such an entry is still stored.
        Dim id = NewMap(app, name, PersonMap & "&Skip=")
        Assert.Equal(5, CInt(WebApp.Query("SELECT FieldCount FROM tblCtcIEMaps WHERE MapID = @p0", id).Rows(0)(0)))
        ' Ordering by FieldOrder returns the aliases in the order they were posted. The DBNull
        ' alias of the Skip entry is mapped to "" for the comparison.
        Dim f = WebApp.Query("SELECT Alias, FieldName, Length, IsKey FROM tblCtcIEMapFields WHERE MapID = @p0 ORDER BY FieldOrder", id)
        Assert.Equal({"FirstName", "LastName", "Email1", "ContactGroup", ""}, f.Rows.Cast(Of System.Data.DataRow).Select(Function(r) If(TypeOf r(0) Is DBNull, "", CStr(r(0)))).ToArray())
        ' Rows(2) is Email1, whose entry ends in 200.
        Assert.Equal(200, CInt(f.Rows(2)("Length")))
        ' the page reloads the new map into its list
        Assert.Contains("<option selected=""selected"" value=""" & id & """>" & name & "</option>", app.LastHtml)
        Assert.Contains("Email1", app.LastHtml)
    End Sub

    <Fact>
    Public Sub I03_SameMapNameTwiceIsRefused()
        Dim app = New WebApp().Login(), name = "Map " & Tag()
        ' The second save below posts no ddlMapTypes, yet it is refused on the name alone, and the
        ' row count stays at 1.
        NewMap(app, name, PersonMap)
        app.Get("IEMaps.aspx")
        Dim html = app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", "-1"}, {"hMapName", name}, {"hNewMapsValue", PersonMap}}, "btnSave")
        Assert.Contains("Map name already existed.", html)
        Assert.Equal(1, WebApp.Query("SELECT MapID FROM tblCtcIEMaps WHERE MapName = @p0", name).Rows.Count)
        app.Get("IEMaps.aspx")
        ' An empty name on a new map (ddlMaps -1) is rejected with its own message.
        Assert.Contains("Map name required.", app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", "-1"}, {"hMapName", ""}}, "btnSave"))
    End Sub

    <Fact>
    Public Sub I03_EditingAMapTrimsAndRenamesItsFields()
        Dim app = New WebApp().Login()
        Dim id = NewMap(app, "Map " & Tag(), PersonMap)
        app.Get("IEMaps.aspx?DVAL=" & id)
        ' When an existing map is edited, an empty hMapName is accepted. "*" after an alias marks
        ' it as a key, and the text after " » " becomes the header. LastName and ContactGroup are
        ' left out of the post, so they are dropped, and Email1 now comes first.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", id.ToString()}, {"hMapName", ""}, {"hNewMapsValue", "Email1* » Mail=048|tblCtcRoles|Email1|200&FirstName=003|tblCtcPersons|FirstName|100"}}, "btnSave")
        Dim f = WebApp.Query("SELECT Alias, Header, IsKey FROM tblCtcIEMapFields WHERE MapID = @p0 ORDER BY FieldOrder", id)
        Assert.Equal(2, f.Rows.Count)
        ' Alias keeps only "Email1": both the star and the header part are stripped from it.
        Assert.Equal("Email1", f.Rows(0)("Alias"))
        Assert.Equal("Mail", f.Rows(0)("Header"))
        Assert.True(CBool(f.Rows(0)("IsKey")))
        ' FieldCount follows the trimmed list: 4 fields before the edit, 2 after.
        Assert.Equal(2, CInt(WebApp.Query("SELECT FieldCount FROM tblCtcIEMaps WHERE MapID = @p0", id).Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub I04_AdvancedOpensMapSettingsForTheMap()
        Dim app = New WebApp().Login()
        Dim id = NewMap(app, "Map " & Tag(), PersonMap)
        app.Get("IEMaps.aspx?DVAL=" & id)
        ' The answer to btnRealias carries a link to MapSettings.aspx with this map's id.
        Assert.Contains("MapSettings.aspx?MapID=" & id, app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", id.ToString()}}, "btnRealias"))
    End Sub

    <Fact>
    Public Sub I05_MapSettingsSavesHeadersAndKeys()
        Dim app = New WebApp().Login()
        Dim id = NewMap(app, "Map " & Tag(), PersonMap)
        Dim html = app.Get("MapSettings.aspx?MapID=" & id)
        Assert.Contains("LastName", html)
        ' The grid's input names are read from the HTML rather than built by hand, so the test
        ' does not depend on the grid's naming scheme. PersonMap has four fields, so there are
        ' four txtHeader inputs.
        Dim names = Regex.Matches(html, "name=""(dgMapFields[^""]*txtHeader)""").Cast(Of Match).Select(Function(m) m.Groups(1).Value).ToList()
        Assert.Equal(4, names.Count)
        ' The first row's header is set. The third row's checkbox is ticked by swapping txtHeader
        ' for cbxIsKey in its name, which relies on both controls sharing the row prefix. "on" is
        ' what a browser sends for a ticked box; unticked boxes are simply not posted.
        Dim fields As New Dictionary(Of String, String) From {{names(0), "Given name"}, {names(2).Replace("txtHeader", "cbxIsKey"), "on"}}
        app.PostBack(fields, "btnUpdate")
        Dim f = WebApp.Query("SELECT Header, IsKey FROM tblCtcIEMapFields WHERE MapID = @p0 ORDER BY FieldOrder", id)
        Assert.Equal("Given name", f.Rows(0)("Header"))
        ' The second row's header was not filled in, and it is stored as NULL rather than as an
        ' empty string.
        Assert.True(TypeOf f.Rows(1)("Header") Is DBNull)
        Assert.True(CBool(f.Rows(2)("IsKey")))
        ' Only the box that was ticked becomes a key, so the first row stays False.
        Assert.False(CBool(f.Rows(0)("IsKey")))
        Assert.Contains("value=""Given name""", app.LastHtml)
    End Sub

    ''' <summary>Uploads a file on ImportContacts and imports its first sheet through the map; returns the page.</summary>
    Private Shared Function Import(app As WebApp, mapId As Integer, fileName As String, content As Byte(), sheet As String) As String
        app.Get("ImportContacts.aspx")
        ' The upload posts the file through the CSVChooser input with btnImport. Its answer must
        ' list the sheet before btnImportNow can choose it.
        app.PostBackFile(Nothing, "btnImport", "CSVChooser", fileName, content)
        Assert.Contains(">" & sheet & "</option>", app.LastHtml)
        ' Sheet names carry a "$" suffix: "People$" for workbooks and "Sheet1$" for a CSV file.
        Return app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", mapId.ToString()}, {"ddlSheetName", sheet}}, "btnImportNow")
    End Function

    <Fact>
    Public Sub I01_UploadPreviewsTheSheet()
        Dim app = New WebApp().Login(), t = Tag()
        app.Get("ImportContacts.aspx")
        ' the page's lists keep the database connection string out of __VIEWSTATE
        Dim viewState = Convert.FromBase64String(Regex.Match(app.LastHtml, "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value)
        Assert.DoesNotContain("Password=", Text.Encoding.UTF8.GetString(viewState))
        Dim html = app.PostBackFile(Nothing, "btnImport", "CSVChooser", "p.xlsx", Workbook({"First", "Last"}, {"Ann", "Lee" & t}, {"Bob", "Tan" & t}))
        Assert.Contains("People$", html)
        Assert.Contains("Lee" & t, html)
        Assert.Contains("Import [People$] Now", html)
        ' The third argument names the dropdown as the source of the postback, since no button is
        ' clicked. The second data row is checked only after the row limit is raised to 10.
        html = app.PostBack(New Dictionary(Of String, String) From {{"ddlMaxRows", "10"}}, Nothing, "ddlMaxRows")
        Assert.Contains("Tan" & t, html)
        ' Clearing returns the page to its upload state: the file chooser is back and the preview
        ' rows are gone.
        html = app.PostBack(Nothing, "btnClearImport")
        Assert.Contains("CSVChooser", html)
        Assert.DoesNotContain("Tan" & t, html)
        ' an Excel 97-2003 workbook previews the same way
        html = app.PostBackFile(Nothing, "btnImport", "CSVChooser", "p.xls", Workbook97({"First", "Last"}, {"Cy", "Ong" & t}))
        Assert.Contains("Import [People$] Now", html)
        Assert.Contains("Ong" & t, html)
    End Sub

    <Fact>
    Public Sub I01_ABadFileIsRefused()
        Dim app = New WebApp().Login()
        app.Get("ImportContacts.aspx")
        ' These few bytes under an .xls name do not form a readable workbook. The page answers
        ' with a script alert instead of a preview.
        Assert.Contains("alert('Invalid import file uploaded.", app.PostBackFile(Nothing, "btnImport", "CSVChooser", "p.xls", {&HD0, &HCF, 0, 0, 1, 2}))
    End Sub

    <Fact>
    Public Sub I02_ImportCreatesTaggedContactsThenMergesByKey()
        Dim app = New WebApp().Login(), t = Tag(), name = "Import " & t
        ' The sheet's headers (First, Last, Email…) are not the map's aliases, yet the values land
        ' in the mapped columns, so matching does not go by header text.
        Dim map = PersonMap & "&Organisation=032|tblCtcRoles|Organisation|300&Address=035|tblCtcRoles|Address|1000"
        Dim id = NewMap(app, name, map)
        Dim html = Import(app, id, "p.xlsx", Workbook({"First", "Last", "Email", "Group", "Org", "Address"}, {"Ann", "Lee" & t, "ann" & t & "@x.test", "Grp" & t, "Acme" & t, "1 High Street"}), "People$")
        Assert.Contains("Contacts are Imported Successfully.", html)
        Dim p = WebApp.Query("SELECT p.PersonID, p.DisplayName, r.RoleID, r.Organisation, r.Address FROM tblCtcPersons p INNER JOIN tblCtcRoles r ON r.PersonID = p.PersonID WHERE r.Email1 = @p0", "ann" & t & "@x.test")
        Assert.Equal(1, p.Rows.Count)
        ' DisplayName is built as first name, a space, then last name: "Ann" and "Lee1a2b3c4d"
        ' give "Ann Lee1a2b3c4d".
        Assert.Equal("Ann Lee" & t, p.Rows(0)("DisplayName"))
        Assert.Equal("Acme" & t, p.Rows(0)("Organisation"))
        Assert.Equal("1 High Street", p.Rows(0)("Address"))
        Dim tags = WebApp.Query("SELECT TagName FROM tblCtcRoleTags WHERE RoleID = @p0 ORDER BY TagName", p.Rows(0)("RoleID"))
        ' The role gets two tags: the Group cell and the map's own name. Sorted by TagName, "Grp…"
        ' comes before "Import…".
        Assert.Equal({"Grp" & t, name}, tags.Rows.Cast(Of System.Data.DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' with the e-mail as key, a second import updates the same person
        app.Get("IEMaps.aspx?DVAL=" & id)
        ' Inserting "*" after the alias makes Email1 the map's key. The empty hMapName keeps the
        ' map's existing name.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", id.ToString()}, {"hMapName", ""}, {"hNewMapsValue", map.Replace("Email1=", "Email1*=")}}, "btnSave")
        html = Import(app, id, "p.csv", Text.Encoding.UTF8.GetBytes("First,Last,Email,Group,Org,Address" & vbCrLf & "Ann,Wong" & t & ",ann" & t & "@x.test,,Beta" & t & ",2 Low Road" & vbCrLf), "Sheet1$")
        ' The role already carries the map-name tag from the first import, so adding it again is
        ' reported. The import still goes on, as the checks below show.
        Assert.Contains("Could not add as TagName (" & name & ") already exists.", html)
        Dim again = WebApp.Query("SELECT p.PersonID, p.LastName, r.Organisation, r.Address FROM tblCtcPersons p INNER JOIN tblCtcRoles r ON r.PersonID = p.PersonID WHERE r.Email1 = @p0", "ann" & t & "@x.test")
        Assert.Equal(1, again.Rows.Count)
        ' Same PersonID: the row matched by the key e-mail is updated rather than added. Last
        ' name, organisation and address take the CSV values.
        Assert.Equal(p.Rows(0)("PersonID"), again.Rows(0)("PersonID"))
        Assert.Equal("Wong" & t, again.Rows(0)("LastName"))
        Assert.Equal("Beta" & t, again.Rows(0)("Organisation"))
        Assert.Equal("2 Low Road", again.Rows(0)("Address"))
        ' no role was left without its person
        Assert.Equal(1, WebApp.Query("SELECT RoleID FROM tblCtcRoles WHERE Email1 = @p0", "ann" & t & "@x.test").Rows.Count)
    End Sub

    <Fact>
    Public Sub I02_ImportNeedsAMapOfTheSheetsWidth()
        Dim app = New WebApp().Login(), t = Tag()
        Dim id = NewMap(app, "Import " & t, PersonMap)
        Dim html = Import(app, id, "p.xlsx", Workbook({"First", "Last"}, {"Ann", "Short" & t}), "People$")
        Assert.Contains("Import file have lesser fields then the selected import map.", html)
        ' This posts straight after the refusal, with no new Get, and no map chosen (-1).
        Assert.Contains("Please select an import map.", app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", "-1"}}, "btnImportNow"))
        Assert.Equal(0, WebApp.Query("SELECT PersonID FROM tblCtcPersons WHERE LastName = @p0", "Short" & t).Rows.Count)
    End Sub

    <Fact>
    Public Sub I06_ExportWritesTheTaggedContactsThroughTheMap()
        Dim app = New WebApp().Login(), t = Tag()
        Dim id = NewMap(app, "Import " & t, PersonMap)
        ' Bob's last name holds a comma, to check the CSV quoting below.
        Import(app, id, "p.xlsx", Workbook({"First", "Last", "Email", "Group"}, {"Ann", "Lee" & t, "ann" & t & "@x.test", "Grp" & t}, {"Bob", "Tan" & t & ", Jr", "bob" & t & "@x.test", "Grp" & t}), "People$")
        ' "E" saves this as an export map. Only its aliases become the output columns.
        Dim outMap = NewMap(app, "Export " & t, "LastName=005|tblCtcPersons|LastName|200&Email1=048|tblCtcRoles|Email1|200", "E")
        app.Get("ExportContacts.aspx")
        Assert.Contains(">Grp" & t & "</option>", app.LastHtml)
        Dim csv = app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", outMap.ToString()}, {"ddlTagNames", "Grp" & t}, {"ddlExportType", "CSV"}}, "btnExport")
        Assert.Contains("download.aspx", app.LastUrl)
        ' The header line is built from the aliases, and a value containing a comma is wrapped in
        ' double quotes. Trimming, dropping CR and splitting on LF gives exactly three lines, Lee
        ' first and then Tan.
        Assert.Equal({"LastName,Email1", "Lee" & t & ",ann" & t & "@x.test", """Tan" & t & ", Jr"",bob" & t & "@x.test"}, csv.Trim().Replace(vbCr, "").Split(vbLf))
        ' the stored query serves one download only
        Assert.DoesNotContain("Lee" & t, app.Get(app.LastUrl.Substring(WebApp.BaseUrl.Length)))
        app.Get("ExportContacts.aspx")
        Dim xml = app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", outMap.ToString()}, {"ddlTagNames", "Grp" & t}, {"ddlExportType", "XML"}}, "btnExport")
        ' The XML output has a WebERP root, and each value sits in an element named after its
        ' alias.
        Assert.Contains("<WebERP>", xml)
        Assert.Contains("<Email1>bob" & t & "@x.test</Email1>", xml)
    End Sub

    <Fact>
    Public Sub I06_ExportThroughAMapWithoutPersonColumnsServesTheFile()
        Dim app = New WebApp().Login()
        Dim outMap = NewMap(app, "Export " & Tag(), "ContactGroup=999|tblCtcRoleTags|TagName|300", "E")
        app.Get("ExportContacts.aspx")
        ' With no tag chosen (-1) and only the tag column mapped, a file is still served, and it
        ' starts with the alias header.
        Dim csv = app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", outMap.ToString()}, {"ddlTagNames", "-1"}, {"ddlExportType", "CSV"}}, "btnExport")
        Assert.Contains("download.aspx", app.LastUrl)
        Assert.StartsWith("ContactGroup", csv)
    End Sub

    Private Shared Function PdfText(pdf As Byte()) As String
        Dim f = Path.GetTempFileName()
        File.WriteAllBytes(f, pdf)
        ' pdftotext must be on the PATH. "-" sends the text to standard output, which is read to
        ' the end before WaitForExit so the child process cannot stall on a full pipe.
        Dim p = Process.Start(New ProcessStartInfo("pdftotext", "-layout " & f & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Dim text = p.StandardOutput.ReadToEnd()
        p.WaitForExit()
        File.Delete(f)
        Return text
    End Function

    Private Shared ReadOnly LabelFields As New Dictionary(Of String, String) From {{"ddlPageSize", "0"}, {"ddlOrientation", "0"}, {"txtMTop", "36"}, {"txtMLeft", "14"}, {"txtWidth", "189"}, {"txtHeight", "72"}, {"txtFontSize", "9"}, {"txtHPad", "6"}, {"txtVPad", "6"}, {"cbxBorder", "on"}, {"txtRows", "10"}, {"txtCols", "3"}, {"txtHSpace", "9"}, {"txtVSpace", "0"}}

    <Fact>
    Public Sub I10_LabelLayoutIsSavedAndBecomesTheDefault()
        Dim app = New WebApp().Login(), name = "Layout " & Tag()
        app.Get("LabelsPrinting.aspx")
        ' The shared dictionary is copied so that setting txtRows below leaves LabelFields
        ' unchanged for other tests. The collection initializer adds the layout name.
        Dim fields = New Dictionary(Of String, String)(LabelFields) From {{"hFileName", name}}
        app.PostBack(fields, "btnSaveSettings")
        Dim layout = name & "|0|0|0|36|14|189|72|9|6|6|-1|10|3|9|0"
        Assert.Equal(layout, WebApp.Query("SELECT Description FROM tblCtcLookup WHERE LookupCat = 'LabelsSettings' AND LookupKey = @p0", name).Rows(0)(0))
        fields("txtRows") = "7"
        app.PostBack(fields, "btnSaveSettings")
        ' Saving again under the same name replaces the stored string rather than adding a row:
        ' rows go from 10 to 7.
        Assert.Equal(layout.Replace("|10|3|", "|7|3|"), WebApp.Query("SELECT Description FROM tblCtcLookup WHERE LookupCat = 'LabelsSettings' AND LookupKey = @p0", name).Rows(0)(0))
        ' The option value is the whole layout string. lbnSetDefault is fired as the postback
        ' source.
        app.PostBack(New Dictionary(Of String, String) From {{"ddlSettings", layout.Replace("|10|3|", "|7|3|")}}, Nothing, "lbnSetDefault")
        ' The default is kept in a cookie. Its value, with "PLS=" removed and "+" turned back into
        ' spaces, is the layout name.
        Assert.Equal(name, app.Cookies.GetCookies(New Uri(WebApp.BaseUrl))("draraVel1").Value.Replace("PLS=", "").Replace("+", " "))
        Assert.Matches("<option selected=""selected"" value=""[^""]*"">" & name & "</option>", app.Get("LabelsPrinting.aspx"))
    End Sub

    <Fact>
    Public Sub I11_LabelsPdfHoldsTheTaggedAddresses()
        Dim app = New WebApp().Login(), t = Tag()
        Dim id = NewMap(app, "Labels " & t, "FirstName=003|tblCtcPersons|FirstName|100&LastName=005|tblCtcPersons|LastName|200&AddrP1=036|tblCtcRoles|AddrP1|200&City=040|tblCtcRoles|City|100&ContactGroup=999|tblCtcRoleTags|TagName|300")
        Import(app, id, "p.xlsx", Workbook({"First", "Last", "Street", "City", "Group"}, {"Ann", "Lee" & t, "1 High Street", "Springfield", "Lbl" & t}, {"Bob", "Tan" & t, "2 Low Road", "Shelbyville", "Lbl" & t}), "People$")
        Assert.Contains(">Lbl" & t & "</option>", app.Get("LabelsPrinting.aspx"))
        Assert.Contains("LabelsPDF.ashx", app.LastHtml)
        ' The handler takes the tags and a full layout string directly, with "New" as its name.
        ' The string is escaped because it contains "|".
        Dim pdf = app.Download("LabelsPDF.ashx?tags=Lbl" & t & "&s=" & Uri.EscapeDataString("New|0|0|0|36|14|189|72|9|6|6|1|10|3|9|0"))
        Assert.Equal("application/pdf", app.LastContentType)
        Dim text = PdfText(pdf)
        Assert.Contains("Ann Lee" & t, text)
        Assert.Contains("1 High Street", text)
        Assert.Contains("Shelbyville", text)
        ' An unknown tag still yields a PDF, one that holds only this message.
        Assert.Contains("No Address Recipient Found!", PdfText(app.Download("LabelsPDF.ashx?tags=None" & t & "&s=" & Uri.EscapeDataString("New|0|0|0|36|14|189|72|9|6|6|1|10|3|9|0"))))
    End Sub

    ''' <summary>A 2x2 PNG made with System.Drawing.</summary>
    Private Shared Function Png() As Byte()
        Using bmp As New System.Drawing.Bitmap(2, 2), ms As New MemoryStream()
            bmp.SetPixel(0, 0, System.Drawing.Color.Red)
            bmp.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Uploads a file through FileHandler.ashx as the page script does; returns the temp name (guid.ext).</summary>
    Private Shared Function Upload(app As WebApp, fileName As String, content As Byte()) As String
        ' The reply is JSON. RetMsg confirms the upload and RetData holds the temp name, pulled
        ' out by the regex below.
        app.PostFile("FileHandler.ashx?Action=FileUpload", New Dictionary(Of String, String), "file", fileName, content)
        Assert.Contains("""RetMsg"":""File uploaded successfully.""", app.LastHtml)
        Return Regex.Match(app.LastHtml, """RetData"":""([^""]+)""").Groups(1).Value
    End Function

    <Fact>
    Public Sub I19_I20_I21_TempFileIsUploadedPreviewedAndDeleted()
        Dim app = New WebApp().Login(), img = Png()
        Dim fn = Upload(app, "me.png", img)
        ' The temp name is a 36-character hyphenated GUID plus the uploaded file's extension.
        Assert.Matches("^[0-9a-f-]{36}\.png$", fn)
        Assert.Equal(img, app.Download("FileHandler.ashx?Action=DownloadFileGUID&fn=" & fn))
        Assert.Equal("image/png", app.LastContentType)
        ' only images are previewed
        Dim txt = Upload(app, "notes.txt", Text.Encoding.UTF8.GetBytes("secret"))
        ' The text file is accepted as an upload, but DownloadFileGUID answers it with an empty
        ' body.
        Assert.Empty(app.Download("FileHandler.ashx?Action=DownloadFileGUID&fn=" & txt))
        ' The delete call posts a form body "data=" holding URL-encoded JSON with the file name.
        Dim del = Function(name As String) Text.Encoding.UTF8.GetString(app.Download("FileHandler.ashx?Action=DeleteFile", Text.Encoding.UTF8.GetBytes("data=" & Uri.EscapeDataString("{""FileName"":""" & name & """}"))))
        Assert.Contains("File has been deleted successfully.", del(fn))
        ' A second delete of the same name reports that the file is missing, and the download
        ' after it is empty.
        Assert.Contains("File does not exists.", del(fn))
        Assert.Empty(app.Download("FileHandler.ashx?Action=DownloadFileGUID&fn=" & fn))
    End Sub

    <Fact>
    Public Sub I16_I18_UploadThatIsNoImageIsRefusedAsPhoto()
        Dim app = New WebApp().Login(), t = Tag()
        Import(app, NewMap(app, "NoImg " & t, PersonMap), "p.xlsx", Workbook({"First", "Last", "Email", "Group"}, {"Pat", "NoImg" & t, "ni" & t & "@x.test", ""}), "People$")
        Dim pid = CInt(WebApp.Query("SELECT PersonID FROM tblCtcPersons WHERE LastName = @p0", "NoImg" & t).Rows(0)(0))
        ' The upload itself accepts any bytes under a .png name. Photo.ashx takes the GUID without
        ' its extension, hence the Replace.
        Dim guid = Upload(app, "scan.png", Text.Encoding.UTF8.GetBytes("not a picture")).Replace(".png", "")
        app.Download("Photo.ashx?Action=assignphoto&PID=" & pid & "&TmpImgGUID=" & guid)
        Assert.Contains("Error attaching image (Invalid photo file)", app.LastHtml)
        ' The refused photo leaves no record in tblKBUploadFiles.
        Assert.Equal(0, WebApp.Query("SELECT COUNT(*) FROM tblKBUploadFiles WHERE FileName = @p0", guid & ".png").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub I16_I17_I18_TempUploadBecomesThePersonsPhoto()
        Dim app = New WebApp().Login(), t = Tag()
        Dim id = NewMap(app, "Photo " & t, PersonMap)
        Import(app, id, "p.xlsx", Workbook({"First", "Last", "Email", "Group"}, {"Pat", "Photo" & t, "pat" & t & "@x.test", ""}), "People$")
        Dim pid = CInt(WebApp.Query("SELECT PersonID FROM tblCtcPersons WHERE LastName = @p0", "Photo" & t).Rows(0)(0))
        ' no photo yet: the handler answers with the skin's NoPhoto.gif, the image the person's particulars show
        Dim noPhoto = Regex.Match(app.Get("PersonDetails.aspx?PID=" & pid), """/draraVel/([^""]*/NoPhoto\.gif)""").Groups(1).Value
        Assert.Equal(app.Download(noPhoto), app.Download("Photo.ashx?Action=entityphoto&PID=" & pid))
        Assert.Equal("image/gif", app.LastContentType)
        Dim img = Png(), guid = Upload(app, "me.png", img).Replace(".png", "")
        ' With TmpImgGUID instead of PID, entityphoto serves the temp upload itself.
        Assert.Equal(img, app.Download("Photo.ashx?Action=entityphoto&TmpImgGUID=" & guid))
        app.Download("Photo.ashx?Action=assignphoto&PID=" & pid & "&TmpImgGUID=" & guid)
        Assert.Contains("""RetVal"":-1", app.LastHtml)
        ' The stored photo is reached from the person through the role's InfoID and the
        ' nugget-file link.
        Dim f = WebApp.Query("SELECT u.FileName, u.FilePath, u.FileInfo FROM tblKBUploadFiles u INNER JOIN tblKBNuggetFiles nf ON nf.FileID = u.FileID INNER JOIN tblCtcRoles r ON r.InfoID = nf.InfoID WHERE r.PersonID = @p0", pid)
        Assert.Equal("Photo.png", f.Rows(0)("FileName"))
        Assert.Equal(img, File.ReadAllBytes(CStr(f.Rows(0)("FilePath"))))
        ' The thumbnail sits beside the photo, with "t" before the extension: "x.png" gives
        ' "xt.png".
        Assert.True(File.Exists(CStr(f.Rows(0)("FilePath")).Replace(".png", "t.png")), "thumbnail")
        ' FileInfo is "length;width;height": a 70-byte PNG would give "70;2;2".
        Assert.Equal(img.Length & ";2;2", f.Rows(0)("FileInfo"))
        Assert.Equal(img, app.Download("Photo.ashx?Action=entityphoto&PID=" & pid))
        ' the temp upload is gone, so assigning it again fails with the handler's message
        app.Download("Photo.ashx?Action=assignphoto&PID=" & pid & "&TmpImgGUID=" & guid)
        Assert.Contains("TmpImgGUID error", app.LastHtml)
        app.Download("Photo.ashx?Action=assignphoto&PID=" & pid)
        ' A call with no TmpImgGUID is rejected before any lookup.
        Assert.Contains("Invalid or missing PID / TmpImgGUID", app.LastHtml)
    End Sub

    <Fact>
    Public Sub I08_I09_EmptyDownloadPagesServe()
        Dim app = New WebApp().Login()
        ' Both pages render, with a title, even when nothing has been stored to show.
        Assert.Contains("<title>", app.Get("DownloadDisplay.aspx"))
        Assert.Contains("<title>", app.Get("DownloadMaster.aspx"))
    End Sub
    <Fact>
    Public Sub I07_DownloadServesTheStoredQueryAsEachFileType()
        Dim app = New WebApp().Login(), t = Tag()
        Dim id = NewMap(app, "Import " & t, PersonMap)
        ' The names hold non-ASCII letters to check encoding through each export type.
        Import(app, id, "p.xlsx", Workbook({"First", "Last", "Email", "Group"}, {"Zoë", "Ångström" & t, "zoe" & t & "@x.test", "Dl" & t}), "People$")
        Dim outMap = NewMap(app, "Out " & t, "LastName=005|tblCtcPersons|LastName|200&Email1=048|tblCtcRoles|Email1|200", "E")
        ' The export page is loaded again before each post, so every call starts from a fresh
        ' form.
        Dim export = Function(type As String)
                         app.Get("ExportContacts.aspx")
                         Return app.PostBack(New Dictionary(Of String, String) From {{"ddlMaps", outMap.ToString()}, {"ddlTagNames", "Dl" & t}, {"ddlExportType", type}}, "btnExport")
                     End Function
        ' TSV separates values with tabs. After CR is dropped, each line ends in LF.
        Assert.Equal("LastName" & vbTab & "Email1" & vbLf & "Ångström" & t & vbTab & "zoe" & t & "@x.test", export("TSV").Trim().Replace(vbCr, ""))
        ' The file name uses the UTF-8 percent-encoded form, so "Out 1a2b3c4d" becomes
        ' "Out%201a2b3c4d", with .tab for TSV.
        Assert.Equal("attachment; filename*=UTF-8''Out%20" & t & ".tab", app.LastHeaders("Content-Disposition"))
        ' The XLS export is an HTML table served with the Excel content type. The pattern's "$"
        ' requires the body to end at the closing table tag.
        Assert.Matches("<td>Ångström" & t & "</td>\s*<td>zoe" & t & "@x.test</td>\s*</tr>\s*</table>$", export("XLS"))
        Assert.Equal("application/vnd.ms-excel", app.LastHeaders("Content-Type"))
        Assert.EndsWith(".xls", app.LastHeaders("Content-Disposition"))
        Assert.Matches("<td>Ångström" & t & "</td>", export("HTM"))
        Assert.StartsWith("text/html", app.LastHeaders("Content-Type"))
    End Sub

    ''' <summary>Stores a scanned document (a PDF file) for ViewPDF.ashx as tblCtcMedDocs holds them; returns its ScanID.</summary>
    Private Shared Function NewScan(pdf As Byte()) As Integer
        ' The PDF file stays in the temp folder, because the stored row points to it by path.
        Dim f = Path.Combine(Path.GetTempPath(), "scan" & Tag() & ".pdf")
        File.WriteAllBytes(f, pdf)
        ' SCOPE_IDENTITY in the same batch returns the id of the row just inserted.
        Return CInt(WebApp.Query("INSERT INTO tblCtcMedDocs (FilePath, Description) VALUES (@p0, 'scan'); SELECT SCOPE_IDENTITY()", f).Rows(0)(0))
    End Function

    <Fact>
    Public Sub I13_SignedInUserViewsTheScannedPdf()
        Dim app = New WebApp().Login()
        ' A labels PDF for a tag with no contacts serves as a known scan, holding the no-recipient
        ' message.
        Dim id = NewScan(app.Download("LabelsPDF.ashx?tags=Scan" & Tag() & "&s=" & Uri.EscapeDataString("New|0|0|0|36|14|189|72|9|6|6|1|10|3|9|0")))
        Dim pdf = app.Download("ViewPDF.ashx?ScanID=" & id)
        Assert.Equal("application/pdf", app.LastContentType)
        Assert.Contains("No Address Recipient Found!", PdfText(pdf))
        ' the handler has no session: it knows the login by the session cookie, until sign-out
        Assert.Equal("You do not have access - not logged in", Text.Encoding.UTF8.GetString(New WebApp().Download("ViewPDF.ashx?ScanID=" & id)))
        app.Get("PortalLogin.aspx")
        ' After the same client loads PortalLogin.aspx, the handler refuses it as well.
        Assert.Equal("You do not have access - not logged in", Text.Encoding.UTF8.GetString(app.Download("ViewPDF.ashx?ScanID=" & id)))
    End Sub

    <Fact>
    Public Sub I13_BadOrUnknownScanIdIsRefused()
        Dim app = New WebApp().Login()
        ' A non-numeric id and an unknown numeric id get two different messages.
        Assert.Equal("Invalid parameters", Text.Encoding.UTF8.GetString(app.Download("ViewPDF.ashx?ScanID=x")))
        Assert.Equal("Invalid parameters 2", Text.Encoding.UTF8.GetString(app.Download("ViewPDF.ashx?ScanID=999999")))
    End Sub

End Class

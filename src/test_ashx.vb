Imports System.IO
Imports System.ComponentModel
Imports System.Web.Services
''' <summary>
''' Serves the .eml file stored on a contact record as a download and honours a single HTTP byte
''' range. It implements IReadOnlySessionState, so it can read session state but not change it.
''' </summary>
Public Class GetCommsEmail
    Implements System.Web.IHttpHandler, System.Web.SessionState.IReadOnlySessionState

Sub ProcessRequest(ByVal context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest
    ' Params looks in the query string, form, cookies and server variables. NZInt is given 0 as
    ' its fallback, and any ID not above 0 skips the lookup below.
    Dim ContactID As Integer = NZInt(context.Request.Params("ContactID"), 0)
    Dim FilePath As String = ""
    ModuleLog("GetCommsEmail.ashx ContactID: " & ContactID, modLogging.SeverityLvl.ErrorNotify, False, False)
    ' AndAlso short-circuits, so the permission check only runs for a positive ID.
    If ContactID > 0 AndAlso CtcComms.CheckPermission(ContactID, Permission.View) Then
        ' Only a URL ending in .eml is accepted. With NZStr's empty fallback, a missing row leaves
        ' FilePath empty.
        FilePath = NZStr(ExecSQLScalar("SELECT URL FROM tblCtcContact WHERE ContactID=" & ContactID & " AND URL LIKE '%.eml';", 240, False, ""), "")
        ModuleLog("GetCommsEmail.ashx FilePath: " & FilePath, modLogging.SeverityLvl.ErrorNotify, False, False)
    End If
    ' An empty path covers three cases: an invalid ID, a denied permission and no matching row.
    ' All of them get the plain-text reply.
    If Len(FilePath) > 0 Then
        SendFile(FilePath, context)
    Else
        System.Web.HttpContext.Current.Response.ContentType = "text/plain"
        System.Web.HttpContext.Current.Response.Write("No file found.")
    End If
End Sub

''' <summary>
''' Sets the name and type headers, then hands the body to RangeDownload, which also ends the
''' response.
''' </summary>
Private Sub SendFile(ByVal FullFilePath As String, ByRef context As System.Web.HttpContext)
    'Get only file name.
    Dim sFileName As String = Path.GetFileName(FullFilePath)
    ModuleLog("GetCommsEmail.ashx SendFile FullFilePath: " & FullFilePath, modLogging.SeverityLvl.ErrorNotify, False, False)
    ModuleLog("GetCommsEmail.ashx SendFile Filename: " & sFileName, modLogging.SeverityLvl.ErrorNotify, False, False)
    'Set response mime type.
    System.Web.HttpContext.Current.Response.ContentType = GetMimeType(sFileName)
    ' UrlEncode turns spaces into '+', so they are swapped for %20. For example, "my mail.eml" is
    ' sent as filename=my%20mail.eml.
    System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename=" & System.Web.HttpUtility.UrlEncode(sFileName).Replace("+", "%20"))
    'Add file info into a new object.
    Dim file As System.IO.FileInfo = New System.IO.FileInfo(FullFilePath)

    RangeDownload(FullFilePath, context)
End Sub

''' <summary>
''' The extension is uppercased before matching, so ".docx" and ".DOCX" both match. Any extension
''' not listed, including .EML, falls through to application/octet-stream.
''' </summary>
Private Function GetMimeType(ByVal Filename As String) As String
    'This function will provide mime type for different file extensions.
    Dim sExt As String = UCase(System.IO.Path.GetExtension(Filename))
    Select Case sExt
        Case ".DOC"
            Return "application/msword"
        Case ".DOCX"
            Return "application/vnd.openxmlformats-officedocument.wordprocessingml.document"
        Case ".XLS"
            Return "application/vnd.ms-excel"
        Case ".XLSX"
            Return "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet"
        Case ".PPT"
            Return "application/vnd.ms-powerpoint"
        Case ".PPTX"
            Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
        Case ".PDF"
            Return "application/pdf"
        Case ".GIF"
            Return "image/gif"
        Case ".JPG", ".JPEG"
            Return "image/jpeg"
        Case ".PNG"
            Return "image/png"
        Case ".ZIP"
            Return "application/x-zip-compressed"
        Case ".MP4"
            Return "video/mp4"
        Case ".MP3"
            Return "audio/mpeg"
        Case ".MPG", ".MPEG"
            Return "video/mpeg"
        Case ".FLV"
            Return "video/x-flv"
        Case Else
            Return "application/octet-stream"
    End Select
End Function

''' <summary>
''' Sends the whole file by default. If a Range header asks for one range, it sends only that slice
''' with status 206. Multiple or out-of-bounds ranges raise a 416 HttpException.
''' </summary>
Private Sub RangeDownload(fullpath As String, context As System.Web.HttpContext)
    ModuleLog("GetCommsEmail.ashx RangeDownload fullpath: " & fullpath, modLogging.SeverityLvl.ErrorNotify, False, False)
    ' The defaults describe the whole file. For a 1000-byte file they are start 0, end 999, length
    ' 1000.
    Dim length As Long, fileSize As Long, startBytes As Long, endBytes As Long

    ' Used as the offset passed to WriteFile. It stays 0 unless a range is applied, and then it
    ' takes the position returned by Seek.
    Dim lGetReaded As Long = 0L
    'Create a stream for the file
    Using fs As New System.IO.StreamReader(fullpath)
        'Total length of the file:
        fileSize = fs.BaseStream.Length
        'Variable to preserve the current byte postion:
        startBytes = 0L
        'Set the byte to long and subtract with 1 because arrays enumeration starting with zero 0,1,2...
        endBytes = fileSize - 1
        'Read the file size and convert them to Long data type:
        length = fileSize
        'Specifies what portion of an entity that the server should return to the client
        context.Response.AddHeader("Accept-Ranges", "bytes")

        'Check whether client http request has range header
        If Not String.IsNullOrEmpty(context.Request.ServerVariables("HTTP_RANGE")) Then
            ' The working copies start as the full range, so a partly specified range keeps the
            ' full-file bounds for the part it omits.
            Dim lStartBytes As Long = startBytes, lEndBytes As Long = endBytes

            ' Splits a header such as "bytes=500-999" on '=', so range(1) is "500-999".
            Dim range As String() = context.Request.ServerVariables("HTTP_RANGE").Split(New [Char]() {Convert.ToChar("=")})
            Dim strRange As String = range(1)

            ' A comma means several ranges were asked for. They are refused with 416, and
            ' Content-Range advertises the full file.
            If strRange.IndexOf(",") > -1 Then
                context.Response.AddHeader("Content-Range", "bytes " + startBytes.ToString + "-" + endBytes.ToString + "/" + fileSize.ToString)
                Throw New System.Web.HttpException(416, "Requested Range Not Satisfiable")
            End If

            ' The first request will always be 0-, this means its the initial request. 
            'When the user skips some portion, the BREAK occures and the new start region is calculated from the HTTP_RANGE header.
            If strRange.StartsWith("-") Then
                ' A suffix range counts back from the end. "-200" on a 1000-byte file starts at
                ' 800, and Math.Max keeps a suffix larger than the file from going below 0.
                lStartBytes = Math.Max(0L, fileSize - Convert.ToInt64(strRange.Substring(1)))
            Else
                ' "500-" splits into {"500", ""}. TryParse fails on the empty part, so the end
                ' becomes fileSize before the clamp below.
                Dim offsets As String() = strRange.Split(New [Char]() {Convert.ToChar("-")})
                lStartBytes = Convert.ToInt64(offsets(0))

                Dim reqEndBytes As Long = 0L
                If offsets.Length > 1 AndAlso Long.TryParse(offsets(1).ToString(), reqEndBytes) Then
                    lEndBytes = Convert.ToInt64(offsets(1))
                Else
                    lEndBytes = fileSize
                End If
            End If

            ' Clamps the end to the last byte index. For example, "0-5000" on a 1000-byte file
            ' becomes 0-999.
            lEndBytes = If((lEndBytes > endBytes), endBytes, lEndBytes)

            ' "1200-" on a 1000-byte file fails here because the start is past byte 999. For an
            ' empty file, endBytes is -1, so any range fails.
            If lStartBytes > lEndBytes OrElse lStartBytes > fileSize - 1 OrElse lEndBytes >= fileSize Then
                context.Response.AddHeader("Content-Range", "bytes " + startBytes.ToString + "-" + endBytes.ToString + "/" + fileSize.ToString)
                Throw New System.Web.HttpException(416, "Requested Range Not Satisfiable")
            End If

            startBytes = lStartBytes
            endBytes = lEndBytes
            ' Both ends are inclusive, so "500-999" gives a length of 500.
            length = endBytes - startBytes + 1L
            ' Seek returns the new position, which equals startBytes. The reader closes at End
            ' Using, and only this offset is carried into WriteFile.
            lGetReaded = fs.BaseStream.Seek(startBytes, SeekOrigin.Begin)

            ' 206 tells the client the body is partial content.
            context.Response.StatusCode = 206
        End If
    End Using

    ' These headers are sent for full responses too. An unranged 1000-byte file reports "bytes
    ' 0-999/1000".
    context.Response.AddHeader("Content-Range", "bytes " + startBytes.ToString + "-" + endBytes.ToString + "/" + fileSize.ToString)
    context.Response.AddHeader("Content-Length", length.ToString())
    'Write the file to current stream
    context.Response.WriteFile(fullpath, lGetReaded, length)

    ' Ends the response, so nothing else is written after the file bytes.
    context.Response.End()
End Sub

''' <summary>
''' Returning False means ASP.NET creates a new handler instance for each request.
''' </summary>
Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
    Get
        Return False
    End Get
End Property


End Class


''' <summary>
''' Script-callable web service that feeds a combo box with role lookups and returns them a page at
''' a time.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://services.example/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<ToolboxItem(False)> _
<System.Web.Script.Services.ScriptService> _
Public Class GroupRolePicker
    Inherits System.Web.Services.WebService

    ''' <summary>
    ''' ItemsPerRequest is the page size returned per call. MaxItemsFound caps the rows the query
    ''' fetches. Both are Shared, so a change affects every request.
    ''' </summary>
    Public Shared ItemsPerRequest As Integer = 20

    Public Shared MaxItemsFound As Integer = 100

    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function GetDescription(ByVal RoleID As Integer) As String

        ' Delegates to the Shared version, so the same lookup can be called without a service
        ' instance.
        Return sub_GetDescription(RoleID)

    End Function

#Region "GetComboData"

    ''' <summary>
    ''' The three combo methods differ only in their flags. Personal asks for individual roles, Org
    ''' asks for organisation roles and All asks for both, each limited to status "A".
    ''' </summary>
    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function GetPersonalRoleActive(ByVal context As _RadComboBoxContext) As Object
        Return GetComboData(context, OrgRole:=False, IndRole:=True, Status:="A")
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function GetOrgRoleActive(ByVal context As _RadComboBoxContext) As Object
        Return GetComboData(context, OrgRole:=True, IndRole:=False, Status:="A")
    End Function

    <System.Web.Services.WebMethod(EnableSession:=True)> _
    Public Function GetAllRolesActive(ByVal context As _RadComboBoxContext) As Object
        Return GetComboData(context, OrgRole:=True, IndRole:=True, Status:="A")
    End Function

    Public Shared Function sub_GetDescription(ByVal RoleID As Integer) As String

        ' Returns the SearchText of the role, or the empty fallback when no row matches.
        Return NZStr(ExecSQLScalar("SELECT SearchText FROM tblCtcEntityRoleSearch1 WHERE RoleID=" & RoleID, 240, False, ""), "")

    End Function

    ''' <summary>
    ''' context.NumberOfItems is how many items the combo already shows, and this returns the next
    ''' slice. For example, with 45 matching rows and 20 shown, it returns rows 20 to 39, and the
    ''' next call returns rows 40 to 44.
    ''' </summary>
    Private Shared Function GetComboData(ByRef context As _RadComboBoxContext, ByVal OrgRole As Boolean, ByVal IndRole As Boolean, ByVal Status As String) As IEnumerable

        Dim DT As DataTable = GetData(context.Text, OrgRole:=OrgRole, IndRole:=IndRole, Status:=Status)

        Dim itemOffset As Integer = context.NumberOfItems
        Dim endOffset As Integer = Math.Min(itemOffset + ItemsPerRequest, DT.Rows.Count)

        Dim items As List(Of _ListItemData) = New List(Of _ListItemData)(endOffset - itemOffset)

        For i As Integer = itemOffset To endOffset - 1
            Dim item As _ListItemData = New _ListItemData()
            item.Text = DT.Rows(i)("SearchText").ToString()
            item.Value = DT.Rows(i)("RoleID").ToString()

            items.Add(item)
        Next

        Return items
    End Function

    ''' <summary>
    ''' Builds a query in which every space-separated word of text must appear somewhere in
    ''' SearchText.
    ''' </summary>
    Private Shared Function GetData(ByVal text As String, ByVal OrgRole As Boolean, ByVal IndRole As Boolean, ByVal Status As String) As DataTable
        Dim Data As DataTable
        Dim SQL As String

        ' Consecutive spaces produce empty entries, and the Trim check below skips them.
        Dim wrd() As String = Split(text, " ")

        Dim wh As String = ""
        Dim orderby As String = ""
        Dim x As Integer
        For x = LBound(wrd) To UBound(wrd)
            If Len(Trim(wrd(x))) > 0 Then
                ' For example, "sales man" becomes two LIKE conditions, one for %sales% and one
                ' for %man%, joined by AND.
                wh = IIf(Len(wh) > 0, wh & " AND ", "") & "SearchText LIKE " & SQLQuotes2("%" & Trim(wrd(x)) & "%", modData.DBType.DBStringN) 'SQLQuotes2 handles Non-English characters
            End If
        Next

        ' With no usable words, the query asks for RoleID -1. That still gives a table with the
        ' RoleID and SearchText columns, and no rows unless such a role exists.
        If Len(wh) > 0 Then
            If Len(Status) > 0 Then
                ' Despite its name, orderby collects extra WHERE filters. The ORDER BY clause is
                ' appended separately.
                orderby = " AND Status=" & SQLQuotes2(Status, modData.DBType.DBStringN)
            End If
            ' When both flags are True, or both are False, no role-type filter is added.
            If OrgRole And (Not IndRole) Then
                orderby &= " AND IsOrganisationRole=1"
            ElseIf IndRole And (Not OrgRole) Then
                orderby &= " AND IsOrganisationRole=0"
            End If
            SQL = "SELECT TOP " & MaxItemsFound & " RoleID, SearchText FROM tblCtcEntityRoleSearch1 WHERE " & wh & orderby & " ORDER BY SearchText"
        Else
            SQL = "SELECT TOP 1 RoleID, SearchText FROM tblCtcEntityRoleSearch1 WHERE RoleID=-1"
        End If

        Data = Nothing
        ExecSQLDR(SQL, Data, 240, False, "")

        Return Data
    End Function

#End Region

End Class
''' <summary>
''' Pop-up page that adds a named role to the group given in the query string, then reports the
''' outcome and closes itself.
''' </summary>
Public Class AddRoles
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    Protected WithEvents txtRoleName As System.Web.UI.WebControls.TextBox
    Protected WithEvents btnAdd As System.Web.UI.WebControls.Button
    Protected WithEvents lblError As System.Web.UI.WebControls.Label
    Protected WithEvents rfv As System.Web.UI.WebControls.RequiredFieldValidator

    Dim GroupID As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' GID is converted to Integer on every load, including postbacks, so it is set before the
        ' click handler runs.
        GroupID = Request.QueryString("GID")
    End Sub

    Protected Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        ' And evaluates both operands. Page.IsValid reflects the validators run before the click
        ' event.
        If Len(txtRoleName.Text) > 0 And Page.IsValid Then
            ' A result above 0 is treated as success.
            Dim x As Integer = CreateGroupRole2(GroupID, txtRoleName.Text, iCtcGroups.GroupBitMask.None, 99, lblError.Text)
            If x > 0 Then
                ' Both branches refresh the opener window and close the pop-up. They share the key
                ' "myScript", so only one block is registered per page.
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "myScript", "<script>alert('You have successfully created a role');opener.refreshPage();close();</script>")
            Else
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "myScript", "<script>alert('Error creating a role - please try again and check with support if this occurs again');opener.refreshPage();close();</script>")
            End If
        End If
    End Sub
End Class
''' <summary>
''' Page whose load handler does nothing, so it only renders its markup.
''' </summary>
Public Class CGProfile
    Inherits System.Web.UI.Page

    Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    End Sub
End Class

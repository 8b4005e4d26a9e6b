Imports System.IO
Imports System.Text
Imports System.Web.UI

''' <summary>
''' Runs the query left in Session("SQL") and streams the result as a file. Query string t picks the
''' format and FName names the file.
''' </summary>
Public Class download
  Inherits System.Web.UI.Page

  ''' <summary>
  ''' The member names fill the export-type list on ExportContacts and come back as t. Renaming a
  ''' member changes both the text shown and the value accepted.
  ''' </summary>
  Enum ExportFormat
    XML
    XLS
    HTM
    CSV
    TSV
  End Enum

#Region " Web Form Designer Generated Code "

  'This call is required by the Web Form Designer.
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

  End Sub

  Private designerPlaceholderDeclaration As System.Object

  Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
    'CODEGEN: This method call is required by the Web Form Designer
    'Do not modify it using the code editor.
    InitializeComponent()
  End Sub

#End Region

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Dim strSql As String = Session.Item("SQL")

    Dim adapter = New SqlClient.SqlDataAdapter(strSql, ConnStr)
    ' Removing the query after reading it means each stored query serves a single download.
    Session.Remove("SQL")
    Dim ds As New DataSet

    adapter.Fill(ds)
    ' Enum.Parse is case-sensitive and throws ArgumentException for a t value that is not a member
    ' name.
    ExportDataSet(ds, [Enum].Parse(GetType(ExportFormat), Request.QueryString("t")), Request.QueryString("FName"))

  End Sub

  Private Sub ExportDataSet(ByVal dsResults As DataSet, _
                            ByVal enExport As ExportFormat, _
                            ByVal strFileName As String)
    Dim dgExporter As New System.Web.UI.WebControls.DataGrid
    Dim intLength As Integer

    dgExporter.AllowPaging = False

    dgExporter.DataSource = dsResults
    ' Becomes the root element of the GetXml output used for xml exports.
    dsResults.DataSetName = "WebERP"
    ' The grid renders only the first table. The xml export writes every table.
    dgExporter.DataMember = dsResults.Tables(0).TableName

    dgExporter.DataBind()

    System.Web.HttpContext.Current.Response.Clear()
    ' Buffering lets the Content-Length header be added at the end, after the body has been
    ' written.
    System.Web.HttpContext.Current.Response.Buffer = True
    System.Web.HttpContext.Current.Response.ContentEncoding = Encoding.UTF8
    ' An empty Charset leaves the charset parameter off the Content-Type header.
    System.Web.HttpContext.Current.Response.Charset = ""
    ' TSV files get the extension ".tab". For example, FName "Map1" with CSV gives "Map1.csv".
    System.Web.HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & Uri.EscapeDataString(strFileName & "." & Replace(enExport.ToString().ToLower, "tsv", "tab")))

    Select Case enExport.ToString.ToLower
      Case "xls"
        'Assign the content type for excel
        System.Web.HttpContext.Current.Response.ContentType = "application/vnd.ms-excel"

        Dim stringWrite As New StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)
        dgExporter.RenderControl(htmlWrite)
        System.Web.HttpContext.Current.Response.Write(stringWrite.ToString())
        intLength = Encoding.UTF8.GetByteCount(stringWrite.ToString)
      Case "csv"
        Dim strRowDelim As String = Environment.NewLine
        Dim strColDelim As String = ","

        System.Web.HttpContext.Current.Response.ContentType = "text/csv"

        ' A value holding the delimiter or a quote is quoted, its quotes doubled, so it stays one cell.
        For Each itm As System.Web.UI.WebControls.DataGridItem In dgExporter.Items
          For Each cell As System.Web.UI.WebControls.TableCell In itm.Cells
            Dim strValue As String = System.Web.HttpUtility.HtmlDecode(cell.Text)
            If strValue.IndexOfAny({","c, """"c}) >= 0 Then cell.Text = System.Web.HttpUtility.HtmlEncode("""" & Replace(strValue, """", """""") & """")
          Next
        Next

        Dim stringWrite As New StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)
        dgExporter.RenderControl(htmlWrite)
        Dim strText As String = stringWrite.ToString

        'search and replace the tags with the required ones
        strText = ParseToDelim(strText, strRowDelim, strColDelim)
        ' HtmlDecode turns &nbsp; into Chr(160). Removing it leaves blank the cells that the grid
        ' filled with &nbsp;.
        strText = Replace(strText, Chr(160), "")

        System.Web.HttpContext.Current.Response.Write(strText)
        intLength = Encoding.UTF8.GetByteCount(strText)
      Case "tsv"
        Dim strRowDelim As String = Environment.NewLine
        Dim strColDelim As String = vbTab

        System.Web.HttpContext.Current.Response.ContentType = "text/tab"

        Dim stringWrite As New StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)
        dgExporter.RenderControl(htmlWrite)
        Dim strText As String = stringWrite.ToString

        'search and replace the tags with the required ones
        strText = ParseToDelim(strText, strRowDelim, strColDelim)
        strText = Replace(strText, Chr(160), "")

        System.Web.HttpContext.Current.Response.Write(strText)
        intLength = Encoding.UTF8.GetByteCount(strText)
      Case "xml"
        System.Web.HttpContext.Current.Response.ContentType = "text/xml"
        System.Web.HttpContext.Current.Response.Write(dsResults.GetXml)
        intLength = Encoding.UTF8.GetByteCount(dsResults.GetXml)
      Case "htm"
        System.Web.HttpContext.Current.Response.ContentType = "text/html"

        Dim stringWrite As New StringWriter()
        Dim htmlWrite As New HtmlTextWriter(stringWrite)
        dgExporter.RenderControl(htmlWrite)
        System.Web.HttpContext.Current.Response.Write(stringWrite.ToString())
        intLength = Encoding.UTF8.GetByteCount(stringWrite.ToString)
    End Select

    System.Web.HttpContext.Current.Response.AddHeader("Content-Length", intLength)
  End Sub

  ''' <summary>
  ''' Turns the rendered grid table into delimited text. Line breaks inside cell values are removed
  ''' along with those between tags.
  ''' </summary>
  Private Function ParseToDelim(ByVal strText As String, ByVal strRowDelim As String, ByVal strColDelim As String) As String
    Dim rgSpace As RegularExpressions.Regex = _
        New RegularExpressions.Regex("(>\s+<)", RegularExpressions.RegexOptions.IgnoreCase)
    ' Example: "</td>" followed by a newline and spaces, then "<td>", becomes "</td><td>". The
    ' exact replacements below depend on this.
    strText = rgSpace.Replace(strText, "><")

    'First, clean out those pesky carriage returns
    strText = strText.Replace(Environment.NewLine, "")

    'Replace the <td>s with delimeters
    strText = strText.Replace("</td></tr><tr><td>", strRowDelim)
    ' Example: "<tr><td>A</td><td>B</td></tr>" becomes "A,B" once the remaining tags are stripped.
    strText = strText.Replace("</td><td>", strColDelim)

    'Next, strip all the remaining HTML tags
    rgSpace = New RegularExpressions.Regex("<[^>]*>", RegularExpressions.RegexOptions.IgnoreCase)
    strText = rgSpace.Replace(strText, "")

    'Last, replace the HTML entities with plain text equivalents
    strText = System.Web.HttpUtility.HtmlDecode(strText)

    Return strText
  End Function
End Class

Imports ceTe.DynamicPDF
Imports System.Text.RegularExpressions

''' <summary>
''' GeneratePDF builds a new Document on each call and keeps it and the page currently being filled
''' in fields, so AddAddressLbl always draws onto CurPage.
''' </summary>
Class clsLabelsPDF

#Region "Variables"

    '--------------------------------------------------------------------
    ' Enumerations
    '--------------------------------------------------------------------
    Protected Enum Setting
        ''' <summary>
        ''' Each value is the index of its field in the pipe-separated settings string, so the order
        ''' here must match the format documented on GeneratePDF.
        ''' </summary>
        FileName = 0
        PageSize = 1
        Orientation = 2
        Grid = 3
        MTop = 4
        MLeft = 5
        Width = 6
        Height = 7
        FontSize = 8
        HPad = 9
        VPad = 10
        Border = 11
        Rows = 12
        Cols = 13
        HSpace = 14
        VSpace = 15
    End Enum


    '--------------------------------------------------------------------
    ' Constants and it is faster
    '--------------------------------------------------------------------
    Friend ReadOnly FntN As Font = Font.Helvetica
    Friend ReadOnly FntB As Font = Font.HelveticaBold
    Friend ReadOnly FntI As Font = Font.HelveticaOblique
    Friend ReadOnly FntBI As Font = Font.HelveticaBoldOblique

    '--------------------------------------------------------------------
    ' Module level variables
    '--------------------------------------------------------------------
    Private CurDoc As Document
    ''' <summary>
    ''' Replaced by a new page each time the label grid starts over at row 0, column 0.
    ''' </summary>
    Private CurPage As Page
#End Region

#Region "Generate PDF (Set up and Content)"

    '--------------------------------------------------------------------------------------------
    ' GeneratePDF - Builds the PDF doc base on search result
    ' Format: FileName|PageSize|Orientation|Grid|MTop|MLeft|Width|Height|FontSize|HPad|VPad|Border|Rows|Cols|HSpace|VSpace
    '--------------------------------------------------------------------------------------------
    Friend Function GeneratePDF(strTagNames As String, AllSettings As String) As Document
        Const strFuncName As String = "GeneratePDF"
        Dim strSQLn As String

        CurDoc = New Document
        CurDoc.Title = "Labels " & Format(Now, "ddMMyyyyhhmmss")

        'Header Info
        Dim Sets() As String = Regex.Split(AllSettings, "\|") 'split out the field list
        ' If any of rows, columns, width or height is zero, no query runs and the document gets a
        ' single page, with True passed where the Grid setting goes elsewhere.
        If Sets(Setting.Rows) = 0 Or Sets(Setting.Cols) = 0 Or Sets(Setting.Width) = 0 Or Sets(Setting.Height) = 0 Then
            CurPage = NewPage(CurDoc, Sets(Setting.PageSize), Sets(Setting.Orientation), True)
        Else
            strSQLn = "SELECT ID, Title, FullAddress FROM dbo.tfCtc_GetAddressLabels(" & GetCurrentLoginID() & "," & SQLQuotes(strTagNames, DBStringN) & ") ORDER BY SortField, Title"
            Dim dt As DataTable = Nothing
            ' A positive result from ExecSQLDR leads to the label layout; otherwise a placeholder
            ' page is produced.
            If ExecSQLDR(strSQLn, dt, 240, False, "") > 0 Then
                Dim nCurRow As Integer = 0
                Dim nCurCol As Integer = 0
                ' The pitch is label size plus gap; e.g. Width 200, HSpace 10 and MLeft 15 put
                ' column index 2 at x = 2*210+15 = 435.
                Dim sngColWidth As Single = CSng(Sets(Setting.Width)) + CSng(Sets(Setting.HSpace))
                Dim sngRowHeight As Single = CSng(Sets(Setting.Height)) + CSng(Sets(Setting.VSpace))
                Dim sngMLeft As Single = CSng(Sets(Setting.MLeft))
                Dim sngMTop As Single = CSng(Sets(Setting.MTop))
                For Each DdrCurRecord As DataRow In dt.Rows
                    ' Both counters are zero only for the first record and after a full sheet, so
                    ' each sheet gets its own page.
                    If nCurRow = 0 And nCurCol = 0 Then
                        CurPage = NewPage(CurDoc, Sets(Setting.PageSize), Sets(Setting.Orientation), Sets(Setting.Grid))
                    End If
                    AddAddressLbl(CurPage, FntN, FntB, Sets(Setting.FontSize), nCurCol * sngColWidth + sngMLeft, nCurRow * sngRowHeight + sngMTop, Sets(Setting.Width), Sets(Setting.Height), NZStr(DdrCurRecord.Item("ID"), ""), RemoveBlankLines(NZStr(DdrCurRecord.Item("Title"), "")), RemoveBlankLines(NZStr(DdrCurRecord.Item("FullAddress"), "")), Sets(Setting.Border), Sets(Setting.HPad), Sets(Setting.VPad))
                    nCurCol += 1

                    ' E.g. with Rows 3 and Cols 2, after row 0 column 1 the column count reaches
                    ' 2, moving to row 1 column 0; after row 2 column 1 both reset and the next
                    ' record opens a new page.
                    If nCurRow = Sets(Setting.Rows) - 1 And nCurCol = Sets(Setting.Cols) Then 'if last column of last label
                        nCurRow = 0
                        nCurCol = 0  'reset control fields
                    ElseIf nCurCol = Sets(Setting.Cols) Then  'if last column
                        nCurCol = 0
                        nCurRow += 1  'increment row
                    End If
                Next DdrCurRecord
            Else
                ModuleLog("draraVel." & strFuncName & " Label - no recipients for SQL:" & strSQLn, SeverityLvl.DebugInfo, False, False)
                CurPage = NewPage(CurDoc, Sets(Setting.PageSize), Sets(Setting.Orientation), Sets(Setting.Grid)) 'add a dummy page.
                ' The placeholder is one fixed 560 by 560 label with padding 20 and no border.
                AddAddressLbl(CurPage, FntN, FntB, 20, 20, 20, 560, 560, " ", "No Address Recipient Found!", " ", False, 20, 20)
            End If
        End If

        Return CurDoc
    End Function

    '-------------------------------------------------------------------------------------------
    ' Remove Blank Lines (blank spaces and empty lines)  (used during generate label)
    '-------------------------------------------------------------------------------------------
    Private Function RemoveBlankLines(InputString As String) As String
        Const strFuncName As String = "RemoveBlankLines"
        Dim ReturnVal As String = ""

        ' CRLF becomes CR CR, and the empty piece between them is dropped by the blank-line check
        ' below.
        InputString = Replace(InputString, vbLf, vbCr) 'to use vbCr only
        Dim strTemp() As String = Split(InputString, vbCr) 'split out into array
        Dim cntr As Integer
        For cntr = LBound(strTemp) To UBound(strTemp)
            ' Lines holding only whitespace are dropped, while kept lines stay untrimmed and are
            ' joined with CRLF, e.g. "A" CRLF CRLF " B" becomes "A" CRLF " B"; input with no text
            ' returns "".
            If Len(Trim(NZStr(strTemp(cntr), ""))) > 0 Then
                ReturnVal &= IIf(Len(ReturnVal) > 0, vbCrLf, "") & strTemp(cntr)
            End If
        Next cntr

        Return ReturnVal
    End Function


#End Region

End Class

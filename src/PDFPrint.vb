Imports System.IO
Imports ceTe.DynamicPDF
Imports ceTe.DynamicPDF.PageElements

Module PDFPrint


    '****************************************************************************************
    'Routine to Accept a label and address and put it into a label on the page at the required position
    '20 Nov 2011    Created
    '****************************************************************************************
    Friend Sub AddAddressLbl3(ByRef CurPage As Page, _
                ByRef Fnt As Font, _
                ByRef FntB As Font, _
                ByVal FontSize As Single, _
                ByVal XPos As Single, _
                ByVal YPos As Single, _
                ByVal Width As Single, _
                ByVal Height As Single, _
                ByVal ID As String, _
                ByVal Name As String, _
                ByVal Address As String, _
                Optional ByVal Border As Boolean = False, Optional HPad As Single = 0, Optional VPad As Single = 0)
        Dim Pe As PageElement
        Dim Actual_Height As Single
        Dim Line_Height As Single

        'Ensure minimum font size
        If FontSize <= 2 Then FontSize = 3

        'Write the border if required
        If Border Then
            CurPage.Elements.Add(New ceTe.DynamicPDF.PageElements.Rectangle(XPos, YPos, Width, Height, RgbColor.Black, RgbColor.White, 0.5, LineStyle.Solid))
        End If
        XPos += HPad
        YPos += VPad
        Width -= 2 * HPad
        Height -= 2 * VPad

        'Write the name in the bold font
        Pe = GetTextLabel(Name, XPos, YPos, Width, Height, FntB, FontSize, RgbColor.Black, Actual_Height, TextAlign.Center, True)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

        ' Leaves a 1 point gap under the name. Adding it to Actual_Height keeps the address inside
        ' the label. For example, Height 72 less 18.74 + 1 leaves 52.26.
        YPos += 1
        Actual_Height += 1

        'Write the address in the normal font
        Pe = GetTextLabel(Address, XPos, YPos, Width, Height - Actual_Height, Fnt, FontSize, RgbColor.Black, , TextAlign.Center)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

    End Sub
    '****************************************************************************************
    'Routine to Accept a label and address and put it into a label on the page at the required position
    '20 Nov 2011    Created
    '****************************************************************************************
    Friend Sub AddAddressLbl2(ByRef CurPage As Page, _
                ByRef Fnt As Font, _
                ByRef FntB As Font, _
                ByVal FontSize As Single, _
                ByVal XPos As Single, _
                ByVal YPos As Single, _
                ByVal Width As Single, _
                ByVal Height As Single, _
                ByVal ID As String, _
                ByVal Name As String, _
                ByVal Address As String, _
                Optional ByVal Border As Boolean = False, Optional HPad As Single = 0, Optional VPad As Single = 0)
        Dim Pe As PageElement
        Dim Actual_Height As Single
        Dim Line_Height As Single

        'Ensure minimum font size
        If FontSize <= 2 Then FontSize = 3

        'Write the border if required
        If Border Then
            CurPage.Elements.Add(New ceTe.DynamicPDF.PageElements.Rectangle(XPos, YPos, Width, Height, RgbColor.Black, RgbColor.White, 0.5, LineStyle.Solid))
        End If
        XPos += HPad
        YPos += VPad
        Width -= 2 * HPad
        Height -= 2 * VPad

        'Write the ID (a blank line if not present)
        If Len(ID) = 0 Then
            ID = " "
        End If

        ' UpdateYPos moves YPos below the ID, and Actual_Height is later taken off the space left
        ' for the name and the address.
        Pe = GetTextLabel(ID, XPos, YPos, Width, Height, Fnt, 8, RgbColor.Black, Actual_Height, TextAlign.Center, True)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

        'Write the name in the bold font
        Pe = GetTextLabel(Name, XPos, YPos, Width, Height - Actual_Height, FntB, FontSize, RgbColor.Black, Line_Height, TextAlign.Center, True)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

        YPos += 1
        Line_Height += 1

        'Write the address in the normal font
        Pe = GetTextLabel(Address, XPos, YPos, Width, Height - Actual_Height - Line_Height, Fnt, FontSize, RgbColor.Black, , TextAlign.Center)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

    End Sub
    '****************************************************************************************
    'Routine to Accept a label and address and put it into a label on the page at the required position
    '1 Mar 2010    Created
    '****************************************************************************************
    Friend Sub AddAddressLbl(ByRef CurPage As Page, _
                ByRef Fnt As Font, _
                ByRef FntB As Font, _
                  ByVal FontSize As Single, _
                ByVal XPos As Single, _
                ByVal YPos As Single, _
                ByVal Width As Single, _
                ByVal Height As Single, _
                ByVal ID As String, _
                ByVal Name As String, _
                ByVal Address As String, _
                Optional ByVal Border As Boolean = False, Optional HPad As Single = 0, Optional VPad As Single = 0)
        Dim Pe As PageElement
        Dim Actual_Height As Single
        Dim Line_Height As Single

        'Ensure minimum font size
        If FontSize <= 2 Then FontSize = 3

        'Write the border if required
        If Border Then
            CurPage.Elements.Add(New ceTe.DynamicPDF.PageElements.Rectangle(XPos, YPos, Width, Height, RgbColor.Black, RgbColor.White, 0.5, LineStyle.Solid))
        End If
        XPos += HPad
        YPos += VPad
        Width -= 2 * HPad
        Height -= 2 * VPad

        'Write the ID in a smaller font
        Pe = GetTextLabel(ID, XPos, YPos, Width, Height, Fnt, FontSize - 2, RgbColor.Black, Line_Height, TextAlign.Justify, True)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

        'Write the name in the bold font
        Pe = GetTextLabel(Name, XPos, YPos, Width, Height - Line_Height, FntB, FontSize, RgbColor.Black, Actual_Height, TextAlign.Center, True)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

        YPos += 1
        Actual_Height += 1

        'Write the address in the normal font
        Pe = GetTextLabel(Address, XPos, YPos, Width, Height - Line_Height - Actual_Height, Fnt, FontSize, RgbColor.Black, , TextAlign.Center)
        If Not Pe Is Nothing Then CurPage.Elements.Add(Pe)

    End Sub

    '****************************************************************************************
    'Routine to request a label for printing and assign a return value for the actual 
    'height used.  Will also update the YPos to the end of the label to assist with
    'the subsequent write of other data.  If nothing to write, returns nothing
    '20 Nov 2011    Created
    '16 Jul 2018    Handle situations where the text is larger than the area
    '****************************************************************************************
    Friend Function GetTextLabel(ByRef Data As String, _
                                 ByVal XPos As Single, _
                                 ByRef YPos As Single, _
                                 ByVal Width As Single, _
                                 ByVal MaxHeight As Single, _
                                 ByVal Fnt As Font, _
                                 ByVal FontSize As Single, _
                                 ByVal FontColor As Color, _
                                 Optional ByRef ActualHeight As Single = 0, _
                                 Optional ByVal TxtAlign As TextAlign = TextAlign.Center, _
                                 Optional ByVal UpdateYPos As Boolean = False) As Label
        Dim Line_Def As String
        Dim Line_Actual_Height As Single
        Dim Line_Height As Single
        Dim Line_Cnt As Integer
        Dim i As Integer

        GetTextLabel = Nothing
        Line_Height = GetHeight(Fnt, FontSize)
        ' The line count is the number of whole lines that fit in the height. For example,
        ' 52.26 / 9.37 = 5.58 gives 5 lines. Text that does not fit
        ' in that many lines stays in Data for the caller.
        Line_Cnt = CInt(Math.Floor(MaxHeight / Line_Height))

        Line_Def = ""

        'Pass it the extracted data area
        ActualHeight = 0
        ' Stops early once GetNextLine has used up all of Data.
        For i = 1 To Line_Cnt
            If Len(Data) <= 0 Then Exit For

            'Got the line, now see if it fits in the space specified
            Line_Def = IIf(Len(Line_Def) > 0, Line_Def & vbNewLine, "") & GetNextLine(Data, Width, Fnt, FontSize)
            'Set the updates for the height
            ActualHeight = Ceiling2dp(ActualHeight + Line_Height)
        Next

        'Got text, create the label
        If Len(Line_Def) > 0 Then
            GetTextLabel = New Label(Line_Def, XPos, YPos, Width, ActualHeight, Fnt, FontSize, TxtAlign, FontColor)
            If UpdateYPos Then YPos = YPos + ActualHeight
        End If

    End Function

    '*********************************************************************************
    'Routine to extract the next line from the text area for placement into the available line
    '   length.  This should cater for text which contains returns/new lines.  It removes the 
    'first line from the text passed.  If nothing thats nothing.
    '14 Mar 2009    Created
    '17 Jun 2016    Recognise , and ; as valid break points
    '11 Jul 2016    Prevent rogue loop where the first word is more than the width allowed
    '30 Aug 2018    Ensure word is broken if it is longer than the line length
    '*********************************************************************************
    Friend Function GetNextLine(ByRef Data As String, ByVal Width As Single, ByVal Fnt As Font, ByVal FontSize As Single) As String
        Dim iPos1, i As Integer
        Dim s As String
        Dim Act_Fnt As Font

        'Get the first line
        iPos1 = 0
        For i = 1 To Data.Length
            Select Case Data.Substring(i - 1, 1)
                Case vbCr
                    GetNextLine = Trim(Left(Data, i - 1))
                    ' A CR LF or LF CR pair counts as one line break, so it never produces an
                    ' empty line.
                    If i < Data.Length AndAlso Data.Substring(i, 1).Equals(vbLf) Then
                        Data = Mid(Data, i + 2) 'Truncate the original string
                    Else
                        Data = Mid(Data, i + 1)
                    End If
                    Exit Function
                Case vbLf
                    GetNextLine = Trim(Left(Data, i - 1))
                    If i < Data.Length AndAlso Data.Substring(i, 1).Equals(vbCr) Then
                        Data = Mid(Data, i + 2) 'Truncate the original string
                    Else
                        Data = Mid(Data, i + 1)
                    End If
                    Exit Function
                Case " ", "-", ";", ","
                    ' check if the first i characters together exceed the width
                    If Fnt.GetTextWidth(Data.ToCharArray(0, i), FontSize) > Width Then
                        GetNextLine = Trim(Left(Data, i - 1))
                        Data = Mid(Data, i + 1)
                        Exit Function
                    Else
                        ' Remembers the last break point that still fitted, so a later overflow
                        ' can wrap there.
                        iPos1 = i
                    End If
                Case Else
                    ' When no break point has been seen, the word is split before character i, and
                    ' that character starts the next line.
                    If Fnt.GetTextWidth(Data.ToCharArray(0, i), FontSize) > Width Then
                        If iPos1 > 0 Then
                            GetNextLine = Trim(Left(Data, iPos1))
                            Data = Mid(Data, iPos1 + 1)
                        Else
                            GetNextLine = Trim(Left(Data, i - 1))
                            Data = Mid(Data, i)
                        End If
                        Exit Function
                    End If
            End Select
        Next i
        'If get here, the whole string matched
        GetNextLine = Data
        Data = ""
    End Function

    '*********************************************************************************
    'Routine to get the nominal character height in the specified font being used for line spacing purposed
    '9 Mar 2009    Created
    '*********************************************************************************
    Friend Function GetHeight(Fnt As Font, FontSize As Single) As Single
        Dim ta As New PageElements.TextArea("A", 0, 0, 500, 500, Fnt, FontSize)

        ' The 0.001 is taken off before rounding up so that float noise just above a hundredth
        ' does not add a step. For example, 9.3700008 becomes 9.3690008, which rounds up to 9.37
        ' rather than 9.38.
        GetHeight = Ceiling2dp(ta.GetRequiredHeight - 0.001)
    End Function

    '*********************************************************************************
    'Routine to add a letter sized page and preset the margins to zero
    '8 Nov 2011    Created
    '*********************************************************************************
    Friend Function NewPage(Optional ByRef doc As Document = Nothing, _
                            Optional ByVal Size As PageSize = PageSize.Letter, _
                            Optional ByVal Orientation As PageOrientation = PageOrientation.Portrait, _
                            Optional ByVal AddGrid As Boolean = False) As Page
        ' Margins are set to zero so that label positions are measured from the page edge.
        Dim CurPage As New Page(Size, Orientation)
        CurPage.Dimensions.LeftMargin = 0
        CurPage.Dimensions.RightMargin = 0
        CurPage.Dimensions.TopMargin = 0
        CurPage.Dimensions.BottomMargin = 0

        If AddGrid Then
            ' Draws a layout grid on the page for checking label positions.
            Dim lyt As LayoutGrid = New LayoutGrid(LayoutGrid.GridType.LinesOnly)
            CurPage.Elements.Add(lyt)
        End If

        ' Without a document, the page is only returned, and the caller must add it.
        If Not doc Is Nothing Then doc.Pages.Add(CurPage)
        NewPage = CurPage
    End Function

    '*********************************************************************************
    'CO072 - Routine to convert a single to two decimal places to avoid rounding errors
    '29 Apr 2020    Created
    '*********************************************************************************
    Friend Function Ceiling2dp(ByVal sngData As Single) As Single
        ' Rounds up to the next hundredth. For example, 12.341 becomes 12.35.
        Ceiling2dp = Math.Ceiling(sngData * 100) / 100
    End Function

    Private Function LogPDFErr(strData As String) As Boolean
        ' Writes one file per day. Each call appends to it and closes it again.
        Dim strPath = "C:\iCtcPDFErr_Log_" & Format(Today, "d MMM yyyy") & ".txt"
        Dim objWriter As TextWriter = File.AppendText(strPath)
        objWriter.Write(Now & " -> " & strData & vbNewLine)
        objWriter.Close()
    End Function


End Module

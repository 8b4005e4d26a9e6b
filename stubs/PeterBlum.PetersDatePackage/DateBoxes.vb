' Stand-in for PeterBlum.PetersDatePackage (DateTextBox, TimeOfDayTextBox) written for draraVel to run here.
' Both are TextBoxes: the date or time is the posted text, read back on demand.
Imports System.Globalization

Namespace PeterBlum.PetersDatePackage

    Friend Module DateText
        ' Accepted input: the display format first, then day-first and ISO forms.
        Friend ReadOnly DateForms As String() = {"d MMM yyyy", "d MMMM yyyy", "d-MMM-yyyy", "d MMM yy", "dd/MM/yyyy", "d/M/yyyy", "d/M/yy", "dd-MM-yyyy", "d.M.yyyy", "yyyy-MM-dd", "yyyy/MM/dd"}
        Friend ReadOnly TimeForms As String() = {"HH:mm", "H:mm", "HH:mm:ss", "H:mm:ss", "h:mm tt", "h:mmtt", "h:mm:ss tt", "h tt", "htt"}

        ''' <summary>Reads text with the given forms, trying the page's format (if any) as well.</summary>
        Friend Function Read(text As String, forms As String(), info As DateTimeFormatInfo, ByRef result As DateTime) As Boolean
            text = If(text, "").Trim()
            If text = "" Then Return False
            If DateTime.TryParseExact(text, forms, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) Then Return True
            Return info IsNot Nothing AndAlso DateTime.TryParseExact(text, forms.Concat({info.ShortDatePattern, info.ShortTimePattern}).ToArray(), info, DateTimeStyles.AllowWhiteSpaces, result)
        End Function
    End Module

    ''' <summary>The calendar that pops up from a DateTextBox; several boxes may share one box's calendar.</summary>
    Public Class PopupCalendar
        Public Property xSharedCalendarDateTextBox As Control
    End Class

    ''' <summary>A text box for a date, shown as "d MMM yyyy".</summary>
    Public Class DateTextBox
        Inherits TextBox

        Private ReadOnly _popup As New PopupCalendar()

        ''' <summary>Month and day names for reading and writing the date; the page's own format is also accepted on input.</summary>
        Public Property xDateTimeFormatInfo As DateTimeFormatInfo

        Public ReadOnly Property xPopupCalendar As PopupCalendar
            Get
                Return _popup
            End Get
        End Property

        ''' <summary>True when nothing is typed (text that is no date is not empty).</summary>
        Public ReadOnly Property xIsEmpty As Boolean
            Get
                Return Text.Trim() = ""
            End Get
        End Property

        ''' <summary>The date typed, or DateTime.MinValue when there is none; setting MinValue (Nothing) empties the box.</summary>
        Public Property xDate As DateTime
            Get
                Dim d As DateTime
                If DateText.Read(Text, DateText.DateForms, xDateTimeFormatInfo, d) Then Return d.Date
                Return DateTime.MinValue
            End Get
            Set(value As DateTime)
                If value = DateTime.MinValue Then
                    Text = ""
                Else
                    Text = value.ToString("d MMM yyyy", If(xDateTimeFormatInfo, CultureInfo.InvariantCulture.DateTimeFormat))
                End If
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A text box for a time of day, shown as "HH:mm". Its date comes from the DateTextBox named
    ''' by xDateTextBoxID (in the same naming container), or today when there is none.
    ''' </summary>
    Public Class TimeOfDayTextBox
        Inherits TextBox

        Public Property xDateTimeFormatInfo As DateTimeFormatInfo

        ''' <summary>ID of the DateTextBox that holds this time's date.</summary>
        Public Property xDateTextBoxID As String
            Get
                Return CStr(If(ViewState("xDateTextBoxID"), ""))
            End Get
            Set(value As String)
                ViewState("xDateTextBoxID") = value
            End Set
        End Property

        Private ReadOnly Property DateBox As DateTextBox
            Get
                If xDateTextBoxID = "" OrElse NamingContainer Is Nothing Then Return Nothing
                Return TryCast(NamingContainer.FindControl(xDateTextBoxID), DateTextBox)
            End Get
        End Property

        Public ReadOnly Property xIsEmpty As Boolean
            Get
                Return Text.Trim() = ""
            End Get
        End Property

        Public Sub SetEmpty()
            Text = ""
        End Sub

        ''' <summary>The date of the linked date box (or today) at the typed time; setting it fills both boxes.</summary>
        Public Property xDateTime As DateTime
            Get
                Dim t As DateTime
                Dim day As DateTime = DateTime.Today
                Dim box As DateTextBox = DateBox
                If box IsNot Nothing AndAlso box.xDate <> DateTime.MinValue Then day = box.xDate
                If DateText.Read(Text, DateText.TimeForms, xDateTimeFormatInfo, t) Then Return day.Add(t.TimeOfDay)
                Return day
            End Get
            Set(value As DateTime)
                Text = value.ToString("HH:mm", CultureInfo.InvariantCulture)
                Dim box As DateTextBox = DateBox
                If box IsNot Nothing Then box.xDate = value.Date
            End Set
        End Property
    End Class

End Namespace

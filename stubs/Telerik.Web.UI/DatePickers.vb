' Stand-in for Telerik.Web.UI (RadDatePicker, RadDateTimePicker, RadTimePicker) written for draraVel to run here.
' Each picker is a TextBox: it renders an input holding its date as text, reads the posted
' text back into SelectedDate and raises SelectedDateChanged when the posted date differs.
Imports System.Collections.Specialized
Imports System.Globalization

Namespace Telerik.Web.UI.Calendar

    Public Class SelectedDateChangedEventArgs
        Inherits EventArgs
    End Class

End Namespace

Namespace Telerik.Web.UI

    ''' <summary>The common part of the three pickers: the date kept in ViewState and shown as text.</summary>
    Public MustInherit Class RadDatePickerBase
        Inherits TextBox
        Implements IPostBackDataHandler

        ' Accepted input: the display format first, then day-first and ISO forms.
        Private Shared ReadOnly DateForms As String() = {"d MMM yyyy", "d MMMM yyyy", "d-MMM-yyyy", "d MMM yy", "dd/MM/yyyy", "d/M/yyyy", "d/M/yy", "dd-MM-yyyy", "d.M.yyyy", "yyyy-MM-dd", "yyyy/MM/dd"}
        Private Shared ReadOnly TimeForms As String() = {"HH:mm", "H:mm", "HH:mm:ss", "H:mm:ss", "h:mm tt", "h:mmtt", "h:mm:ss tt", "h tt", "htt"}

        Private ReadOnly _format As String
        Private ReadOnly _hasDate As Boolean
        Private ReadOnly _hasTime As Boolean

        Public Event SelectedDateChanged(sender As Object, e As Telerik.Web.UI.Calendar.SelectedDateChangedEventArgs)

        Protected Sub New(displayFormat As String, hasDate As Boolean, hasTime As Boolean)
            _format = displayFormat
            _hasDate = hasDate
            _hasTime = hasTime
        End Sub

        ''' <summary>The picked date, or Nothing when the picker is empty.</summary>
        Public Property SelectedDate As DateTime?
            Get
                Dim o As Object = ViewState("SelectedDate")
                If o Is Nothing Then Return Nothing
                Return CType(o, DateTime)
            End Get
            Set(value As DateTime?)
                If value.HasValue Then
                    ' Keep only what the input shows, so a round trip through the page gives the same value.
                    Dim v As DateTime = value.Value
                    If Not _hasTime Then v = v.Date Else v = New DateTime(v.Year, v.Month, v.Day, v.Hour, v.Minute, 0)
                    ViewState("SelectedDate") = v
                    MyBase.Text = v.ToString(_format, CultureInfo.InvariantCulture)
                Else
                    ViewState.Remove("SelectedDate")
                    MyBase.Text = ""
                End If
            End Set
        End Property

        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Not SelectedDate.HasValue
            End Get
        End Property

        ''' <summary>Reads typed text; a time-only entry keeps the date part of the current value (or today).</summary>
        Private Function ReadText(text As String, ByRef result As DateTime) As Boolean
            Dim forms As New List(Of String)
            If _hasDate Then
                For Each d As String In DateForms
                    If _hasTime Then
                        For Each t As String In TimeForms
                            forms.Add(d & " " & t)
                        Next
                        forms.Add("yyyy-MM-ddTHH:mm")
                        forms.Add("yyyy-MM-ddTHH:mm:ss")
                    End If
                    forms.Add(d)
                Next
            Else
                forms.AddRange(TimeForms)
            End If
            If Not DateTime.TryParseExact(text.Trim(), forms.ToArray(), CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, result) Then Return False
            If Not _hasDate Then
                Dim baseDate As DateTime = If(SelectedDate.HasValue, SelectedDate.Value.Date, DateTime.Today)
                result = baseDate.Add(result.TimeOfDay)
            End If
            Return True
        End Function

        Private Function LoadPostedDate(postDataKey As String, postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing Then Return False
            Dim oldDate As DateTime? = SelectedDate
            Dim d As DateTime
            If posted.Trim() <> "" AndAlso ReadText(posted, d) Then
                SelectedDate = d
            Else
                ' Text that is no date leaves the picker empty.
                SelectedDate = Nothing
            End If
            Return Not Nullable.Equals(oldDate, SelectedDate)
        End Function

        Private Sub RaiseDateChanged() Implements IPostBackDataHandler.RaisePostDataChangedEvent
            RaiseEvent SelectedDateChanged(Me, New Telerik.Web.UI.Calendar.SelectedDateChangedEventArgs())
        End Sub

        Protected Overrides Sub OnPreRender(e As EventArgs)
            MyBase.OnPreRender(e)
            ' The shown text always comes from the date, also when TextBox kept no text in ViewState.
            Dim v As DateTime? = SelectedDate
            MyBase.Text = If(v.HasValue, v.Value.ToString(_format, CultureInfo.InvariantCulture), "")
            If Attributes("placeholder") Is Nothing Then Attributes("placeholder") = _format
        End Sub
    End Class

    Public Class RadDatePicker
        Inherits RadDatePickerBase
        Public Sub New()
            MyBase.New("d MMM yyyy", True, False)
        End Sub
    End Class

    Public Class RadDateTimePicker
        Inherits RadDatePickerBase
        Public Sub New()
            MyBase.New("d MMM yyyy HH:mm", True, True)
        End Sub
    End Class

    Public Class RadTimePicker
        Inherits RadDatePickerBase
        Public Sub New()
            MyBase.New("HH:mm", False, True)
        End Sub
    End Class

End Namespace

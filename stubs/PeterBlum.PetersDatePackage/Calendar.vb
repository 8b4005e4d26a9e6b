' Stand-in for PeterBlum.PetersDatePackage (CS_Calendar, SpecialDates, SpecialSingleDate) written for draraVel to run here.
Namespace PeterBlum.PetersDatePackage

    Public Enum SelectableState
        NotSet = 0
        Selectable = 1
        No = 2
    End Enum

    ''' <summary>One date a calendar shows in its own way.</summary>
    Public Class SpecialSingleDate
        Public Property xDate As DateTime
        Public Property xSelectable As SelectableState
        Friend ToolTip As String
        Friend CssClass As String
        Friend OtherMonthCssClass As String
        Friend CellText As String

        Public Sub New()
        End Sub

        Public Sub New(pDate As DateTime, pSelectable As SelectableState, pToolTip As String, pCssClass As String, pOtherMonthCssClass As String, pCellText As String)
            xDate = pDate
            xSelectable = pSelectable
            ToolTip = pToolTip
            CssClass = pCssClass
            OtherMonthCssClass = pOtherMonthCssClass
            CellText = pCellText
        End Sub
    End Class

    ''' <summary>A list of special dates that a CS_Calendar names by ID; it shows nothing itself.</summary>
    Public Class SpecialDates
        Inherits Control

        Private ReadOnly _dates As New List(Of SpecialSingleDate)

        Public ReadOnly Property xDates As List(Of SpecialSingleDate)
            Get
                Return _dates
            End Get
        End Property

        Protected Overrides Sub Render(writer As HtmlTextWriter)
        End Sub
    End Class

    ''' <summary>A month calendar that marks the dates of its SpecialDates control and raises OnDateChanged when a day is picked.</summary>
    Public Class CS_Calendar
        Inherits System.Web.UI.WebControls.Calendar

        Public Event OnDateChanged As EventHandler

        Public Property xSelectedDate As DateTime
            Get
                Return SelectedDate
            End Get
            Set(value As DateTime)
                SelectedDate = value
                VisibleDate = value
            End Set
        End Property

        ''' <summary>ID of the SpecialDates control (in the same naming container).</summary>
        Public Property xSpecialDatesControlID As String
            Get
                Return CStr(If(ViewState("xSpecialDatesControlID"), ""))
            End Get
            Set(value As String)
                ViewState("xSpecialDatesControlID") = value
            End Set
        End Property

        Protected Overrides Sub OnSelectionChanged()
            MyBase.OnSelectionChanged()
            RaiseEvent OnDateChanged(Me, EventArgs.Empty)
        End Sub

        Protected Overrides Sub OnDayRender(cell As TableCell, day As CalendarDay)
            Dim list As SpecialDates = Nothing
            If xSpecialDatesControlID <> "" AndAlso NamingContainer IsNot Nothing Then list = TryCast(NamingContainer.FindControl(xSpecialDatesControlID), SpecialDates)
            If list IsNot Nothing Then
                For Each sd As SpecialSingleDate In list.xDates
                    If sd.xDate.Date <> day.Date Then Continue For
                    Dim css As String = If(day.IsOtherMonth AndAlso Not String.IsNullOrEmpty(sd.OtherMonthCssClass), sd.OtherMonthCssClass, sd.CssClass)
                    cell.CssClass = Trim(cell.CssClass & " " & If(String.IsNullOrEmpty(css), "SpecialDate", css))
                    If Not String.IsNullOrEmpty(sd.ToolTip) Then cell.ToolTip = sd.ToolTip
                    If Not String.IsNullOrEmpty(sd.CellText) Then cell.Controls.Add(New LiteralControl(sd.CellText))
                    If sd.xSelectable = SelectableState.No Then day.IsSelectable = False
                    If sd.xSelectable = SelectableState.Selectable Then day.IsSelectable = True
                Next
            End If
            MyBase.OnDayRender(cell, day)
        End Sub
    End Class

End Namespace

' Stand-in for DayPilot (DayPilotCalendar) written for draraVel to run here.
' Binds a list of events and draws them in a one-day grid of hour rows; the events are kept in
' ViewState, so the grid stays after postbacks that do not bind it again.
Imports System.Globalization

Namespace DayPilot.Web.Ui

    Public Class DayPilotCalendar
        Inherits WebControl

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Div)
        End Sub

        ''' <summary>The list of events: a DataTable, DataView or any list of records.</summary>
        Public Property DataSource As Object

        Public Property [Date] As DateTime
            Get
                Return CDate(If(ViewState("Date"), DateTime.Today))
            End Get
            Set(value As DateTime)
                ViewState("Date") = value.Date
            End Set
        End Property

        ''' <summary>Field holding an event's start.</summary>
        Public Property DataStartField As String
            Get
                Return CStr(If(ViewState("DataStartField"), ""))
            End Get
            Set(value As String)
                ViewState("DataStartField") = value
            End Set
        End Property

        ''' <summary>Field holding an event's end.</summary>
        Public Property DataEndField As String
            Get
                Return CStr(If(ViewState("DataEndField"), ""))
            End Get
            Set(value As String)
                ViewState("DataEndField") = value
            End Set
        End Property

        ''' <summary>Field holding the text shown for an event.</summary>
        Public Property DataTextField As String
            Get
                Return CStr(If(ViewState("DataTextField"), ""))
            End Get
            Set(value As String)
                ViewState("DataTextField") = value
            End Set
        End Property

        ''' <summary>Field holding an event's key, passed to EventClickJavaScript.</summary>
        Public Property DataValueField As String
            Get
                Return CStr(If(ViewState("DataValueField"), ""))
            End Get
            Set(value As String)
                ViewState("DataValueField") = value
            End Set
        End Property

        ''' <summary>When set, only events whose value in this field is 1 (or True) can be clicked.</summary>
        Public Property ClickableColumnName As String
            Get
                Return CStr(If(ViewState("ClickableColumnName"), ""))
            End Get
            Set(value As String)
                ViewState("ClickableColumnName") = value
            End Set
        End Property

        ''' <summary>Script run when an event is clicked; {0} stands for the event's value.</summary>
        Public Property EventClickJavaScript As String
            Get
                Return CStr(If(ViewState("EventClickJavaScript"), ""))
            End Get
            Set(value As String)
                ViewState("EventClickJavaScript") = value
            End Set
        End Property

        ''' <summary>Height of one hour row in pixels.</summary>
        Public Property HourHeight As Integer
            Get
                Return CInt(If(ViewState("HourHeight"), 40))
            End Get
            Set(value As Integer)
                ViewState("HourHeight") = value
            End Set
        End Property

        ' Each bound event as {start, end, text, value, clickable}.
        Private Property BoundEvents As List(Of Object())
            Get
                Dim list As Object() = TryCast(ViewState("Events"), Object())
                If list Is Nothing Then Return New List(Of Object())
                Return list.Cast(Of Object()).ToList()
            End Get
            Set(value As List(Of Object()))
                ViewState("Events") = value.Cast(Of Object).ToArray()
            End Set
        End Property

        Public Overrides Sub DataBind()
            OnDataBinding(EventArgs.Empty)
            Dim items As IEnumerable = Nothing
            If TypeOf DataSource Is DataTable Then
                items = DirectCast(DataSource, DataTable).DefaultView
            ElseIf TypeOf DataSource Is System.ComponentModel.IListSource Then
                items = DirectCast(DataSource, System.ComponentModel.IListSource).GetList()
            Else
                items = TryCast(DataSource, IEnumerable)
            End If
            Dim list As New List(Of Object())
            If items IsNot Nothing Then
                For Each item As Object In items
                    Dim start As Object = FieldOf(item, DataStartField)
                    If Not TypeOf start Is DateTime Then Continue For
                    Dim [end] As Object = FieldOf(item, DataEndField)
                    If Not TypeOf [end] Is DateTime OrElse CDate([end]) < CDate(start) Then [end] = start
                    Dim clickable As Boolean = True
                    If ClickableColumnName <> "" Then
                        Dim flag As Object = FieldOf(item, ClickableColumnName)
                        clickable = flag IsNot Nothing AndAlso IsNumeric(flag) AndAlso CDbl(flag) = 1 OrElse TypeOf flag Is Boolean AndAlso CBool(flag)
                    End If
                    list.Add(New Object() {start, [end], CStr(If(FieldOf(item, DataTextField), "")), CStr(If(FieldOf(item, DataValueField), "")), clickable})
                Next
            End If
            BoundEvents = list
        End Sub

        Private Shared Function FieldOf(item As Object, field As String) As Object
            If field = "" Then Return Nothing
            Dim v As Object = DataBinder.GetPropertyValue(item, field)
            If v Is DBNull.Value Then Return Nothing
            Return v
        End Function

        ''' <summary>
        ''' This stub always draws one day of 24 hour rows starting at Date and has no setting to
        ''' change that, unlike DayPilot's calendar, which can show several days in one view.
        ''' </summary>
        Protected Overrides Sub RenderContents(writer As HtmlTextWriter)
            Dim dayStart As DateTime = [Date]
            Dim dayEnd As DateTime = dayStart.AddDays(1)
            Dim hh As Integer = HourHeight

            ' The events on this day, clipped to it, in start order.
            Dim shown = BoundEvents.Where(Function(ev) CDate(ev(0)) < dayEnd AndAlso (CDate(ev(1)) > dayStart OrElse CDate(ev(0)) >= dayStart)) _
                              .OrderBy(Function(ev) CDate(ev(0))).ToList()

            ' Overlapping events go side by side: each takes the first free lane.
            Dim laneEnds As New List(Of DateTime)
            Dim lanes As New List(Of Integer)
            For Each ev In shown
                Dim s As DateTime = If(CDate(ev(0)) < dayStart, dayStart, CDate(ev(0)))
                Dim e As DateTime = If(CDate(ev(1)) > dayEnd, dayEnd, CDate(ev(1)))
                If e < s.AddMinutes(30) Then e = s.AddMinutes(30)
                Dim lane As Integer = laneEnds.FindIndex(Function(x) x <= s)
                If lane < 0 Then
                    laneEnds.Add(e)
                    lane = laneEnds.Count - 1
                Else
                    laneEnds(lane) = e
                End If
                lanes.Add(lane)
            Next
            Dim laneCount As Integer = Math.Max(1, laneEnds.Count)

            writer.Write("<table class=""calendar_default_main"" cellspacing=""0"" cellpadding=""0"" style=""width:100%;border-collapse:collapse""><tr>")
            writer.Write("<td style=""width:50px;vertical-align:top"">")
            For h As Integer = 0 To 23
                writer.Write("<div class=""calendar_default_rowheader"" style=""height:" & (hh - 1) & "px;border-bottom:1px solid #ccc;text-align:right;padding-right:4px"">" & dayStart.AddHours(h).ToString("HH:mm", CultureInfo.InvariantCulture) & "</div>")
            Next
            writer.Write("</td><td style=""vertical-align:top""><div style=""position:relative;height:" & (24 * hh) & "px"">")
            For h As Integer = 0 To 23
                writer.Write("<div class=""calendar_default_cell"" style=""position:absolute;left:0;right:0;top:" & (h * hh) & "px;height:" & (hh - 1) & "px;border-bottom:1px solid #ccc""></div>")
            Next
            For i As Integer = 0 To shown.Count - 1
                Dim ev As Object() = shown(i)
                Dim s As DateTime = If(CDate(ev(0)) < dayStart, dayStart, CDate(ev(0)))
                Dim e As DateTime = If(CDate(ev(1)) > dayEnd, dayEnd, CDate(ev(1)))
                Dim top As Integer = CInt((s - dayStart).TotalMinutes * hh / 60)
                Dim height As Integer = Math.Max(CInt((e - s).TotalMinutes * hh / 60), hh \ 2) - 2
                Dim width As Double = 100.0 / laneCount
                Dim clickScript As String = ""
                If CBool(ev(4)) AndAlso EventClickJavaScript <> "" Then clickScript = EventClickJavaScript.Replace("{0}", HttpUtility.JavaScriptStringEncode(CStr(ev(3))))
                Dim style As String = String.Format(CultureInfo.InvariantCulture, "position:absolute;top:{0}px;height:{1}px;left:{2:0.##}%;width:{3:0.##}%;overflow:hidden;box-sizing:border-box;border:1px solid #999;background:#fff;padding:1px 3px", top, height, lanes(i) * width, width)
                If clickScript <> "" Then style &= ";cursor:pointer"
                Dim label As String = CDate(ev(0)).ToString("HH:mm", CultureInfo.InvariantCulture) & "-" & CDate(ev(1)).ToString("HH:mm", CultureInfo.InvariantCulture) & " " & HttpUtility.HtmlEncode(CStr(ev(2)))
                writer.Write("<div class=""calendar_default_event"" style=""" & style & """ title=""" & HttpUtility.HtmlAttributeEncode(CStr(ev(2))) & """")
                If clickScript <> "" Then writer.Write(" onclick=""" & HttpUtility.HtmlAttributeEncode(clickScript) & """")
                writer.Write(">" & label & "</div>")
            Next
            writer.Write("</div></td></tr></table>")
        End Sub

    End Class

End Namespace

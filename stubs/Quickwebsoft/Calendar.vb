' Stands in for Quickwebsoft.Web.UI.WebControls, the calendar server controls that
' NetWebMail.Enterprise.Appointments (CAL/Appointments.aspx) declares: EventCalendar, NavCalendar,
' DateEventArgs and CalendarMode (CodeLibVB only imports EventCalendar).
'
' EventCalendar renders a plain table of the appointments bound through ItemData.DataSource (the
' DataSet of CylaTia.WMCalendar.ListAppointments: columns Name, StartDate, EndDate, Description, Link,
' ForeColor, BackColor) for the day, week, month or year (Mode) around SelectedDate, or TodaysDate
' when no date is selected. Postback events (wire them in markup):
'   HourClick    (DateEventArgs: the day and hour of the hour link clicked in Day mode)
'   NewLinkClick (DateEventArgs: the day whose new-item link was clicked; shown when ShowNewLink)
' NavCalendar renders a month navigator (previous/next month links and one link per day) and raises
'   Click        (DateEventArgs: the day clicked).
' PropertySkin, Toolbar.Visible and Culture are kept only; DateTimeFormat (else Culture, else the
' thread's culture) gives the day and month names; Year.SpecialMonths marks months in Year mode.

Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Globalization
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Quickwebsoft.Web.UI.WebControls

    Public Enum CalendarMode
        Day
        Week
        Month
        Year
    End Enum

    Public Class DateEventArgs
        Inherits EventArgs

        Private ReadOnly mDate As Date

        Public Sub New(ByVal value As Date)
            mDate = value
        End Sub

        Public ReadOnly Property [Date] As Date
            Get
                Return mDate
            End Get
        End Property
    End Class

    Public Delegate Sub DateEventHandler(ByVal sender As Object, ByVal e As DateEventArgs)

    ''' <summary>The calendar's navigation toolbar; this stand-in draws none, so Visible is only kept.</summary>
    Public Class CalendarToolbar
        Public Property Visible As Boolean = True
    End Class

    Public Class CalendarYear
        ''' <summary>Twelve characters, one per month; "1" marks the month in Year mode.</summary>
        Public Property SpecialMonths As String = ""
    End Class

    Public Class CalendarItemData
        ''' <summary>A DataSet (its first table), DataTable, DataView or list of rows with the item columns.</summary>
        Public Property DataSource As Object
    End Class

    ''' <summary>Shared by both controls: postback links and HTML encoding.</summary>
    Friend Module CalendarHtml

        Friend Const ArgFormat As String = "yyyyMMddHHmm"

        Friend Function PostBackHref(ByVal owner As Control, ByVal kind As String, ByVal value As Date) As String
            Dim arg As String = kind & ":" & value.ToString(ArgFormat, CultureInfo.InvariantCulture)
            Return HttpUtility.HtmlAttributeEncode(owner.Page.ClientScript.GetPostBackClientHyperlink(owner, arg, True))
        End Function

        ''' <summary>Splits "K:yyyyMMddHHmm" after checking it came from a rendered link.</summary>
        Friend Function ParseArg(ByVal owner As Control, ByVal arg As String, ByRef kind As String) As Date
            owner.Page.ClientScript.ValidateEvent(owner.UniqueID, arg)
            kind = arg.Substring(0, 1)
            Return Date.ParseExact(arg.Substring(2), ArgFormat, CultureInfo.InvariantCulture)
        End Function

        Friend Function Enc(ByVal s As String) As String
            Return HttpUtility.HtmlEncode(s)
        End Function

        ''' <summary>First day of the week holding d.</summary>
        Friend Function WeekStart(ByVal d As Date, ByVal fmt As DateTimeFormatInfo) As Date
            Return d.Date.AddDays(-((7 + CInt(d.DayOfWeek) - CInt(fmt.FirstDayOfWeek)) Mod 7))
        End Function

    End Module

    Public Class EventCalendar
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event HourClick As DateEventHandler
        Public Event NewLinkClick As DateEventHandler

        Private Structure CalendarItem
            Public Start As Date
            Public Finish As Date
            Public Text As String
            Public Link As String
            Public Description As String
            Public ForeColor As String
            Public BackColor As String
        End Structure

        Private ReadOnly mItems As New List(Of CalendarItem)

        Public Property PropertySkin As String
        Public ReadOnly Property Toolbar As New CalendarToolbar()
        Public ReadOnly Property Year As New CalendarYear()
        Public ReadOnly Property ItemData As New CalendarItemData()
        ''' <summary>HTML of the new-item link.</summary>
        Public Property NewLinkText As String = "New"
        Public Property ShowNewLink As Boolean
        Public Property Culture As String
        Public Property DateTimeFormat As DateTimeFormatInfo

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Table)
        End Sub

        Public Property Mode As CalendarMode
            Get
                Dim v As Object = ViewState("Mode")
                Return If(v Is Nothing, CalendarMode.Day, CType(v, CalendarMode))
            End Get
            Set(ByVal value As CalendarMode)
                ViewState("Mode") = value
            End Set
        End Property

        ''' <summary>Date.MinValue until a date is chosen.</summary>
        Public Property SelectedDate As Date
            Get
                Dim v As Object = ViewState("SelectedDate")
                Return If(v Is Nothing, Date.MinValue, CDate(v))
            End Get
            Set(ByVal value As Date)
                ViewState("SelectedDate") = value
            End Set
        End Property

        Public Property TodaysDate As Date
            Get
                Dim v As Object = ViewState("TodaysDate")
                Return If(v Is Nothing, Date.Today, CDate(v))
            End Get
            Set(ByVal value As Date)
                ViewState("TodaysDate") = value
            End Set
        End Property

        Private ReadOnly Property Fmt As DateTimeFormatInfo
            Get
                If DateTimeFormat IsNot Nothing Then Return DateTimeFormat
                If Not String.IsNullOrEmpty(Culture) Then
                    Try
                        Return CultureInfo.GetCultureInfo(Culture).DateTimeFormat
                    Catch ex As CultureNotFoundException
                    End Try
                End If
                Return CultureInfo.CurrentCulture.DateTimeFormat
            End Get
        End Property

        ''' <summary>Copies the items out of ItemData.DataSource (Nothing means no items).</summary>
        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)
            mItems.Clear()
            Dim source As Object = ItemData.DataSource
            If TypeOf source Is DataSet Then
                If DirectCast(source, DataSet).Tables.Count = 0 Then Return
                source = DirectCast(source, DataSet).Tables(0)
            End If
            If TypeOf source Is IListSource Then source = DirectCast(source, IListSource).GetList()
            If Not TypeOf source Is IEnumerable Then Return
            For Each row As Object In DirectCast(source, IEnumerable)
                Dim start As Object = Field(row, "StartDate")
                If start Is Nothing Then Continue For
                Dim item As New CalendarItem()
                item.Start = CDate(start)
                Dim finish As Object = Field(row, "EndDate")
                item.Finish = If(finish Is Nothing, item.Start, CDate(finish))
                item.Text = CStr(Field(row, "Name"))
                item.Link = CStr(Field(row, "Link"))
                item.Description = CStr(Field(row, "Description"))
                item.ForeColor = CStr(Field(row, "ForeColor"))
                item.BackColor = CStr(Field(row, "BackColor"))
                mItems.Add(item)
            Next
            mItems.Sort(Function(a, b) a.Start.CompareTo(b.Start))
        End Sub

        Private Shared Function Field(ByVal row As Object, ByVal name As String) As Object
            Dim p As PropertyDescriptor = TypeDescriptor.GetProperties(row).Find(name, True)
            If p Is Nothing Then Return Nothing
            Dim v As Object = p.GetValue(row)
            Return If(Convert.IsDBNull(v), Nothing, v)
        End Function

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim kind As String = Nothing
            Dim value As Date = ParseArg(Me, eventArgument, kind)
            If kind = "H" Then
                RaiseEvent HourClick(Me, New DateEventArgs(value))
            ElseIf kind = "N" Then
                RaiseEvent NewLinkClick(Me, New DateEventArgs(value))
            End If
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim f As DateTimeFormatInfo = Fmt
            Dim shown As Date = If(SelectedDate > Date.MinValue, SelectedDate, TodaysDate).Date
            Select Case Mode
                Case CalendarMode.Day
                    writer.Write("<tr><th colspan=""2"">" & Enc(shown.ToString("D", f)) & " " & NewLink(shown) & "</th></tr>")
                    For h As Integer = 0 To 23
                        writer.Write("<tr><td><a href=""" & PostBackHref(Me, "H", shown.AddHours(h)) & """>" & Enc(shown.AddHours(h).ToString("t", f)) & "</a></td><td>")
                        For Each item As CalendarItem In ItemsOn(shown)
                            If If(item.Start < shown, 0, item.Start.Hour) = h Then writer.Write(ItemHtml(item, f))
                        Next
                        writer.Write("</td></tr>")
                    Next
                Case CalendarMode.Week
                    Dim first As Date = WeekStart(shown, f)
                    writer.Write("<tr>")
                    For i As Integer = 0 To 6
                        Dim d As Date = first.AddDays(i)
                        writer.Write("<th>" & Enc(f.GetAbbreviatedDayName(d.DayOfWeek) & " " & d.ToString(f.MonthDayPattern, f)) & " " & NewLink(d) & "</th>")
                    Next
                    writer.Write("</tr><tr>")
                    For i As Integer = 0 To 6
                        writer.Write("<td valign=""top"">")
                        For Each item As CalendarItem In ItemsOn(first.AddDays(i))
                            writer.Write(ItemHtml(item, f))
                        Next
                        writer.Write("</td>")
                    Next
                    writer.Write("</tr>")
                Case CalendarMode.Month
                    Dim first As New Date(shown.Year, shown.Month, 1)
                    writer.Write("<tr><th colspan=""7"">" & Enc(first.ToString(f.YearMonthPattern, f)) & "</th></tr><tr>")
                    Dim d As Date = WeekStart(first, f)
                    For i As Integer = 0 To 6
                        writer.Write("<th>" & Enc(f.GetAbbreviatedDayName(d.AddDays(i).DayOfWeek)) & "</th>")
                    Next
                    writer.Write("</tr>")
                    Do While d < first.AddMonths(1)
                        writer.Write("<tr>")
                        For i As Integer = 0 To 6
                            writer.Write("<td valign=""top"">" & If(d.Month = shown.Month, d.Day.ToString(), "<small>" & d.Day & "</small>") & " " & NewLink(d))
                            For Each item As CalendarItem In ItemsOn(d)
                                writer.Write(ItemHtml(item, f))
                            Next
                            writer.Write("</td>")
                            d = d.AddDays(1)
                        Next
                        writer.Write("</tr>")
                    Loop
                Case CalendarMode.Year
                    For m As Integer = 1 To 12
                        If m Mod 4 = 1 Then writer.Write("<tr>")
                        writer.Write("<td valign=""top"">")
                        RenderYearMonth(writer, New Date(shown.Year, m, 1), f)
                        writer.Write("</td>")
                        If m Mod 4 = 0 Then writer.Write("</tr>")
                    Next
            End Select
        End Sub

        ''' <summary>One small month of Year mode: days with items are bold, with their names as tooltip.</summary>
        Private Sub RenderYearMonth(ByVal writer As HtmlTextWriter, ByVal first As Date, ByVal f As DateTimeFormatInfo)
            Dim title As String = Enc(f.GetMonthName(first.Month))
            Dim special As String = If(Year.SpecialMonths, "")
            If special.Length >= first.Month AndAlso special(first.Month - 1) = "1"c Then title = "<strong class=""SpecialMonth"">" & title & "</strong>"
            writer.Write("<table><tr><th colspan=""7"">" & title & "</th></tr><tr>")
            Dim d As Date = WeekStart(first, f)
            For i As Integer = 0 To 6
                writer.Write("<th>" & Enc(f.GetShortestDayName(d.AddDays(i).DayOfWeek)) & "</th>")
            Next
            writer.Write("</tr>")
            Do While d < first.AddMonths(1)
                writer.Write("<tr>")
                For i As Integer = 0 To 6
                    writer.Write("<td>")
                    If d.Month = first.Month Then
                        Dim names As New List(Of String)
                        For Each item As CalendarItem In ItemsOn(d)
                            names.Add(item.Text)
                        Next
                        If names.Count > 0 Then
                            writer.Write("<b title=""" & HttpUtility.HtmlAttributeEncode(String.Join(", ", names)) & """>" & d.Day & "</b>")
                        Else
                            writer.Write(d.Day)
                        End If
                    End If
                    writer.Write("</td>")
                    d = d.AddDays(1)
                Next
                writer.Write("</tr>")
            Loop
            writer.Write("</table>")
        End Sub

        ''' <summary>Items starting on the day, or running through it from an earlier day.</summary>
        Private Function ItemsOn(ByVal day As Date) As List(Of CalendarItem)
            Return mItems.FindAll(Function(i) i.Start.Date = day OrElse (i.Start < day AndAlso i.Finish > day))
        End Function

        Private Function NewLink(ByVal day As Date) As String
            If Not ShowNewLink Then Return ""
            Return "<a href=""" & PostBackHref(Me, "N", day) & """>" & NewLinkText & "</a>"
        End Function

        Private Function ItemHtml(ByVal item As CalendarItem, ByVal f As DateTimeFormatInfo) As String
            Dim style As String = ""
            If SafeColor(item.ForeColor) Then style &= "color:" & CssColor(item.ForeColor) & ";"
            If SafeColor(item.BackColor) Then style &= "background-color:" & CssColor(item.BackColor) & ";"
            ' An item spanning days shows its dates too.
            Dim timeFormat As String = If(item.Start.Date = item.Finish.Date, "t", "g")
            Dim text As String = Enc(item.Start.ToString(timeFormat, f) & "-" & item.Finish.ToString(timeFormat, f) & " " & item.Text)
            Dim attrs As String = " style=""" & style & """ title=""" & HttpUtility.HtmlAttributeEncode(item.Description) & """"
            If String.IsNullOrEmpty(item.Link) Then Return "<div><span" & attrs & ">" & text & "</span></div>"
            Return "<div><a href=""" & HttpUtility.HtmlAttributeEncode(item.Link) & """" & attrs & ">" & text & "</a></div>"
        End Function

        ''' <summary>Six hex digits without "#" (as CylaTia.RandomColor gives them) are an RGB value.</summary>
        Private Shared Function CssColor(ByVal c As String) As String
            If c.Length = 6 AndAlso Integer.TryParse(c, NumberStyles.HexNumber, CultureInfo.InvariantCulture, 0) Then Return "#" & c
            Return c
        End Function

        Private Shared Function SafeColor(ByVal c As String) As Boolean
            If String.IsNullOrEmpty(c) Then Return False
            For Each ch As Char In c
                If Not (Char.IsLetterOrDigit(ch) OrElse ch = "#"c) Then Return False
            Next
            Return True
        End Function

    End Class

    Public Class NavCalendar
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event Click As DateEventHandler

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Table)
        End Sub

        ''' <summary>First day of the month shown.</summary>
        Private Property VisibleMonth As Date
            Get
                Dim v As Object = ViewState("VisibleMonth")
                Return If(v Is Nothing, New Date(Date.Today.Year, Date.Today.Month, 1), CDate(v))
            End Get
            Set(ByVal value As Date)
                ViewState("VisibleMonth") = New Date(value.Year, value.Month, 1)
            End Set
        End Property

        Private Property ChosenDate As Date
            Get
                Dim v As Object = ViewState("ChosenDate")
                Return If(v Is Nothing, Date.MinValue, CDate(v))
            End Get
            Set(ByVal value As Date)
                ViewState("ChosenDate") = value
            End Set
        End Property

        ''' <summary>"M:" shows another month; "D:" chooses a day and raises Click.</summary>
        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            Dim kind As String = Nothing
            Dim value As Date = ParseArg(Me, eventArgument, kind)
            VisibleMonth = value
            If kind = "D" Then
                ChosenDate = value
                RaiseEvent Click(Me, New DateEventArgs(value))
            End If
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            Dim f As DateTimeFormatInfo = CultureInfo.CurrentCulture.DateTimeFormat
            Dim first As Date = VisibleMonth
            writer.Write("<tr><th><a href=""" & PostBackHref(Me, "M", first.AddMonths(-1)) & """>&lt;</a></th>")
            writer.Write("<th colspan=""5"">" & Enc(first.ToString(f.YearMonthPattern, f)) & "</th>")
            writer.Write("<th><a href=""" & PostBackHref(Me, "M", first.AddMonths(1)) & """>&gt;</a></th></tr><tr>")
            Dim d As Date = WeekStart(first, f)
            For i As Integer = 0 To 6
                writer.Write("<th>" & Enc(f.GetShortestDayName(d.AddDays(i).DayOfWeek)) & "</th>")
            Next
            writer.Write("</tr>")
            Do While d < first.AddMonths(1)
                writer.Write("<tr>")
                For i As Integer = 0 To 6
                    Dim label As String = d.Day.ToString()
                    If d = ChosenDate Then label = "<b>" & label & "</b>"
                    If d.Month <> first.Month Then label = "<small>" & label & "</small>"
                    writer.Write("<td><a href=""" & PostBackHref(Me, "D", d) & """>" & label & "</a></td>")
                    d = d.AddDays(1)
                Next
                writer.Write("</tr>")
            Loop
        End Sub

    End Class

End Namespace

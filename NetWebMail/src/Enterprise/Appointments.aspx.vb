' Shows the selected mailbox's appointments in a calendar control and sends clicks on an hour, the
' add link or the add button to the compose page with the chosen date. Page_Load checks the
' session and resolves the mailbox through the access control. It then sets up language, culture,
' view mode and date, and calls BindAppointments, which loads one full calendar year around the
' calendar's current date. The navigation calendar handler moves that date and reloads, so the
' fields filled in Page_Load must be set before any binding. The add handlers all write dates as
' yyyy-MM-dd-HH-mm, the same layout GetDateFromString parses from the Date request parameter.
Option Explicit On

Imports CylaTia

Imports System
Imports System.Web.UI.WebControls
Imports Quickwebsoft.Web.UI.WebControls
Imports System.Globalization
Imports System.Threading
Namespace Enterprise
Public Class Appointments
	Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

	End Sub
	Protected WithEvents uscAccess As uscAccess
	Protected WithEvents NavCalendar As Quickwebsoft.Web.UI.WebControls.NavCalendar
	Protected WithEvents btnAddNew As System.Web.UI.WebControls.Button
	Protected WithEvents EventCalendar As Quickwebsoft.Web.UI.WebControls.EventCalendar

	'NOTE: The following placeholder declaration is required by the Web Form Designer.
	'Do not delete or move it.
	Private designerPlaceholderDeclaration As System.Object

	Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

	''' <summary>
	''' Filled in Page_Load and read later by BindAppointments and the add handlers;
	''' bAllowNewWindows chooses between a popup window and a server-side transfer.
	''' </summary>
	Public bAllowNewWindows As Boolean
    Private oLanguageTokens As CylaTia.LanguageTokens
    Public mSelectedMailbox As String
    Public mSelectedPostoffice As String
    Public mAccessList As String
    Public mLoggedInUser As String
    Public mLoggedInUserPostoffice As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Dim oOptions As Options = New Options

        mLoggedInUser = Session("AUTH_USERNAME")
        mLoggedInUserPostoffice = Session("AUTH_ACCOUNT")

        ' Falls back to the POSTOFFICE session value when AUTH_ACCOUNT is empty.
        If mLoggedInUserPostoffice = "" Then
            mLoggedInUserPostoffice = Session("POSTOFFICE")
        End If
        ' An empty user name sends the request to Timeout.aspx under the forms web path; if that
        ' path is Nothing, no redirect happens and loading continues.
        If Len(mLoggedInUser) > 0 Then

		Else

			Dim WebPath As New CylaTia.WebPath
            Dim FormWebPath As String
			FormWebPath = WebPath.GetFormsWebPath(Request)
			If Not IsNothing(FormWebPath) Then
				WebPath = Nothing
                Response.Redirect(FormWebPath & "Timeout.aspx")
			End If

		End If

		' CheckAccess must run before BindAppointments, which reads mSelectedMailbox and
		' mSelectedPostoffice to decide whose calendar is loaded.
		uscAccess.CheckAccess()
		mSelectedMailbox = uscAccess.SelectedMailbox
		mSelectedPostoffice = uscAccess.SelectedPostoffice
		mAccessList = uscAccess.AccessList

		' A value already in the session overrides the system option; otherwise the option is read
		' for the key postoffice/user, and only "1" enables new windows.
		If Len(Session("AllowNewWindows")) > 0 Then
			bAllowNewWindows = (Session("AllowNewWindows") = "1")
		Else
            bAllowNewWindows = (oOptions.GetSystemOption("2", mLoggedInUserPostoffice & "/" & mLoggedInUser, "WebMail-AllowNewWindows") = "1")
			
		End If

        ' Load Language Tokens
        Dim oRegistry As New CylaTia.RegistryAccess()
        ' The token map path is the registry's application directory plus the session language, so
        ' language de gives Webmail-enterprise.net-tokens-de.map.
        Dim sLanguageTokensMapFilePath As String = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

		EventCalendar.PropertySkin = "CalendarPropertySkin.xml"

		EventCalendar.Toolbar.Visible = False
        EventCalendar.NewLinkText = "<img border='0' hspace='2' align=absmiddle src='" & Session("Skin") & "Add.gif' alt='" & oLanguageTokens.GetTokenValue("[ME_TXT-AddNewAppointment]") & "'/>"
        EventCalendar.ShowNewLink = True

        Dim sLanguage As Object = CStr(Session("lang"))

        ' English keeps the control's default culture; zh is mapped to zh-CN and it to it-IT, and
        ' any other code is passed on as given, keeping its original case.
        If Not UCase(sLanguage) = "EN" Then
            If UCase(sLanguage) = "ZH" Then
                EventCalendar.Culture = sLanguage & "-CN"
            Else
                If UCase(sLanguage) = "IT" Then
                    EventCalendar.Culture = sLanguage & "-IT"
                Else
                    EventCalendar.Culture = sLanguage
                End If
            End If

        End If

        ' The same mapping feeds CreateSpecificCulture, so the control's day names and date
        ' formats follow the chosen language.
        If Not UCase(sLanguage) = "EN" Then
            Dim oCultureInfo As CultureInfo
            If UCase(sLanguage) = "ZH" Then
                oCultureInfo = CultureInfo.CreateSpecificCulture(sLanguage & "-CN")
            Else
                If UCase(sLanguage) = "IT" Then
                    oCultureInfo = CultureInfo.CreateSpecificCulture(sLanguage & "-IT")
                Else
                    oCultureInfo = CultureInfo.CreateSpecificCulture(sLanguage)
                End If
            End If
            EventCalendar.DateTimeFormat = oCultureInfo.DateTimeFormat
        End If

		Dim sMode As String
		Dim CalDate As Date

		' Mode is matched without regard to case; a missing or unrecognised value falls back to
		' the day view.
		If Len(Request("Mode")) > 0 Then
			sMode = UCase(Request("Mode"))
            If sMode = "DAY" Then
                EventCalendar.Mode = CalendarMode.Day
            ElseIf sMode = "WEEK" Then
				EventCalendar.Mode = CalendarMode.Week
			ElseIf sMode = "MONTH" Then
				EventCalendar.Mode = CalendarMode.Month
			ElseIf sMode = "YEAR" Then
				EventCalendar.Mode = CalendarMode.Year
            Else
                EventCalendar.Mode = CalendarMode.Day
			End If
		Else
            EventCalendar.Mode = CalendarMode.Day
		End If

		' The chosen view is kept in the session as the enum name, such as Day or Week.
		Session("CalendarMode") = EventCalendar.Mode.ToString()

		
		' A Date parameter moves both the selected date and the control's current date, so
		' BindAppointments loads that date's year.
		If Len(Request("Date")) > 0 Then
			CalDate = GetDateFromString(Request("Date"))
			EventCalendar.SelectedDate = CalDate
			EventCalendar.TodaysDate = CalDate
			EventCalendar.Year.SpecialMonths = GetSpecialMonthString(CalDate.Month)
		Else
			EventCalendar.Year.SpecialMonths = GetSpecialMonthString(EventCalendar.TodaysDate.Month)
		End If

        BindAppointments()

	End Sub

	''' <summary>
	''' Builds a 12-character flag string with 1 at the given month, so month 3 gives 001000000000;
	''' a value outside 1 to 12 gives all zeros.
	''' </summary>
	Private Function GetSpecialMonthString(ByVal month As Integer) As String
		Dim i As Integer
		Dim retString As String = ""

		For i = 1 To 12
			If i = month Then
				retString = retString & "1"
			Else
				retString = retString & "0"
			End If

		Next

		Return retString

	End Function

	Private Sub BindAppointments()

		Dim dYear As Integer
		Dim dMonth As Integer
		Dim dDay As Integer

		Dim oCalendar As New CylaTia.WMCalendar()

        dYear = EventCalendar.TodaysDate.Year
        dMonth = EventCalendar.TodaysDate.Month
        dDay = EventCalendar.TodaysDate.Day

		' The range covers the whole year of TodaysDate, from 1 January 00:00:00 to 31 December
		' 23:59:59, so the day, week, month and year views within that year all draw on one query.
		Dim dStartDate As System.DateTime = New DateTime(dYear, 1, 1, 0, 0, 0)
		Dim dFinishDate As System.DateTime = New DateTime(dYear, 12, DateTime.DaysInMonth(dYear, 12), 23, 59, 59)
		oCalendar.Postoffice = mSelectedPostoffice
		oCalendar.Mailbox = mSelectedMailbox
		oCalendar.StartDate = dStartDate
		oCalendar.FinishDate = dFinishDate
		oCalendar.TimezoneOffset = Session("offset")

		' Appointment links point to Read.aspx and carry the incoming URI parameter, URL-encoded,
		' when one was supplied.
		Dim sLink As String = "Read.aspx"
		If Not Request("URI") = "" Then
			sLink = sLink & "?URI=" & Server.UrlEncode(Request("URI"))
		End If

		Dim dsAppointments As DataSet = oCalendar.ListAppointments(bAllowNewWindows, sLink)

		EventCalendar.ItemData.DataSource = dsAppointments
		EventCalendar.DataBind()

    End Sub


	Public ReadOnly Property GetCalendarMode() As CalendarMode
		Get
			Return EventCalendar.Mode
		End Get
	End Property

	''' <summary>
	''' Splits on hyphens and expects five numeric parts (year, month, day, hour, minute), as
	''' written by the add handlers' format; seconds are always zero.
	''' </summary>
	Private Function GetDateFromString(ByVal sDate As String) As Date
		Dim arrDatePart() As String = Split(sDate, "-")
		If arrDatePart.Length > 0 Then
			Return New DateTime(arrDatePart(0), arrDatePart(1), arrDatePart(2), arrDatePart(3), arrDatePart(4), 0)
		End If
	End Function


    ''' <summary>
    ''' Either registers a script that opens compose.aspx in a 570 by 450 window or transfers to it
    ''' on the server; the key NewWindow allows one such block per request.
    ''' </summary>
    Sub HourClicked(ByVal sender As Object, ByVal e As Quickwebsoft.Web.UI.WebControls.DateEventArgs)

        Dim sFormattedDate As String = Format(e.Date, "yyyy-MM-dd-HH-mm")

        If bAllowNewWindows Then
            Dim sScript As String
            sScript = "<script language='JavaScript'>"
            sScript = sScript & "{ OpenNewWindow('compose.aspx?Mode=Add&Date=" & sFormattedDate & "',570,450); }"
            sScript = sScript & "</script>"
            RegisterClientScriptBlock("NewWindow", sScript)
        Else
            Server.Transfer("compose.aspx?Mode=Add&Date=" & sFormattedDate)
        End If

    End Sub

    ''' <summary>
    ''' Reloads the appointments without changing any date.
    ''' </summary>
    Sub RebindData(ByVal sender As Object, ByVal e As System.EventArgs)
        Console.Write("Rebinding data")
        BindAppointments()
    End Sub

    ''' <summary>
    ''' TodaysDate is set before BindAppointments because the load range is taken from it; the
    ''' clicked date then becomes the selected date.
    ''' </summary>
    Sub NavCalendar_Click(ByVal sender As Object, ByVal e As Quickwebsoft.Web.UI.WebControls.DateEventArgs)

        Dim CalDate As Date = e.Date
        EventCalendar.TodaysDate = CalDate
        BindAppointments()
        NavCalendar.DataBind()
        EventCalendar.SelectedDate = e.Date
    End Sub

    Sub NewLink_Click(ByVal sender As Object, ByVal e As Quickwebsoft.Web.UI.WebControls.DateEventArgs)

        Dim sFormattedDate As String = Format(e.Date, "yyyy-MM-dd-HH-mm")

        If bAllowNewWindows Then
            Dim sScript As String
            sScript = "<script language='JavaScript'>"
            sScript = sScript & "{ OpenNewWindow('compose.aspx?Mode=Add&Date=" & sFormattedDate & "',570,450); }"
            sScript = sScript & "</script>"
            RegisterClientScriptBlock("NewWindow", sScript)
        Else
            Server.Transfer("compose.aspx?Mode=Add&Date=" & sFormattedDate)
        End If

	End Sub

	Private Sub btnAddNew_Click(ByVal sender As System.Object, ByVal e As EventArgs) Handles btnAddNew.Click

        Dim sFormattedDate As String
        ' A SelectedDate equal to DateTime.MinValue means no date was picked, so the calendar's
        ' current date is used instead.
        If EventCalendar.SelectedDate > DateTime.MinValue Then
            sFormattedDate = Format(EventCalendar.SelectedDate, "yyyy-MM-dd-HH-mm")
        Else
            sFormattedDate = Format(EventCalendar.TodaysDate, "yyyy-MM-dd-HH-mm")
        End If
        If bAllowNewWindows Then
            Dim sScript As String
            sScript = "<script language='JavaScript'>"
            sScript = sScript & "{ OpenNewWindow('compose.aspx?Mode=Add&Date=" & sFormattedDate & "',570,450); }"
            sScript = sScript & "</script>"
            RegisterClientScriptBlock("NewWindow", sScript)
        Else
            Server.Transfer("compose.aspx?Mode=Add&Date=" & sFormattedDate)
        End If
    End Sub

End Class
End Namespace

' Converts dates between local time and UTC, applies numeric timezone offsets, and parses
' "yyyy-MM-dd HH:mm:ss"-style text and mail header dates into Date values. The local/UTC
' conversions pass a Date through SYSTEMTIME and FILETIME using kernel32 calls and rebuild it from
' formatted text, so they work to whole seconds. ConvertMimeDateToUTDate splits a header date into
' fields, builds a Date through GetDateFromDateElements and GetMonthNumber, then moves it to UTC
' with ApplyTimeZoneOffsetToDate. The UTDate functions cut a fixed-position string into the same
' elements.
Option Strict Off
Option Explicit On 
Imports System.Runtime.InteropServices
Imports VB = Microsoft.VisualBasic
Module modTime


	Private Structure FILETIME
		Dim dwLowDateTime As Integer
		Dim dwHighDateTime As Integer
	End Structure
	
	Private Structure SYSTEMTIME
		Dim wYear As Short
		Dim wMonth As Short
		Dim wDayOfWeek As Short
		Dim wDay As Short
		Dim wHour As Short
		Dim wMinute As Short
		Dim wSecond As Short
		Dim wMilliseconds As Short
	End Structure
	
	Private Declare Function FileTimeToLocalFileTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpLocalFileTime As FILETIME) As Integer
	Private Declare Function LocalFileTimeToFileTime Lib "kernel32" (ByRef lpLocalFileTime As FILETIME, ByRef lpFileTime As FILETIME) As Integer
	Private Declare Function FileTimeToSystemTime Lib "kernel32" (ByRef lpFileTime As FILETIME, ByRef lpSystemTime As SYSTEMTIME) As Integer
	Private Declare Function SystemTimeToFileTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME, ByRef lpFileTime As FILETIME) As Integer
	
	''' <summary>
	''' Only the date and time-of-day fields are filled. wDayOfWeek and wMilliseconds keep whatever
	''' the caller's structure held, which is zero for a freshly declared local.
	''' </summary>
	Private Sub DateToSystemTime(ByVal the_date As Date, ByRef system_time As SYSTEMTIME)
		system_time.wYear = VB.DateAndTime.Year(the_date)
		system_time.wMonth = VB.DateAndTime.Month(the_date)
		system_time.wDay = VB.DateAndTime.Day(the_date)
		system_time.wHour = VB.DateAndTime.Hour(the_date)
		system_time.wMinute = VB.DateAndTime.Minute(the_date)
		system_time.wSecond = VB.DateAndTime.Second(the_date)
		
	End Sub
	
	Private Sub SystemTimeToDate(ByRef system_time As SYSTEMTIME, ByRef the_date As Date)
		' Builds "yyyy-MM-dd HH:mm:ss" text, and Option Strict Off lets it convert implicitly to
		' Date on assignment, so any milliseconds are dropped.
		the_date = VB.Format(system_time.wYear, "0000") & "-" & VB.Format(system_time.wMonth, "00") & "-" & VB.Format(system_time.wDay, "00") & " " & VB.Format(system_time.wHour, "00") & ":" & VB.Format(system_time.wMinute, "00") & ":" & VB.Format(system_time.wSecond, "00")
		
	End Sub
	
	Public Function LocalToUTC(ByRef dLocalDate As Date) As String
		Dim LocalFile As FILETIME
		Dim UTCFile As FILETIME
		Dim system_Time As SYSTEMTIME
		Dim dDate As Date = dLocalDate
		
		
		DateToSystemTime(dDate, system_Time)
		
		' Converts the local wall time to a FILETIME, shifts it to UTC, and turns it back into
		' fields. The API return values are not checked.
		Call SystemTimeToFileTime(system_Time, LocalFile)
		Call LocalFileTimeToFileTime(LocalFile, UTCFile)
		Call FileTimeToSystemTime(UTCFile, system_Time)
		Call SystemTimeToDate(system_Time, dDate)
		' The result is the Date's ToString text, so its format follows the current culture.
		LocalToUTC = dDate.ToString
		
	End Function
	
	Function ApplyTimeZoneToDate(ByVal InDate As Date, ByVal TZOffset As String) As Date
		Dim dblOffset As Double
		
		If Len(TZOffset) = 0 Or Not (IsNumeric(TZOffset)) Then
			ApplyTimeZoneToDate = InDate
		Else
			dblOffset = CDbl(TZOffset)
			' The offset is in minutes and is subtracted, so "60" moves 10:00 back to 09:00 and
			' "-30" moves it forward to 10:30. Empty or non-numeric text returns InDate unchanged.
			ApplyTimeZoneToDate = DateAdd(DateInterval.Minute, -1 * dblOffset, InDate)
		End If
		
	End Function
	
	Public Function UTCToLocal(ByRef dUTCDate As Date) As String
		Dim psystemtime As SYSTEMTIME
		Dim LocalFile As FILETIME
		Dim UTCFile As FILETIME
		Dim dDate As Date = dUTCDate
		
		DateToSystemTime(dDate, psystemtime)
		
		Call SystemTimeToFileTime(psystemtime, UTCFile)
		Call FileTimeToLocalFileTime(UTCFile, LocalFile)
		
		Call FileTimeToSystemTime(LocalFile, psystemtime)
		Call SystemTimeToDate(psystemtime, dDate)
		UTCToLocal = dDate.ToString
		
	End Function
	
	Public Function ApplyTimeZoneOffsetToDate(ByVal FixedDate As Date, ByVal TimeOffset As String, ByVal lMinutes As Integer) As Object
		Dim sign As String
		Dim HourOffset As Integer
		Dim MinuteOffset As Integer
		
		' With no offset text, only lMinutes is subtracted.
		If TimeOffset = "" Then
			ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
			Exit Function
		End If
		
		
		sign = Mid(TimeOffset, 1, 1)
		Select Case sign
			Case "-"
				'-0400 syntax
				HourOffset = Mid(TimeOffset, 2, 2)
				If InStr(2, TimeOffset, ":") <> 0 Then
					MinuteOffset = Mid(TimeOffset, 5)
				Else
					MinuteOffset = Mid(TimeOffset, 4)
				End If
				' A negative zone is behind UTC, so the offset is added: 13:10 at "-0500" becomes
				' 18:10.
				FixedDate = DateAdd(DateInterval.Hour, HourOffset, FixedDate)
				FixedDate = DateAdd(DateInterval.Minute, MinuteOffset, FixedDate)
				ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
			Case "+"
				HourOffset = Mid(TimeOffset, 2, 2)
				If InStr(2, TimeOffset, ":") <> 0 Then
					MinuteOffset = Mid(TimeOffset, 5)
				Else
					MinuteOffset = Mid(TimeOffset, 4)
				End If
				' A positive zone is ahead of UTC, so the offset is subtracted: 13:10 at "+05:30"
				' becomes 07:40.
				FixedDate = DateAdd(DateInterval.Hour, -1 * HourOffset, FixedDate)
				FixedDate = DateAdd(DateInterval.Minute, -1 * MinuteOffset, FixedDate)
				ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
			' Any other first character leaves the zone unapplied and subtracts only lMinutes.
			Case Else
				ApplyTimeZoneOffsetToDate = DateAdd(DateInterval.Minute, -1 * lMinutes, FixedDate)
		End Select
	End Function
	
	Public Function UTDateToVBDate(ByVal UTDate As String) As Date
		On Error Resume Next
		
		Dim Year As String
		Dim sDay As String
		Dim sMonth As String
		Dim sTime As String
		
		' Fixed positions expect "2001-08-26T18:10:29": year from characters 1 to 4, month from 6
		' and 7, day from 9 and 10, and the time from character 12 on.
		Year = Mid(UTDate, 1, 4)
		sMonth = Mid(UTDate, 6, 2)
		sDay = Mid(UTDate, 9, 2)
		sTime = Mid(UTDate, 12)
		UTDateToVBDate = GetDateFromDateElements(Year, sMonth, sDay, sTime)
	End Function
	
	Public Function UTDateToDBLDate(ByVal UTDate As String) As Double
		On Error Resume Next
		
		Dim Year As String
		Dim sDay As String
		Dim sMonth As String
		Dim sTime As String
		
		Year = Mid(UTDate, 1, 4)
		sMonth = Mid(UTDate, 6, 2)
		sDay = Mid(UTDate, 9, 2)
		sTime = Mid(UTDate, 12)
		UTDateToDBLDate = GetDateFromDateElements(Year, sMonth, sDay, sTime).ToOADate
	End Function
	
	
	Public Function UTDateToDate(ByVal UTDate As String) As Date
		On Error Resume Next
		
		Dim Year As String
		Dim sDay As String
		Dim sMonth As String
		Dim sTime As String
		
		Year = Mid(UTDate, 1, 4)
		sMonth = Mid(UTDate, 6, 2)
		sDay = Mid(UTDate, 9, 2)
		sTime = Mid(UTDate, 12)
		UTDateToDate = GetDateFromDateElements(Year, sMonth, sDay, sTime)
		
	End Function
	
	Public Function GetDateFromDateElements(ByVal sYear As String, ByVal sMonth As String, ByVal sDay As String, ByVal sTime As String) As Date
		Dim dblDate As Double
		Dim aTime As Date
		Dim aDate As Date
		
		' CDate of time-only text gives a Date whose OADate is just the day fraction. Adding it to
		' the date's OADate combines the two: 26 Aug 2001 plus 0.7573 gives 18:10:29 that day.
		aTime = CDate(sTime)
		' GetMonthNumber accepts either a three-letter name or a number, so "Aug" and "08" both
		' give 8.
		aDate = DateSerial(CLng(sYear), GetMonthNumber(sMonth), CLng(sDay))
		dblDate = aDate.ToOADate + aTime.ToOADate
		GetDateFromDateElements = Date.FromOADate(dblDate)
	End Function
	
	Public Function GetMonthNumber(ByRef sMonth As String) As Short
		Dim iMonthNumber As Short
		Dim sUCase As String
		
		sUCase = UCase(sMonth)
		
		Select Case sUCase
			Case "JAN"
				iMonthNumber = 1
			Case "FEB"
				iMonthNumber = 2
			Case "MAR"
				iMonthNumber = 3
			Case "APR"
				iMonthNumber = 4
			Case "MAY"
				iMonthNumber = 5
			Case "JUN"
				iMonthNumber = 6
			Case "JUL"
				iMonthNumber = 7
			Case "AUG"
				iMonthNumber = 8
			Case "SEP"
				iMonthNumber = 9
			Case "OCT"
				iMonthNumber = 10
			Case "NOV"
				iMonthNumber = 11
			Case "DEC"
				iMonthNumber = 12
			Case Else
				' Any text that is not a month abbreviation must convert to a number, otherwise
				' CShort throws.
				iMonthNumber = CShort(sMonth)
		End Select
		GetMonthNumber = iMonthNumber
		
		
	End Function
	
	''' <summary>
	''' Turns a header date such as "Sun, 26 Aug 2001 13:10:29 -0500" into UTC text
	''' "2001-08-26T18:10:29". Fields are split on single spaces, and the leading day-name field
	''' may be omitted.
	''' </summary>
	Public Function ConvertMimeDateToUTDate(ByVal sDate As String) As String
		On Error Resume Next
		
		Dim sSplit() As String
		Dim sDay As String
		Dim sMonth As String
		Dim sYear As String
		Dim sTime As String
		Dim sTZOffset As String
		Dim bConv As Date
		Dim iFirst As Integer
		
		On Error Resume Next
		' When the text contains a semicolon, only the part between the first and second
		' semicolons is parsed.
		If InStr(sDate, ";") <> 0 Then
			sSplit = Split(sDate, ";")
			sDate = sSplit(1)
		End If
		
		On Error Resume Next
		sDate = Trim(sDate)
		'Sun, 26 Aug 2001 13:10:29 -0500
		'0   1     2    3     4         5
		sSplit = Split(sDate, " ")
		' A numeric first field means the day name is absent, so the fields start at index 0.
		' Otherwise they start at index 1, after "Sun,".
		If IsNumeric(sSplit(0)) Then
			iFirst = 0
		Else
			iFirst = 1
		End If
		sDay = sSplit(iFirst)
		sMonth = sSplit(iFirst + 1)
		sYear = sSplit(iFirst + 2)
		sTime = sSplit(iFirst + 3)
		' If the offset field is missing, the out-of-range index error is skipped by Resume Next,
		' sTZOffset stays empty, and the date is used as given.
		sTZOffset = sSplit(iFirst + 4)
		If Len(sTZOffset) > 0 Then
			' Passing 0 for lMinutes means only the header's own offset is applied.
			bConv = ApplyTimeZoneOffsetToDate(GetDateFromDateElements(sYear, sMonth, sDay, sTime), sTZOffset, 0)
		Else
			bConv = GetDateFromDateElements(sYear, sMonth, sDay, sTime)
		End If
		ConvertMimeDateToUTDate = bConv.ToString("yyyy-MM-ddTHH:mm:ss")
		
	End Function
End Module

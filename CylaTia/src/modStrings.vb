' Provides string helpers for delimited lists, marker-bounded substrings, header lines and MIME
' boundary text. Each function works only on its arguments, and the module keeps no state between
' calls. The marker and header searches ignore case, and the lookups return an empty string when
' nothing matches instead of raising.
Option Strict Off
Option Explicit On 
Module modStrings
	Private Structure GUID
		Dim Data1 As Integer       '  4-byte
		Dim Data2 As Short           '  2-byte
		Dim Data3 As Short           '  2-byte
		<VBFixedArray(7)> Dim Data4() As Byte    '  8-byte
		''' <summary>
		''' ReDim Data4(7) creates eight elements with indices 0 to 7, which matches the 8-byte
		''' field noted on its declaration.
		''' </summary>
		Public Sub Initialize()
			Data1 = 0
			Data2 = 0
			Data3 = 0
			ReDim Data4(7)
			Data4(7) = 0
		End Sub
	End Structure
	Private Const S_OK As Short = 0
	
	
	
	''' <summary>
	''' ItemNumber counts from 1, so "a;b;c" with ";" and 2 returns "b". Zero or a number past the
	''' last item raises an index error, and the handler turns that into "".
	''' </summary>
	Public Function GetListItem(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String
		On Error Resume Next
		
		GetListItem = Split(ItemList, Delimiter)(ItemNumber - 1)
		If Err.Number Then
			Err.Clear()
			GetListItem = ""
		End If
		
	End Function
	
	Public Function GetListItemEx(ByVal ItemList As Object, ByVal Delimiter As Object, ByVal ItemNumber As Object) As Object
		On Error Resume Next
		
		Dim sChar As String
		Dim bInQuote As Boolean
		Dim I As Long
		Dim J As Long
		Dim str As String
		
		bInQuote = False
		str = ""
		J = 1
		
		' Scanning starts at the second character, so the first character of ItemList is never
		' examined.
		For I = 2 To Len(ItemList)
			sChar = Mid(ItemList, I, 1)
			Select Case sChar
				Case Delimiter
					If Not bInQuote Then
						If J = ItemNumber Then
							str = str & sChar
						End If
					Else
						J = J + 1
					End If
				' A double quote is never copied into the result. Each one flips bInQuote, which
				' changes how the next delimiters and characters are handled.
				Case """"
					bInQuote = Not bInQuote
				Case Else
					If Not bInQuote Then
						If J = ItemNumber Then
							If Not bInQuote Then
								str = str & sChar
							End If
						End If
					End If
			End Select
		Next I
		GetListItemEx = str
		If Err.Number Then
			GetListItemEx = ""
		End If
		
	End Function
	
	Function getGUID() As String
		' NewGuid's default text has 32 hex digits split by hyphens. Removing the hyphens leaves
		' 32 uppercase characters, and each call gives a new value.
		Return Replace(System.Guid.NewGuid.ToString.ToUpper, "-", "")
	End Function
	
	Function GetBoundary() As String
		' Each call gets a new GUID suffix, so two calls never return the same boundary.
		Return "--=_NextPart_000_000B_" & getGUID()
		
	End Function
	
	''' <summary>
	''' Returns ExpectedLen minus ActualLen zeros, so (5, 2) gives "000" and equal lengths give "".
	''' A negative count makes the String constructor throw.
	''' </summary>
	Public Function LeadingZeros(ByRef ExpectedLen As Short, ByRef ActualLen As Short) As String
		LeadingZeros = New String("0", ExpectedLen - ActualLen)
	End Function
	
	
	Public Function GetSubString(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String
		On Error GoTo L0
		
		Dim EndLoc As Integer
		Dim StartLoc As Integer
		Dim tempstr As String
		
		' If StartString is missing, StartLoc is 0 and the result is "" no matter where EndString
		' appears.
		StartLoc = InStr(1, SourceString, StartString, CompareMethod.Text)
		' The end search begins just after the start marker, so "<a>x</a>" with "<a>" and "</a>"
		' yields "x".
		EndLoc = InStr(StartLoc + Len(StartString), SourceString, EndString, CompareMethod.Text)
		
		If (StartLoc > 0) And (EndLoc > 0) Then
			tempstr = Mid(SourceString, StartLoc + Len(StartString), EndLoc - (StartLoc + Len(StartString)))
			GetSubString = tempstr
			Exit Function
		Else
			GetSubString = ""
			Exit Function
		End If
' On any error the function exits without assigning a result.
L0: 
		On Error Resume Next
		Exit Function
		
	End Function
	
	Public Function GetSubStringEx(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String
		On Error GoTo L0
		Dim EndLoc As Integer
		Dim StartLoc As Integer
		Dim tempstr As String
		
		StartLoc = InStr(1, SourceString, StartString, CompareMethod.Text)
		EndLoc = InStr(StartLoc + Len(StartString), SourceString, EndString, CompareMethod.Text)
		
		If (StartLoc > 0) And (EndLoc > 0) Then
			tempstr = Mid(SourceString, StartLoc + Len(StartString), EndLoc - (StartLoc + Len(StartString)))
			' Same extraction as GetSubString, but it then removes every tab and trims leading and
			' trailing spaces.
			GetSubStringEx = Trim(Replace(tempstr, Chr(9), ""))
			Exit Function
		Else
			GetSubStringEx = ""
			Exit Function
		End If
L0: 
		On Error Resume Next
		Exit Function
		
	End Function
	
	Public Function GetHeaderItem(ByRef SourceString As String, ByRef StartString As String, ByRef EndString As String) As String
		On Error GoTo L0
		
		
		Dim tempstr As String
		Dim sHeaders() As String
		Dim i As Integer
		
		sHeaders = Split(SourceString, vbCrLf)
		For i = 0 To UBound(sHeaders)
			' Only a line that begins with StartString matches, ignoring case. The first such line
			' wins, and the text after the prefix is returned unchanged.
			If InStr(1, sHeaders(i), StartString, CompareMethod.Text) = 1 Then
				GetHeaderItem = Right(sHeaders(i), Len(sHeaders(i)) - Len(StartString))
				Exit Function
			End If
		Next i
		GetHeaderItem = ""
		Exit Function
L0: 
		On Error Resume Next
		Exit Function
		
	End Function
	
	Public Function GetFieldCount(ByRef InString As String, ByRef FieldDelimiter As String) As Integer
		
		Dim loc As Integer
		Dim count As Integer
		
		loc = 0
		Do 
			' The count is delimiters plus one. An empty string counts 1, and
			' "a,b,c" counts 3.
			loc = InStr(loc + 1, InString, FieldDelimiter)
			count = count + 1
			
		Loop While (loc) > 0
		GetFieldCount = count
		
		
	End Function
End Module

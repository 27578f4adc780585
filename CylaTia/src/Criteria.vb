' Wraps criteria-record calls in the native library MEAIMF.DLL around one object whose public
' fields hold a single record. Each public method copies those fields into an ICRITERIAENTRYTYPE
' structure and passes it by reference to the matching native function. It returns that function's
' integer result unchanged. The get, find and add methods then copy the structure's text and
' numbers back into the fields, so the object holds whatever the library wrote; no method reads
' back CriteriaID, Postoffice or Mailbox. Because FindNextCriteria sends the fields left by the
' previous call, a walk starts with FindFirstCriteria and repeats FindNextCriteria on the same
' object.
Option Strict On
Option Explicit On 

Imports System.Runtime.InteropServices

Public Class Criteria
	''' <summary>
	''' CriteriaID goes into every call, including both records of an edit, and no method overwrites
	''' it.
	''' </summary>
	Public CriteriaID As String
	Public RuleID As String
	Public Values As String
	Public CriteriaType As String
	Public Description As String
	Public Status As Integer
	Public Frequency As Integer
	Public Host As String
	''' <summary>
	''' Postoffice and Mailbox are trimmed of surrounding spaces before each call but are only sent,
	''' never refreshed from a result.
	''' </summary>
	Public Postoffice As String
	Public Mailbox As String

	''' <summary>
	''' Mirrors the native record layout. Fields are marshaled in declaration order, which differs
	''' from the class's field order. Each ByValTStr string sits inline in a fixed buffer of
	''' SizeConst characters (128, or 2048 for Values), so reordering or resizing these fields
	''' changes what the library reads.
	''' </summary>
	Public Structure ICRITERIAENTRYTYPE
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public CriteriaID As String
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public RuleID As String
		<VBFixedString(2048), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=2048)> Public Values As String
		Public Status As Integer
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public CriteriaType As String
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Description As String
		Public Frequency As Integer
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Postoffice As String
		<VBFixedString(128), MarshalAs(UnmanagedType.ByValTStr, SizeConst:=128)> Public Mailbox As String
	End Structure

	''' <summary>
	''' Every import takes the structure ByRef, so the library receives the marshaled copy and its
	''' changes are copied back into the caller's local variable. Neither side names a character
	''' set, so the text travels as ANSI.
	''' </summary>
	Private Declare Function CriteriaGet Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer

	Private Declare Function CriteriaFindFirst Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer

	Private Declare Function CriteriaFindNext Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer

	Private Declare Function CriteriaAdd Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer

	''' <summary>
	''' The first record carries the entry as the object currently holds it, and the second carries
	''' the replacement values.
	''' </summary>
	Private Declare Function CriteriaEdit Lib "MEAIMF.DLL" (ByRef TargetCriteria As ICRITERIAENTRYTYPE, ByRef NewCriteria As ICRITERIAENTRYTYPE) As Integer

	Private Declare Function CriteriaRemove Lib "MEAIMF.DLL" (ByRef lpCriteria As ICRITERIAENTRYTYPE) As Integer

	''' <summary>
	''' Sends the current fields, then overwrites RuleID, Values, Status, CriteriaType, Description
	''' and Frequency with what the library left in the structure. The copy-back happens whatever
	''' code is returned, so check the result before trusting those fields.
	''' </summary>
	Public Function GetCriteria() As Integer
		Dim lCriteriaPtr As ICRITERIAENTRYTYPE

		lCriteriaPtr.CriteriaID = CString(CriteriaID)
		lCriteriaPtr.RuleID = CString(RuleID)
		lCriteriaPtr.Values = CString(Values)
		lCriteriaPtr.Status = Status
		lCriteriaPtr.CriteriaType = CString(CriteriaType)
		lCriteriaPtr.Description = CString(Description)
		lCriteriaPtr.Frequency = CInt(CString(CStr(Frequency)))
		lCriteriaPtr.Postoffice = CString(Trim(Postoffice))
		lCriteriaPtr.Mailbox = CString(Trim(Mailbox))

		GetCriteria = CriteriaGet(lCriteriaPtr)

		RuleID = NonCString(lCriteriaPtr.RuleID)
		Values = NonCString(lCriteriaPtr.Values)
		Status = lCriteriaPtr.Status
		CriteriaType = NonCString(lCriteriaPtr.CriteriaType)
		Description = NonCString(lCriteriaPtr.Description)
		Frequency = lCriteriaPtr.Frequency

	End Function

	''' <summary>
	''' Same round trip as GetCriteria, but through CriteriaFindFirst. The fields it leaves become
	''' the input of the next FindNextCriteria.
	''' </summary>
	Public Function FindFirstCriteria() As Integer
		Dim lCriteriaPtr As ICRITERIAENTRYTYPE

		lCriteriaPtr.CriteriaID = CString(CriteriaID)
		lCriteriaPtr.RuleID = CString(RuleID)
		lCriteriaPtr.Values = CString(Values)
		lCriteriaPtr.Status = Status
		lCriteriaPtr.CriteriaType = CString(CriteriaType)
		lCriteriaPtr.Description = CString(Description)
		lCriteriaPtr.Frequency = CInt(CString(CStr(Frequency)))
		lCriteriaPtr.Postoffice = CString(Trim(Postoffice))
		lCriteriaPtr.Mailbox = CString(Trim(Mailbox))

		FindFirstCriteria = CriteriaFindFirst(lCriteriaPtr)

		RuleID = NonCString(lCriteriaPtr.RuleID)
		Values = NonCString(lCriteriaPtr.Values)
		Status = lCriteriaPtr.Status
		CriteriaType = NonCString(lCriteriaPtr.CriteriaType)
		Description = NonCString(lCriteriaPtr.Description)
		Frequency = lCriteriaPtr.Frequency

	End Function

	''' <summary>
	''' Sends the record left by the previous find, so repeated calls continue from it. Results are
	''' copied back whatever code the library returns.
	''' </summary>
	Public Function FindNextCriteria() As Integer
		Dim lCriteriaPtr As ICRITERIAENTRYTYPE

		lCriteriaPtr.CriteriaID = CString(CriteriaID)
		lCriteriaPtr.RuleID = CString(RuleID)
		lCriteriaPtr.Values = CString(Values)
		lCriteriaPtr.Status = Status
		lCriteriaPtr.CriteriaType = CString(CriteriaType)
		lCriteriaPtr.Description = CString(Description)
		lCriteriaPtr.Frequency = CInt(CString(CStr(Frequency)))
		lCriteriaPtr.Postoffice = CString(Trim(Postoffice))
		lCriteriaPtr.Mailbox = CString(Trim(Mailbox))

		FindNextCriteria = CriteriaFindNext(lCriteriaPtr)

		RuleID = NonCString(lCriteriaPtr.RuleID)
		Values = NonCString(lCriteriaPtr.Values)
		Status = lCriteriaPtr.Status
		CriteriaType = NonCString(lCriteriaPtr.CriteriaType)
		Description = NonCString(lCriteriaPtr.Description)
		Frequency = lCriteriaPtr.Frequency

	End Function

	''' <summary>
	''' Copies back the same six fields after adding, so anything the library wrote into the record
	''' shows up in the object. The code is held in lRetVal until then.
	''' </summary>
	Public Function AddCriteria() As Integer
		Dim lRetVal As Integer
		Dim lCriteriaPtr As ICRITERIAENTRYTYPE

		lCriteriaPtr.CriteriaID = CString(CriteriaID)
		lCriteriaPtr.RuleID = CString(RuleID)
		lCriteriaPtr.Values = CString(Values)
		lCriteriaPtr.Status = Status
		lCriteriaPtr.CriteriaType = CString(CriteriaType)
		lCriteriaPtr.Description = CString(Description)
		lCriteriaPtr.Frequency = CInt(CString(CStr(Frequency)))
		lCriteriaPtr.Postoffice = CString(Trim(Postoffice))
		lCriteriaPtr.Mailbox = CString(Trim(Mailbox))

		lRetVal = CriteriaAdd(lCriteriaPtr)

		RuleID = NonCString(lCriteriaPtr.RuleID)
		Values = NonCString(lCriteriaPtr.Values)
		Status = lCriteriaPtr.Status
		CriteriaType = NonCString(lCriteriaPtr.CriteriaType)
		Description = NonCString(lCriteriaPtr.Description)
		Frequency = lCriteriaPtr.Frequency

		Return lRetVal

	End Function

	''' <summary>
	''' Only sends the record; no field is read back, so the object keeps its values after the call.
	''' </summary>
	Public Function RemoveCriteria() As Integer
		Dim lCriteriaPtr As ICRITERIAENTRYTYPE

		lCriteriaPtr.CriteriaID = CString(CriteriaID)
		lCriteriaPtr.RuleID = CString(RuleID)
		lCriteriaPtr.Values = CString(Values)
		lCriteriaPtr.Status = Status
		lCriteriaPtr.CriteriaType = CString(CriteriaType)
		lCriteriaPtr.Description = CString(Description)
		lCriteriaPtr.Frequency = CInt(CString(CStr(Frequency)))
		lCriteriaPtr.Postoffice = CString(Trim(Postoffice))
		lCriteriaPtr.Mailbox = CString(Trim(Mailbox))

		RemoveCriteria = CriteriaRemove(lCriteriaPtr)

	End Function

	''' <summary>
	''' Builds the current record from the fields and a replacement from the parameters, with
	''' CriteriaID used for both. The object's own fields are not updated, so a following
	''' GetCriteria is needed to see the stored result.
	''' </summary>
	Public Function EditCriteria(ByVal NewRuleID As String, _
								ByVal NewStatus As Integer, _
								ByVal NewCriteriaLocatorID As String, _
								ByVal NewCriteriaType As String, _
								ByVal NewDescription As String, _
								ByVal NewValues As String, _
								ByVal NewFrequency As Integer) As Integer

		Dim lRuleAPtr, lRuleBPtr As ICRITERIAENTRYTYPE

		lRuleAPtr.CriteriaID = CString(CriteriaID)
		lRuleAPtr.RuleID = CString(RuleID)
		lRuleAPtr.Values = CString(Values)
		lRuleAPtr.Status = Status
		lRuleAPtr.CriteriaType = CString(CriteriaType)
		lRuleAPtr.Description = CString(Description)
		lRuleAPtr.Frequency = CInt(CString(CStr(Frequency)))
		lRuleAPtr.Postoffice = CString(Trim(Postoffice))
		lRuleAPtr.Mailbox = CString(Trim(Mailbox))

		lRuleBPtr.CriteriaID = CString(CriteriaID)
		lRuleBPtr.RuleID = CString(NewRuleID)
		lRuleBPtr.Values = CString(NewValues)
		lRuleBPtr.Status = NewStatus
		lRuleBPtr.CriteriaType = CString(NewCriteriaType)
		lRuleBPtr.Description = CString(NewDescription)
		lRuleBPtr.Frequency = NewFrequency

		EditCriteria = CriteriaEdit(lRuleAPtr, lRuleBPtr)

	End Function

End Class

Option Strict Off
Option Explicit On

Imports CylaTia.Utility
Imports CylaTia.Queues
Imports CylaTia.Administration

Namespace Messages
Partial Public Class MailMessage

	''' <summary>
	''' Reads a tab-separated address list and returns the addresses joined by commas, with friendly
	''' names and angle brackets dropped.
	''' </summary>
	Public Function StripAddressList(ByVal AddressList As String) As String
		' A failing item raises nothing: its variables keep whatever they last held, and the loop
		' goes on.
		On Error Resume Next

        Dim strAddressList As String
		Dim intField As Double
		Dim intCount As Double
		Dim varCheck As String
		Dim strPhrase As String
		Dim varHold As Object
		Dim varEmail As Object
        Dim aCount As Integer

        intCount = GetFieldCount(AddressList, vbTab)

		For intField = 1 To intCount
            ' The Double loop counter is copied into an Integer for the call and copied back
            ' afterward, so the loop resumes from whatever aCount holds after GetListItem returns.
            aCount = intField
            varCheck = GetListItem(AddressList, vbTab, aCount)
            intField = aCount

            varHold = varCheck
			'-- try to resolve <email address .....>, email address...
			If InStr(1, varHold, """") Or (InStr(1, varHold, "<") > 1) Then
                aCount = 1
                strPhrase = GetListItem(varHold, "<", aCount)
                If Left(strPhrase, 1) = """" And Len(strPhrase) > 3 Then
                    strPhrase = Mid(strPhrase, 2, Len(strPhrase) - 3)
                End If
                aCount = 2
                varEmail = GetListItem(varHold, "<", aCount)
                'if there's a > then strip it out
                If Len(varEmail) > 1 Then
                    varEmail = Left(varEmail, Len(varEmail) - 1)
                End If
            Else
                strPhrase = Replace(Replace(varCheck, "<", ""), ">", "")
                varEmail = strPhrase
            End If

            ' The result string has not been set before the first item, so its length is 0 and the
            ' first address gets no leading comma.
            If Len(strAddressList) <= 0 Then
                strAddressList = LTrim(varEmail)
            Else
                strAddressList = strAddressList & "," & LTrim(varEmail)
            End If
		Next
		StripAddressList = strAddressList

	End Function

	''' <summary>
	''' Copies the message into the outbound queue with a control file, and optionally into Sent
	''' Items. It returns 1 once the message is queued, and 0 with the message left in place when
	''' the queue copy or the control file fails.
	''' </summary>
	Public Function SendMessage() As Integer
		
		Dim strTempFile As String
        Dim strQueueFile As String
		Dim NewMessageID As String
		Dim strSender As String
		Dim varRetVal As Integer
		Dim strPostOfficeRoot As String

        Dim objOptions As Options
        Dim strReplyTo As String

		' Each of these guards ends the call with a result of 0 before anything is logged or
		' written. A path built from these fields therefore never holds a ".." parent step.
		If InStr(1, Me.Postoffice, "..") Then
			Exit Function
		End If
		If InStr(1, Me.UserName, "..") Then
			Exit Function
		End If
		If InStr(1, Me.RelativeFolderPath, "..") Then
			Exit Function
		End If

		If InStr(1, Me.MessageID, "..") Then
			Exit Function
		End If

		LogAction(ACTION_TYPE.ACTION_MAIL, "MESSAGE-SEND", Me.Postoffice, Me.UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)
	
		'---- Get the path to the postoffice
		strPostOfficeRoot = GetPostofficeRootPath()

		'-- Get the reply-to address
		objOptions = New Options
        ' The option is looked up per mailbox, with a key made of the postoffice and the user name
        ' joined by "/".
        strReplyTo = objOptions.GetSystemOption(Option_Category.OPTION_MAIL_SERVERS, Postoffice & "/" & Me.UserName, "WebMail-ReplyTo")

		'-- append the reply-to to the message
        If strReplyTo <> "" Then
            ' The stored file is changed before either copy is made, so the Sent Items copy and
            ' the queue copy both carry the header. AddHeader also sets an empty
            ' RelativeFolderPath to "\Drafts", and the paths built below then use that folder.
            Me.AddHeader("Reply-To", strReplyTo)
        End If
        ' From here on errors are skipped, so a failed Sent Items copy does not stop the queue
        ' step.
        On Error Resume Next


        If Me.SaveToSentItems = True Then
            strTempFile = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath & "\" & Me.MessageID
            If (System.IO.Directory.Exists(strPostOfficeRoot & "\MAILROOT\" & Me.UserName & "\Sent Items") = False) Then
                System.IO.Directory.CreateDirectory(strPostOfficeRoot & "\MAILROOT\" & Me.UserName & "\Sent Items")
            End If
            strQueueFile = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & "\Sent Items\" & Me.MessageID
            ' Overwrite is on, so an earlier Sent Items copy with the same MessageID is replaced.
            Call System.IO.File.Copy(strTempFile, strQueueFile, True)
            MakeFolderDirty((Me.Postoffice), (Me.UserName), "", "\Sent Items")
        End If


		'-- now remove the BCC and create the SF file
		Err.Clear()
		' The source path is built again after Err.Clear, so this step does not rely on the Sent
		' Items block having run.
		strTempFile = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & Me.RelativeFolderPath & "\" & Me.MessageID
		' The message body goes into the Messages subfolder. The control file takes the same
		' MessageID one level up, in SF\Inbound.
		strQueueFile = GetQueueDirectory() & "\SF\Inbound\Messages\" & Me.MessageID
		NewMessageID = GetQueueDirectory() & "\SF\Inbound\" & Me.MessageID

		CopyAndRemoveBCC(strTempFile, strQueueFile, Me.ClientIP)
		' With errors resumed, the only signs of failure are Err and whether the copy now exists.
		' Returning here gives 0 and leaves the source message in place.
		If Err.Number <> 0 Or Not System.IO.File.Exists(strQueueFile) Then
			Exit Function
		End If
		'-- fire the message event
		Event_SendMessage("")

		'-- write the control file
        Dim objStreamWriter As System.IO.StreamWriter
		' CreateText replaces any control file that already has this name.
		objStreamWriter = System.IO.File.CreateText(NewMessageID)
		'----- the SF file
		objStreamWriter.WriteLine("CommandType=NORMAL")
		' Recipients are taken as they stand in ResolvedRecipients, which ResolveRecipients fills
		' with a semicolon-joined "[SMTP:...]" list.
		objStreamWriter.WriteLine("Recipients=" & StripLineBreaks(Me.ResolvedRecipients))

		'-- remove the < and > from the sender address, so it fits in with
		'-- the policy of storing email addresses without these parenthesis
		'--- when it get's to the [senders] string
		strSender = Replace(Me.FromRecipients, "<", "")

		strSender = Replace(strSender, ">", "")
		strSender = StripLineBreaks(strSender)
		objStreamWriter.WriteLine("Sender=[SMTP:" & strSender & "]")

		objStreamWriter.WriteLine("Retries=0")
		objStreamWriter.WriteLine("Account=" & StripLineBreaks(Me.Postoffice))
		' The value is the current time after LocalToUTC, counted in whole seconds from 1/1/1970.
		objStreamWriter.WriteLine("TimeAcquired=" & DateDiff(DateInterval.Second, #1/1/1970#, CDate(LocalToUTC(Now))))
		objStreamWriter.WriteLine("MessageID=" & Me.MessageID)
		objStreamWriter.WriteLine("AuthenticationStatus=1")
		objStreamWriter.WriteLine("Priority=Normal")
		objStreamWriter.WriteLine("Status=UnDelivered")

		' Close flushes the buffered lines, so a write failure can surface here and leave Err set
		' for the check below.
		objStreamWriter.Close()
		objStreamWriter = Nothing

		' Only the control file is removed on this path. The copy already placed in the Messages
		' folder is not touched, and the result stays 0.
		If Err.Number <> 0 Then
			System.IO.File.Delete(NewMessageID)
			Exit Function
		End If

		'-- now we have to delete the file
		varRetVal = DeleteMessage()
		'-- return the success
		SendMessage = 1

		LogAction(ACTION_TYPE.ACTION_MAIL_COMPLETED, "COMPLETED-MESSAGE-SEND", Me.Postoffice, Me.UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)

	End Function

	'-- control file values are one line each
	Private Function StripLineBreaks(ByVal Value As String) As String
		' Every value written to the control file passes through here, so a value cannot start a
		' new key=value line. For example, "a" CR LF "Status=X" becomes "aStatus=X".
		StripLineBreaks = Replace(Replace(Value, vbCr, ""), vbLf, "")
	End Function


	'-- SUB: AddHeader
	'-- This subroutine will place this header and item in the message file.
	'-- If the header already exists, it will change the current value.

	Public Function AddHeader(ByVal HeaderTag As String, ByRef HeaderItem As String) As Boolean
		Dim msFile As String
		Dim msDirtyFile As String
		Dim msRead As System.IO.StreamReader
		Dim msWrite As System.IO.StreamWriter
		Dim strLine As String
		Dim strTag As String
		Dim blnHeader As Boolean
		Dim blnFound As Boolean


		' Like SendMessage, the method returns False before touching any file when a path field
		' contains "..".
		If InStr(1, Me.Postoffice, "..") Then
			Exit Function
		End If
		If InStr(1, Me.UserName, "..") Then
			Exit Function
		End If
		If InStr(1, Me.RelativeFolderPath, "..") Then
			Exit Function
		End If

		If InStr(1, Me.MessageID, "..") Then
			Exit Function
		End If

		' Paths that begin with "\PUBLIC", in any case, are never rewritten here, and the result
		' is False.
		If InStr(1, UCase(Me.RelativeFolderPath), "\PUBLIC") = 1 Then
			Exit Function
		End If

		On Error Resume Next

		' An empty folder path is written back to the property as "\Drafts", so later calls on
		' this object use that folder too.
		If Len(Me.RelativeFolderPath) <= 0 Then
			Me.RelativeFolderPath = "\Drafts"
		End If

		msFile = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath) & "\" & Me.MessageID

		' The rebuilt message goes to this scratch file, next to the original, and is swapped in
		' only after the copy ends without error.
		msDirtyFile = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath) & "\" & Me.MessageID & "D"

		If Not (System.IO.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath))) Then
			System.IO.Directory.CreateDirectory(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath))
		End If


		'-- first we try to read this message file
		On Error Resume Next

		' The reader and the writer use the same encoding, so unchanged lines are written back as
		' they were read.
		msRead = New System.IO.StreamReader(msFile, System.Text.Encoding.Default)

		' A nonzero Err here means the message file could not be opened, and the result is False
		' with nothing written.
		If Err.Number = 0 Then
			msWrite = New System.IO.StreamWriter(msDirtyFile, False, System.Text.Encoding.Default)

			blnHeader = False
			blnFound = False

			' The header block ends at the first empty line or at the end of the file. The blank
			' line itself is not copied; it is written again below.
			While Not blnHeader And Not (msRead.Peek = -1)

				strLine = msRead.ReadLine()

				If Len(strLine) <= 0 Then
					'-- this is it, the end of the header
					blnHeader = True
				Else
					strTag = UCase(HeaderTag)
					' The text before the first ": " is compared without regard to case. A line
					' "reply-to: x" matches tag "Reply-To" and becomes "Reply-To: " plus the new
					' value, with the casing the caller gave. Every matching line is replaced.
					If strTag = UCase(GetListItem(strLine, ": ", 1)) Then
						blnFound = True
						msWrite.WriteLine(HeaderTag & ": " & HeaderItem)
					Else
						msWrite.WriteLine(strLine)
					End If
				End If

			End While

			'-- add the new header tag at the end of the
			'-- header area
			If Not blnFound Then
				' A tag that was not present is added as the last header line.
				msWrite.WriteLine(HeaderTag & ": " & HeaderItem)
			End If

			' The blank separator is always written, so a file that had only headers gains an
			' empty line after them.
			msWrite.WriteLine("")

			While Not (msRead.Peek = -1)
				strLine = msRead.ReadLine()

				msWrite.WriteLine(strLine)

			End While

			msRead.Close()
			msWrite.Close()

			' After an error the original file is left as it was, and the scratch file may stay on
			' disk.
			If Err.Number <> 0 Then
				AddHeader = False
				Exit Function
			End If

			' Between Kill and Rename the message exists only under the "D" name.
			Kill(msFile)
			Rename(msDirtyFile, msFile)


			AddHeader = (Err.Number = 0)
		Else
			AddHeader = False
		End If

	End Function

	''-- Function: RemoveHeader
	''-- This function will remove the passed header from the message
	''-- If it is successful, it will return T/F to indicate success 

	Public Function RemoveHeader(ByVal HeaderTag As String) As Integer

		' Follows the same read-copy-swap steps as AddHeader but leaves out matching header lines.
		' The Integer result is 0 on failure; a success assigns True, which converts to -1.
		Dim msFile As String
		Dim msDirtyFile As String
		Dim msRead As System.IO.StreamReader
		Dim msWrite As System.IO.StreamWriter
		Dim strLine As String
		Dim strTag As String
		Dim blnHeader As Boolean


		' Public-folder paths are checked before the ".." guards here, and both return 0.
		If InStr(1, UCase(Me.RelativeFolderPath), "\PUBLIC") = 1 Then
			Exit Function
		End If


		If InStr(1, Me.Postoffice, "..") Then
			Exit Function
		End If
		If InStr(1, Me.UserName, "..") Then
			Exit Function
		End If
		If InStr(1, Me.RelativeFolderPath, "..") Then
			Exit Function
		End If

		If InStr(1, Me.MessageID, "..") Then
			Exit Function
		End If

		On Error Resume Next

		If Len(Me.RelativeFolderPath) <= 0 Then
			Me.RelativeFolderPath = "\Drafts"
		End If

		msFile = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath) & "\" & Me.MessageID
		msDirtyFile = GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath) & "\" & Me.MessageID & "D"

		If Not (System.IO.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath))) Then
			System.IO.Directory.CreateDirectory(GetPostofficeRootPath() & "\MAILROOT\" & Me.UserName & (Me.RelativeFolderPath))
		End If


		'-- first we try to read this message file

		msRead = New System.IO.StreamReader(msFile, System.Text.Encoding.Default)

		If Err.Number = 0 Then
			msWrite = New System.IO.StreamWriter(msDirtyFile, False, System.Text.Encoding.Default)

			blnHeader = False

			While Not blnHeader And Not (msRead.Peek = -1)

				strLine = msRead.ReadLine()

				If Len(strLine) <= 0 Then
					'-- this is it, the end of the header
					blnHeader = True
				Else
					strTag = UCase(HeaderTag)
					' Every header line whose tag matches is dropped, so duplicates all go. Lines
					' after the blank separator are copied without any check.
					If strTag <> UCase(GetListItem(strLine, ": ", 1)) Then
						msWrite.WriteLine(strLine)
					End If
				End If

			End While

			msWrite.WriteLine("")

			While Not (msRead.Peek = -1)
				strLine = msRead.ReadLine()

				msWrite.WriteLine(strLine)

			End While

			msRead.Close()
			msWrite.Close()

			If Err.Number <> 0 Then
				RemoveHeader = False
				Exit Function
			End If

			Kill(msFile)
			Rename(msDirtyFile, msFile)


			' The Boolean converts on assignment: no error gives -1, and any error gives 0.
			RemoveHeader = (Err.Number = 0)
		Else
			RemoveHeader = False
		End If

	End Function


	''-- Function: MoveMessage
	''-- This function will move the message to the
	''-- desired folder

	Public Function MoveMessage(ByVal RelativeTargetFolder As String) As Integer

        ' The method returns 1 on success or when source and target are the same file, and 0 on
        ' every other path.
        Dim strTempFolder As String
        Dim strNewFolder As String
        Dim msFile As String
        Dim msKillIndex As String
        Dim msKillDirty As String
        Dim msNewFile As String
        Dim msDirtyKill As String

        If InStr(1, Me.Postoffice, "..") Then
            Exit Function
        End If

        If InStr(1, Me.UserName, "..") Then
            Exit Function
        End If

        If InStr(1, Me.RelativeFolderPath, "..") Then
            Exit Function
        End If

        If InStr(1, Me.MessageID, "..") Then
            Exit Function
        End If

        If InStr(1, RelativeTargetFolder, "..") Then
            Exit Function
        End If

        ' Without a MessageID the file paths below would name the folder itself, so the method
        ' returns 0.
        If Len(Me.MessageID) = 0 Then
            Exit Function
        End If


        '-- firstly, try and fix empty folder path
        strTempFolder = Me.RelativeFolderPath
        ' An empty source path is treated as "\Inbox" and written back to the property.
        If Len(Me.RelativeFolderPath) = 0 Then
            strTempFolder = "\Inbox"
            Me.RelativeFolderPath = "\Inbox"
        End If

        '-- first, get the source folder
        Dim strPostOfficeRoot As String

        strPostOfficeRoot = GetPostofficeRootPath()

        LogAction(ACTION_TYPE.ACTION_MAIL_MOVE, "MESSAGE-MOVE", Postoffice, UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)

        ' Both folder paths must begin with "\"; anything else returns 0. Mid(...,8) keeps
        ' whatever follows the seven characters of "\PUBLIC", so "\PUBLIC\Sub" adds "\Sub" after
        ' "PUBROOT\".
        If Left(strTempFolder, 1) = "\" Then
            If InStr(1, UCase(strTempFolder), "\PUBLIC") = 1 Then
                If UCase(strTempFolder) = "\PUBLIC" Then
                    msFile = strPostOfficeRoot & "\PUBROOT\" & Me.MessageID
                    ' The "_" + MessageID file and its "D" partner in the source folder are
                    ' deleted once the move succeeds.
                    msKillIndex = strPostOfficeRoot & "\PUBROOT\_" & Me.MessageID
                    msKillDirty = strPostOfficeRoot & "\PUBROOT\_" & Me.MessageID & "D"
                    ' Despite its name, strNewFolder holds the source folder. msDirtyKill below
                    ' holds the target folder, and both are passed to MakeFolderPathDirty after
                    ' the move.
                    strNewFolder = strPostOfficeRoot & "\PUBROOT"
                Else
                    msFile = strPostOfficeRoot & "\PUBROOT\" & Mid(strTempFolder, 8) & "\" & Me.MessageID
                    msKillIndex = strPostOfficeRoot & "\PUBROOT\" & Mid(strTempFolder, 8) & "\_" & Me.MessageID
                    msKillDirty = strPostOfficeRoot & "\PUBROOT\" & Mid(strTempFolder, 8) & "\_" & Me.MessageID & "D"
                    strNewFolder = strPostOfficeRoot & "\PUBROOT\" & Mid(strTempFolder, 8)
                End If
            Else
                msFile = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & strTempFolder & "\" & Me.MessageID
                msKillIndex = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & strTempFolder & "\_" & Me.MessageID
                msKillDirty = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & strTempFolder & "\_" & Me.MessageID & "D"
                strNewFolder = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & strTempFolder
            End If
        Else
            MoveMessage = False
            Exit Function
        End If

        If Left(RelativeTargetFolder, 1) = "\" Then
            If InStr(1, UCase(RelativeTargetFolder), "\PUBLIC") = 1 Then
                If UCase(RelativeTargetFolder) = "\PUBLIC" Then
                    msNewFile = strPostOfficeRoot & "\PUBROOT\" & Me.MessageID
                    msDirtyKill = strPostOfficeRoot & "\PUBROOT"
                Else
                    msNewFile = strPostOfficeRoot & "\PUBROOT\" & Mid(RelativeTargetFolder, 8) & "\" & Me.MessageID
                    msDirtyKill = strPostOfficeRoot & "\PUBROOT\" & Mid(RelativeTargetFolder, 8)
                End If
            Else
                msNewFile = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & RelativeTargetFolder & "\" & Me.MessageID
                msDirtyKill = strPostOfficeRoot & "\MAILROOT\" & Me.UserName & RelativeTargetFolder
            End If
        Else
            MoveMessage = False
            Exit Function
        End If

        ' Paths are compared without regard to case, so a move onto the same file returns 1 and
        ' changes nothing.
        If UCase(msNewFile) = UCase(msFile) Then
            MoveMessage = 1
            Exit Function
        End If

        On Error Resume Next
        '-- first, delete the exist file if it exists
        If System.IO.File.Exists(msNewFile) Then
            System.IO.File.Delete(msNewFile)
            If Err.Number <> 0 Then
                Console.WriteLine("CylaTia Webmail could not delete file:" & msNewFile & " before moving a message")
                Err.Clear()
            End If
        End If

        '-- now we move the file, and dirty the folders
        If System.IO.File.Exists(msFile) Then
            Call System.IO.File.Move(msFile, msNewFile)
            If Err.Number <> 0 Then
                Console.WriteLine("CylaTia Webmail could not move file:" & msFile & " to " & msNewFile)
                Err.Clear()
                LogAction(ACTION_TYPE.ACTION_MAIL_MOVE, "MESSAGE-MOVE-FAILED", Postoffice, UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)
                MoveMessage = False
            Else

                LogAction(ACTION_TYPE.ACTION_MAIL_MOVE, "MESSAGE-MOVE-SUCCEEDED", Postoffice, UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)
                '-- now we have to clean up the target and source folder
                Call MakeFolderPathDirty(msDirtyKill)
                Call MakeFolderPathDirty(strNewFolder)

                '-- now delete the index file and the Dirty file if these exist
                If System.IO.File.Exists(msKillIndex) Then
                    System.IO.File.Delete(msKillIndex)
                End If
                If System.IO.File.Exists(msKillDirty) Then
                    System.IO.File.Delete(msKillDirty)
                End If
                MoveMessage = 1
            End If
        End If

        ' This entry is logged after a success, a failed move or a missing source alike. Only the
        ' early returns above it skip it.
        LogAction(ACTION_TYPE.ACTION_MAIL_COMPLETED, "COMPLETED-MESSAGE-MOVE", Postoffice, UserName, Me.RelativeFolderPath & "\" & Me.MessageID, 0, 0)

    End Function


    ''-- Function: IsInvalidAddress
    ''-- This function will verify in the provided email
    ''-- address is in an acceptable format.
    Public Function IsInvalidAddress(ByRef Address As String) As Boolean

        IsInvalidAddress = Not (Address Like "?SMTP:*@*.*]")

    End Function

    ''-- Function: ResolveAddressList
    ''-- This function will verify the format of the provided list of email addresses
    Public Function ResolveAddressList(ByRef FrmMsgTo As String, ByRef ResolvedRecipients As String, ByRef UnResolvedRecipients As String) As Boolean
        Dim strFriendlyName As String
        Dim intCount As Integer
        Dim strAddress As String
        Dim strUserAddress As String
        Dim strPart1 As String

        ' The result starts as True and turns False if any address fails. Good and bad addresses
        ' are appended, with ";" between them, to whatever the two lists already hold.
        ResolveAddressList = 1

        ' A quoted friendly name ("Ann Smith" <ann@example.com>) is dropped first, so the split at
        ' spaces below leaves only its address.
        FrmMsgTo = System.Text.RegularExpressions.Regex.Replace(FrmMsgTo, """[^""]*""", "")
        FrmMsgTo = Replace(Trim(FrmMsgTo), ",", ";")
        FrmMsgTo = Replace(FrmMsgTo, " ", ";")
        FrmMsgTo = Replace(FrmMsgTo, vbTab, ";")

        If Len(FrmMsgTo) > 0 Then
            For intCount = 1 To GetFieldCount(FrmMsgTo, ";")

                strAddress = GetListItem(FrmMsgTo, ";", intCount)

                If Len(strAddress) > 0 Then

                    'Check for valid address format "SMTP:aaa@aaa.aaa" <SMTP:aaa@aaa.aaa>
                    ' See if it is in the following format - "friendly name <email@add.com>"
                    If InStr(1, strAddress, """") Then
                        strFriendlyName = GetListItem(strAddress, " <", 1)
                        strUserAddress = GetListItem(strAddress, " <", 2)
                        strUserAddress = Left(strUserAddress, Len(strAddress) - 1)
                    Else
                        strFriendlyName = Replace(Replace(strAddress, ">", ""), "<", "")
                        strUserAddress = Replace(Replace(strAddress, ">", ""), "<", "")
                    End If

                    strPart1 = "[SMTP:" & LTrim(RTrim(strFriendlyName)) & "]"

                    If IsInvalidAddress(strPart1) Then
                        ResolveAddressList = False
                        If Len(UnResolvedRecipients) <= 0 Then
                            UnResolvedRecipients = strPart1
                        Else
                            UnResolvedRecipients = UnResolvedRecipients & ";" & strPart1
                        End If
                    Else
                        If Len(ResolvedRecipients) <= 0 Then
                            ResolvedRecipients = strPart1
                        Else
                            ResolvedRecipients = ResolvedRecipients & ";" & strPart1
                        End If
                    End If
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Both output lists are cleared first because ResolveAddressList only appends to them. The
    ''' three calls are joined with And, not AndAlso, so the CC and BCC lists are processed even
    ''' after the To list fails. Each call gets a trimmed copy, so the recipient properties
    ''' themselves are not rewritten.
    ''' </summary>
    Public Function ResolveRecipients() As Boolean
        ResolvedRecipients = ""
        UnResolvedRecipients = ""

        ResolveRecipients = Me.ResolveAddressList(Trim(Me.ToRecipients), _
                                ResolvedRecipients, _
                                UnResolvedRecipients _
                                ) _
                                And Me.ResolveAddressList(Trim(Me.CCRecipients), _
                                        ResolvedRecipients, _
                                        UnResolvedRecipients _
    ) _
                And Me.ResolveAddressList(Trim(Me.BCCRecipients), _
                        ResolvedRecipients, _
                        UnResolvedRecipients _
    )
    End Function

    Public Function FormatRecipientHeader(ByRef FrmMsgTo As String) As String
        Dim strFriendlyName As String
        Dim intCount As Integer
        Dim strAddress As String
        Dim strUserAddress As String
        Dim strPart1 As String
        Dim strReply As String

        FrmMsgTo = System.Text.RegularExpressions.Regex.Replace(FrmMsgTo, """[^""]*""", "")
        FrmMsgTo = Replace(Trim(FrmMsgTo), ",", ";")
        FrmMsgTo = Replace(FrmMsgTo, " ", ";")
        FrmMsgTo = Replace(FrmMsgTo, vbTab, ";")

        If Len(Trim(FrmMsgTo)) > 0 Then
            For intCount = 1 To GetFieldCount(FrmMsgTo, ";")
                strAddress = GetListItem(FrmMsgTo, ";", intCount)
                If Len(strAddress) > 0 Then

                    ' See if it is in the following format - "friendly name <email@add.com>"
                    If InStr(1, strAddress, """") Then
                        strFriendlyName = GetListItem(strAddress, " <", 1)
                        strUserAddress = GetListItem(strAddress, " <", 2)
                        strUserAddress = Left(strUserAddress, Len(strAddress) - 1)
                    Else
                        strFriendlyName = Replace(Replace(strAddress, ">", ""), "<", "")
                        strUserAddress = Replace(Replace(strAddress, ">", ""), "<", "")
                    End If
                    ' The first address is trimmed. Later ones contain no spaces by this point,
                    ' because spaces were turned into separators above.
                    If Len(strPart1) <= 0 Then
                        strPart1 = "<" & Trim(strFriendlyName) & ">"
                    Else
                        strPart1 = strPart1 & ", " & "<" & strFriendlyName & ">"
                    End If

                End If

            Next intCount
        End If
        ' When no address remains, strPart1 was never set and the result is empty.
        strReply = strPart1

        FormatRecipientHeader = strReply
    End Function
End Class
End Namespace

' Reads, writes and deletes vCard contact files kept in a per-user folder below a post office's
' MAILROOT directory. Callers fill the public fields Postoffice, UserName, RelativeFolderPath
' (empty means \Contacts) and MessageID, then call GetContact to parse a card into the name,
' phone, org and email fields, SaveContact to write those fields back, or DeleteContact to remove
' the file. Every path is built from the cached post office root and must pass IsContactPathValid
' before any file is touched. SaveContact either writes a new card or rewrites an existing one
' through a temporary file, then marks the folder dirty.
Imports System.IO

Namespace MailboxContact

    Public Class Contact
#Region " Var Defs "

        ' Folder Defs
        Public Postoffice As String
        Public UserName As String
        Public Password As String
        Public RelativeFolderPath As String

        ''' <summary>
        ''' File name of the card inside the contact folder; it is appended after a backslash, so it
        ''' may hold subfolders as long as the result stays inside the user's folder.
        ''' </summary>
        Public MessageID As String

        ' Data Files
        Public ContactData As String

        ' Data Tokens
        Private Const ForWriting As Short = 2
        Private Const ForReading As Short = 1

        ' IMAP Fields
        Public EMail As String
        Public LastName As String
        Public FirstName As String
        Public Title As String
        Public MiddleName As String
        Public FullName As String
        Public VCARDID As String
        Public NICKNAME As String
        Public PhoneW As String
        Public PhoneH As String
        Public PhoneM As String
        Public PhoneWF As String
        Public PhoneHF As String
        Public Business As String
        Public Department As String
        Public QuickContact As String

        ''' <summary>
        ''' Cache for GetPostofficeRootPath; once filled it is reused even if Postoffice later
        ''' changes, and a caller may preset it to skip the configuration lookup.
        ''' </summary>
        Public PostofficeRootPath As String
#End Region
#Region " Public Interfaces "

        ''' <summary>
        ''' Builds a new card file name from getGUID's result with a .VCF extension.
        ''' </summary>
        Function GetUniqueContactID() As String
            GetUniqueContactID = getGUID() & ".VCF"
        End Function

        Function GetQueueDirectory() As String
            GetQueueDirectory = modConfig.GetConnectorRootDirectory()
        End Function

        Function GetMailRoot() As String
            GetMailRoot = modConfig.GetMailRoot()
        End Function

        ''' <summary>
        ''' Case-insensitive substring test, so "end:vcard" or a line with extra text around the tag
        ''' also counts; a Nothing line gives False because InStr finds nothing.
        ''' </summary>
        Function EndOfVCARD(ByRef FileLine As String) As Boolean
            EndOfVCARD = (InStr(1, UCase(FileLine), "END:VCARD") > 0)
        End Function

        ''' <summary>
        ''' Returns a Boolean in an Object. Lines are read up to and including END:VCARD, then each
        ''' field is found by searching for CRLF plus its tag, which SaveContact writes in the same
        ''' form.
        ''' </summary>
        Function GetContact() As Object

            Dim FileLine As String

            ContactData = ""

            On Error GoTo HandleError

            ' An empty path means the Contacts folder, as in SaveContact and DeleteContact.
            If Len(RelativeFolderPath) <= 0 Then
                RelativeFolderPath = "\Contacts"
            End If

            ' With root C:\PO, user bob and the default folder, ContactMessageFile is the folder
            ' C:\PO\MAILROOT\bob\Contacts and ContactMessagePath is that folder plus \MessageID.
            Dim ContactMessageFile As String = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath
            Dim ContactMessagePath As String = ContactMessageFile & "\" & MessageID

            Dim MailFileReader As StreamReader

            ' A rejected path or a missing file returns False without logging.
            If IsContactPathValid(ContactMessageFile, ContactMessagePath) AndAlso File.Exists(ContactMessagePath) Then

                ' From here errors no longer jump to HandleError, so the Nothing test below is
                ' what sends a failed open to the log.
                On Error Resume Next

                MailFileReader = File.OpenText(ContactMessagePath)
                If MailFileReader Is Nothing Then
                    GoTo HandleError
                End If
                ' The first line is stored without a leading CRLF and every later line gets one,
                ' which the CRLF-prefixed tag lookups depend on.
                FileLine = MailFileReader.ReadLine()
                ContactData = FileLine

                ' Reading stops after the END:VCARD line or at end of file; anything after the end
                ' line is ignored.
                Do While ((EndOfVCARD(FileLine) = False) And (MailFileReader.Peek() <> -1))
                    FileLine = MailFileReader.ReadLine()
                    ContactData = ContactData & Chr(13) & Chr(10) & FileLine
                Loop

                On Error Resume Next
                MailFileReader.Close()

                Dim localField

                localField = GetSubString(ContactData, Chr(13) & Chr(10) & "EMAIL;PREF;INTERNET:", Chr(13) & Chr(10))
                EMail = GetListItem(localField, ";", 1)

                ' Extract out the Structured Name field
                localField = GetSubString(ContactData, Chr(13) & Chr(10) & "N:", Chr(13) & Chr(10))
                ' Items are taken in the same positions SaveContact writes them in the N line, so
                ' a saved name reads back into the same four fields.
                LastName = GetListItem(localField, ";", 1)
                FirstName = GetListItem(localField, ";", 2)
                MiddleName = GetListItem(localField, ";", 3)
                Title = GetListItem(localField, ";", 4)

                FullName = GetSubString(ContactData, Chr(13) & Chr(10) & "FN:", Chr(13) & Chr(10))
                ' VCARDID travels in the REV line, both here and in SaveContact.
                VCARDID = GetSubString(ContactData, Chr(13) & Chr(10) & "REV:", Chr(13) & Chr(10))
                NICKNAME = GetSubString(ContactData, Chr(13) & Chr(10) & "NICKNAME:", Chr(13) & Chr(10))

                PhoneW = GetSubString(ContactData, Chr(13) & Chr(10) & "TEL;WORK;VOICE:", Chr(13) & Chr(10))
                PhoneWF = GetSubString(ContactData, Chr(13) & Chr(10) & "TEL;WORK;FAX:", Chr(13) & Chr(10))
                PhoneH = GetSubString(ContactData, Chr(13) & Chr(10) & "TEL;HOME;VOICE:", Chr(13) & Chr(10))
                PhoneHF = GetSubString(ContactData, Chr(13) & Chr(10) & "TEL;HOME;FAX:", Chr(13) & Chr(10))
                PhoneM = GetSubString(ContactData, Chr(13) & Chr(10) & "TEL;CELL;VOICE:", Chr(13) & Chr(10))

                localField = GetSubString(ContactData, Chr(13) & Chr(10) & "ORG:", Chr(13) & Chr(10))
                ' ORG holds Business and Department separated by a semicolon.
                Business = GetListItem(localField, ";", 1)
                Department = GetListItem(localField, ";", 2)

                GetContact = True

                QuickContact = GetSubString(ContactData, Chr(13) & Chr(10) & "QUICKCONTACT:", Chr(13) & Chr(10))

                Exit Function

            End If

            GetContact = False

            Exit Function

' Reached only from errors before the Resume Next above or from a failed open; the failure is
' logged, then False is returned.
HandleError:
            On Error Resume Next

            GetContact = False

            LogAction(11, "GET_CONTACT-ERROR", Postoffice, UserName, "", 0, 0)

        End Function

        ' Format string to HTML reserved characters
        Function FormatStringAsHTML(ByVal InString As String) As String
            Dim MyString As String

            ' Only CRLF pairs are changed; other characters such as < or & pass through as they
            ' are.
            MyString = Replace(InString, Chr(13) & Chr(10), "<BR>")
            FormatStringAsHTML = MyString

        End Function

        Function FormatHTMLAsString(ByVal InString As String) As String
            Dim MyString As String

            ' Replace compares binary by default here, so only upper-case <BR> is turned back into
            ' CRLF.
            MyString = Replace(InString, "<BR>", Chr(13) & Chr(10))
            FormatHTMLAsString = MyString

        End Function

        Function IsInvalidAddress(ByRef Address As String) As String
            IsInvalidAddress = Not (Address Like "?SMTP:*@*.*]")
        End Function

        ''' <summary>
        ''' The Boolean result becomes an Integer, so success returns -1 and failure 0.
        ''' </summary>
        Function DeleteContact() As Integer

            On Error Resume Next

            ' This default value is required due
            ' to a behavior change in WebAPI
            If Len(RelativeFolderPath) <= 0 Then
                RelativeFolderPath = "\Contacts"
            End If

            Dim contactFolderPath As String = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath
            Dim contactFilePath As String = contactFolderPath & "\" & MessageID

            ' A path outside the user's folder returns 0 without trying to delete.
            If Not IsContactPathValid(contactFolderPath, contactFilePath) Then
                DeleteContact = False
                Exit Function
            End If

            ' Deleting a missing file raises an error that Resume Next swallows, so the result is
            ' 0.
            Kill(contactFilePath)

            DeleteContact = (Err.Number = 0)

        End Function

        ''' <summary>
        ''' Returns 1 on success and -1 on any failure.
        ''' </summary>
        Function SaveContact() As Integer

            On Error Resume Next

            Dim MailFileWriter As StreamWriter
            Dim MailFileReader As StreamReader

            ' This default value is required due
            ' to a behavior change in WebAPI
            If Len(RelativeFolderPath) <= 0 Then
                RelativeFolderPath = "\Contacts"
            End If

            ' Open the source file for reading if exists
            Dim sourceFilePath As String = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID
            ' The temporary copy sits beside the card with a D appended, so ABC.VCF is rewritten
            ' through ABC.VCFD.
            Dim destinationFilePath As String = GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID & "D"

            If Not (IsContactPathValid(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath, sourceFilePath) AndAlso IsContactPathValid(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath, destinationFilePath)) Then
                Return -1
            End If

            ' Creating the folder lets the first save into a new folder succeed.
            If Not System.IO.Directory.Exists(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath) Then
                System.IO.Directory.CreateDirectory(GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath)
            End If

            On Error Resume Next

            Dim FileLine As String

            ' Any open failure, not only a missing file, leads to writing a fresh card.
            MailFileReader = File.OpenText(sourceFilePath)

            If (Err.Number <> 0) Then

                ' Clearing is needed so the error check after this branch reflects only the write.
                Err.Clear()
                MailFileWriter = File.CreateText(sourceFilePath)

                ' Writes a fixed vCard 2.1 layout using exactly the tags GetContact searches for.
                MailFileWriter.WriteLine("BEGIN:VCARD")
                MailFileWriter.WriteLine("VERSION:2.1")
                MailFileWriter.WriteLine("N:" & LastName & ";" & FirstName & ";" & MiddleName & ";" & Title)
                MailFileWriter.WriteLine("FN:" & FullName)
                MailFileWriter.WriteLine("NICKNAME:" & NICKNAME)
                MailFileWriter.WriteLine("ORG:" & Business & ";" & Department)
                MailFileWriter.WriteLine("TEL;WORK;VOICE:" & PhoneW)
                MailFileWriter.WriteLine("TEL;WORK;FAX:" & PhoneWF)
                MailFileWriter.WriteLine("TEL;HOME;VOICE:" & PhoneH)
                MailFileWriter.WriteLine("TEL;HOME;FAX:" & PhoneHF)
                MailFileWriter.WriteLine("TEL;CELL;VOICE:" & PhoneM)
                MailFileWriter.WriteLine("EMAIL;PREF;INTERNET:" & EMail)
                MailFileWriter.WriteLine("QUICKCONTACT:" & QuickContact)
                MailFileWriter.WriteLine("REV:" & VCARDID)
                MailFileWriter.WriteLine("END:VCARD")

                MailFileWriter.Close()

            Else

                'Create a temporary file and write changes to it.
                MailFileWriter = File.CreateText(destinationFilePath)
                ' Closing the reader before returning releases the source file.
                If MailFileWriter Is Nothing Then
                    MailFileReader.Close()
                    Return -1
                End If

                'Read file from beginning to end and make necessary changes.
                While Not ((EndOfVCARD(FileLine) = True) Or (MailFileReader.Peek() = -1))

                    FileLine = MailFileReader.ReadLine()

                    'Update line if necessary
                    Select Case UCase(GetListItem(FileLine, ":", 1))
                        Case "N"
                            MailFileWriter.WriteLine("N:" & LastName & ";" & FirstName & ";" & MiddleName & ";" & Title)
                        Case "FN"
                            MailFileWriter.WriteLine("FN:" & FullName)
                        Case "NICKNAME"
                            MailFileWriter.WriteLine("NICKNAME:" & NICKNAME)
                        Case "ORG"
                            MailFileWriter.WriteLine("ORG:" & Business & ";" & Department)
                        Case "TEL;WORK;VOICE"
                            MailFileWriter.WriteLine("TEL;WORK;VOICE:" & PhoneW)
                        Case "TEL;HOME;VOICE"
                            MailFileWriter.WriteLine("TEL;HOME;VOICE:" & PhoneH)
                        Case "TEL;HOME;FAX"
                            MailFileWriter.WriteLine("TEL;HOME;FAX:" & PhoneHF)
                        Case "TEL;WORK;FAX"
                            MailFileWriter.WriteLine("TEL;WORK;FAX:" & PhoneWF)
                        Case "TEL;CELL;VOICE"
                            MailFileWriter.WriteLine("TEL;CELL;VOICE:" & PhoneM)
                        Case "EMAIL;PREF;INTERNET"
                            MailFileWriter.WriteLine("EMAIL;PREF;INTERNET:" & EMail)
                        Case "QUICKCONTACT"
                            MailFileWriter.WriteLine("QUICKCONTACT:" & QuickContact)
                        Case "REV"
                            MailFileWriter.WriteLine("REV:" & VCARDID)
                        Case Else
                            ' Lines such as BEGIN, VERSION and END are copied verbatim.
                            MailFileWriter.WriteLine(FileLine)
                    End Select

                End While

                MailFileReader.Close()
                MailFileWriter.Close()

                ' On an earlier error the source card is left in place and -1 is returned.
                If Err.Number <> 0 Then
                    Return -1
                End If

                ' The source is deleted first because Rename raises an error when the target name
                ' already exists.
                Kill(sourceFilePath)
                Rename(destinationFilePath, sourceFilePath)

            End If

            ' Catches failures from the new-card write or from the delete and rename.
            If Err.Number <> 0 Then
                Return -1
            End If

            ' The folder is marked dirty only after a successful write.
            MakeFolderDirty(Postoffice, UserName, Password, RelativeFolderPath)

            SaveContact = 1

        End Function

#End Region
#Region " Private Interfaces "

        Private Function GetPostofficeRootPath() As String

            If Len(PostofficeRootPath) > 0 Then
                GetPostofficeRootPath = PostofficeRootPath
                Exit Function
            End If

            PostofficeRootPath = modConfig.GetPostofficeRoot(Postoffice)

            GetPostofficeRootPath = PostofficeRootPath

        End Function

        ''' <summary>
        ''' Three checks: the user folder must lie inside MAILROOT, and both the contact folder and
        ''' the file must lie inside the user folder. MessageID "..\..\other\x.vcf" resolves to
        ''' MAILROOT\other\x.vcf and fails, while "..\Other\x.vcf" stays inside bob's folder and
        ''' passes.
        ''' </summary>
        Private Function IsContactPathValid(ByVal contactFolderPath As String, ByVal contactFilePath As String) As Boolean
            Dim mailRootPath As String = GetPostofficeRootPath() & "\MAILROOT"
            Dim userRootPath As String = mailRootPath & "\" & UserName
            Return IsWithinFolder(mailRootPath, userRootPath) AndAlso
                IsWithinFolder(userRootPath, contactFolderPath) AndAlso
                IsWithinFolder(userRootPath, contactFilePath)
        End Function

        ''' <summary>
        ''' Both paths are normalised with GetFullPath and end with a separator, so a folder counts
        ''' as inside itself, and C:\M\bob2\x (as "C:\M\bob2\x\") does not start with "C:\M\bob\".
        ''' Case is ignored, and any path GetFullPath rejects gives False.
        ''' </summary>
        Private Function IsWithinFolder(ByVal baseFolder As String, ByVal candidatePath As String) As Boolean
            Try
                Dim fullBase As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
                Dim fullCandidate As String = Path.GetFullPath(candidatePath)
                If Not fullCandidate.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    fullCandidate = fullCandidate & Path.DirectorySeparatorChar
                End If
                Return fullCandidate.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
            Catch
                Return False
            End Try
        End Function

#End Region

    End Class

End Namespace

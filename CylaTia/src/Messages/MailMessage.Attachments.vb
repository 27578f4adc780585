Imports System.Data
Imports System.IO

Namespace Messages
Partial Public Class MailMessage

    ''' <summary>
    ''' The message file: in the mailbox folder, or under PUBROOT for a "\PUBLIC" folder.
    ''' </summary>
    Private Function GetMessageFilePath() As String
        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            Return GetPostofficeRootPath() & "\PUBROOT" & Mid(RelativeFolderPath, 8) & "\" & MessageID
        End If
        Return GetPostofficeRootPath() & "\MAILROOT\" & UserName & RelativeFolderPath & "\" & MessageID
    End Function

    Private Function IsSafeMessagePath() As Boolean
        IsSafeMessagePath = InStr(Postoffice & "|" & UserName & "|" & RelativeFolderPath & "|" & MessageID, "..") = 0
    End Function

    ''' <summary>
    ''' A row for each part of the message that has a file name or a Content-ID (an attached
    ''' message is named after its subject): ContentType, ContentID, ContentDepositionFileName and
    ''' ContentCount, which counts the parts of the same name (1 for the first), as GetContent's
    ''' sequence number does.
    ''' </summary>
    Public Function GetAttachments() As DataSet
        Dim oTable As New DataTable("Attachments")
        Dim oCount As New Collections.Generic.Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        Dim sLines() As String
        Dim sStack As String = ""
        Dim sHeaders As String
        Dim sType As String
        Dim sName As String
        Dim sID As String
        Dim i As Integer = 0
        Dim j As Integer

        oTable.Columns.Add("ContentType", GetType(String))
        oTable.Columns.Add("ContentID", GetType(String))
        oTable.Columns.Add("ContentDepositionFileName", GetType(String))
        oTable.Columns.Add("ContentCount", GetType(Integer))
        GetAttachments = New DataSet
        GetAttachments.Tables.Add(oTable)
        If Not IsSafeMessagePath() OrElse Not File.Exists(GetMessageFilePath()) Then Exit Function

        sLines = File.ReadAllLines(GetMessageFilePath(), System.Text.Encoding.Default)
        While i <= UBound(sLines)
            ' The header block of the message, then of each part after a boundary line.
            sHeaders = ""
            While i <= UBound(sLines) AndAlso Len(sLines(i)) > 0
                sHeaders &= sLines(i) & vbCrLf
                i += 1
            End While
            AddBoundaryToStack(GetAttributeFromHeader(sHeaders, "content-type:", "boundary"), sStack)
            sType = LCase(Trim(Split(GetHeaderFromBlock(sHeaders, "content-type:") & ";", ";")(0)))
            sName = GetAttributeFromHeader(sHeaders, "content-disposition:", "filename")
            If Len(sName) = 0 Then sName = GetAttributeFromHeader(sHeaders, "content-type:", "name")
            sID = Trim(Replace(Replace(GetHeaderFromBlock(sHeaders, "content-id:"), "<", ""), ">", ""))
            If Len(sName) = 0 And sType = "message/rfc822" Then
                For j = i + 1 To UBound(sLines)
                    If Len(sLines(j)) = 0 Then Exit For
                    If LCase(Left(sLines(j), 8)) = "subject:" Then sName = ValidateSubjectAsFilename(Trim(Mid(sLines(j), 9)) & ".eml")
                Next
            End If
            If (Len(sName) > 0 Or Len(sID) > 0) And Left(sType, 10) <> "multipart/" Then
                sName = DecodeMIMEHeader(sName)
                oCount(sName) = If(oCount.ContainsKey(sName), oCount(sName) + 1, 1)
                oTable.Rows.Add(sType, sID, sName, oCount(sName))
            End If
            ' On to the line after the next boundary that opens a part.
            Do
                i += 1
            Loop Until i > UBound(sLines) OrElse (BoundaryExistsInStack(sLines(i), sStack) AndAlso Right(RTrim(sLines(i)), 2) <> "--")
            i += 1
        End While
    End Function

    ''' <summary>
    ''' Adds the uploaded file FilePath\FileName to the stored multipart message as a base64
    ''' attachment named AttachmentName, then deletes the uploaded file. 1 on success.
    ''' </summary>
    Public Function Compose_AddAttachment(ByVal ContentType As String, ByVal FilePath As String, ByVal FileName As String, _
                                          ByVal AttachmentName As String, ByVal Description As String) As Integer
        Dim sText As String
        Dim sBoundary As String
        Dim lEnd As Integer

        If Not IsSafeMessagePath() Then Exit Function
        LogAction(12, "START", Postoffice, UserName, "Compose_AddAttachment::" & RelativeFolderPath & "\" & MessageID, 0, 0)
        sText = File.ReadAllText(GetMessageFilePath(), System.Text.Encoding.Default)
        sBoundary = GetAttributeFromHeader(sText, "content-type:", "boundary")
        lEnd = InStrRev(sText, "--" & sBoundary & "--")
        If Len(sBoundary) = 0 Or lEnd = 0 Then Exit Function

        sText = Left(sText, lEnd - 1) & "--" & sBoundary & vbCrLf & _
            "Content-Type: " & ContentType & "; name=""" & AttachmentName & """" & vbCrLf & _
            "Content-Transfer-Encoding: base64" & vbCrLf & _
            "Content-Description: " & Description & vbCrLf & _
            "Content-Disposition: attachment; filename=""" & AttachmentName & """" & vbCrLf & vbCrLf & _
            Convert.ToBase64String(File.ReadAllBytes(FilePath & "\" & FileName), Base64FormattingOptions.InsertLineBreaks) & vbCrLf & vbCrLf & _
            Mid(sText, lEnd)
        File.WriteAllText(GetMessageFilePath(), sText, System.Text.Encoding.Default)
        File.Delete(FilePath & "\" & FileName)
        MakeFolderDirty(Postoffice, UserName, "", RelativeFolderPath)
        Compose_AddAttachment = 1
    End Function

End Class
End Namespace

Imports System.IO
Imports System.Xml

Namespace MailboxContact

' This class handles the management of contacts
<System.Runtime.InteropServices.ProgIdAttribute("Contacts_NET.Contacts")> _
Public Class Contacts
    ''' <summary>
    ''' Callers set these three fields before calling ListContacts or ImportContacts. ListContacts
    ''' returns Nothing when any of them contains "..".
    ''' </summary>
    Public Postoffice As String
    Public UserName As String
    Public Password As String
    ''' <summary>
    ''' When this field is empty, ListContacts and GetCurrentFolder set it to "\Inbox". A value that
    ''' begins with "\PUBLIC" makes GetCurrentFolder resolve under PUBROOT instead of the user's
    ''' MAILROOT folder.
    ''' </summary>
    Public RelativeFolderPath As String
    Public SortOrder As String
    ''' <summary>
    ''' This is the zero-based index of the first contact that the non-index path of ListContacts
    ''' copies into its table. A negative value is clamped to 0 there.
    ''' </summary>
    Public TopRecord As Integer
    ''' <summary>
    ''' ListContacts resets this to 10 when it is zero, negative or above 300.
    ''' </summary>
    Public RecordsPerPage As Integer
    ''' <summary>
    ''' ListContacts sets this to 0 on entry. The non-index path then sets it to the total number of
    ''' contacts found, regardless of TopRecord. The index path leaves it at 0.
    ''' </summary>
    Public NumRecords As Integer
    ''' <summary>
    ''' IndexContacts passes this path, through CString, to ScanContacts.
    ''' </summary>
    Public ParentFolderPath As String
    ''' <summary>
    ''' This is a cache filled by GetPostofficeRootPath. A non-empty value set by the caller is used
    ''' as is, and no lookup is made.
    ''' </summary>
    Public PostofficeRootPath As String
    ''' <summary>
    ''' ListContacts fills this from IndexFilesEnabled(). XMLOrderBy reads it, so calling XMLOrderBy
    ''' before ListContacts always produces the CONTACTS/CONTACT stylesheet, because the field still
    ''' holds its default of 0.
    ''' </summary>
    Private UseIndexFiles As Integer
    Const ForWriting As Short = 2
    Const ForReading As Short = 1
    ''' <summary>
    ''' When cast to XmlNodeType, the value 1 is XmlNodeType.Element, so CreateNode builds element
    ''' nodes.
    ''' </summary>
    Const NODE_ELEMENT As Short = 1

    ' This method is responsible for ensuring that the contact details can be displayed in a browser
    Private Function EncodeJSSafeString(ByRef InString As String) As String
        Dim RetString As String
        ' Every apostrophe becomes the numeric character reference &#39;, so O'Brien becomes
        ' O&#39;Brien. GetAddressesDS turns it back into an apostrophe.
        RetString = Replace(InString, "'", "&#39;")
        EncodeJSSafeString = RetString
    End Function

    ''' <summary>
    ''' This replaces special characters with ";name;" tokens before text is placed in the temporary
    ''' DOM. UnEncodeXMLString undoes it when ListContacts reads the values back.
    ''' </summary>
    Private Function EncodeXMLString(ByRef InString As String) As String
        Dim RetString As String
        Dim CisString As String
        CisString = Replace(InString, ":", ";colon;")
        CisString = Replace(InString, "&", ";amp;")
        CisString = Replace(CisString, "@", ";at;")
        CisString = Replace(CisString, "<", ";lt;")
        CisString = Replace(CisString, ">", ";gt;")

        RetString = CisString
        EncodeXMLString = RetString
    End Function

    ''' <summary>
    ''' This turns the tokens back into characters, so "A;amp;B ;lt;x;gt;" becomes "A&amp;B
    ''' &lt;x&gt;". Text that literally contains a token is converted too, so "x;at;y" becomes
    ''' "x@y".
    ''' </summary>
    Private Function UnEncodeXMLString(ByRef InString As String) As String
        Dim RetString As String
        RetString = Replace(InString, ";colon;", ":")
        RetString = Replace(InString, ";amp;", "&")
        RetString = Replace(RetString, ";at;", "@")
        RetString = Replace(RetString, ";lt;", "<")
        RetString = Replace(RetString, ";gt;", ">")

        UnEncodeXMLString = RetString
    End Function

    ''' <summary>
    ''' This defines the same 14 string columns, with the same names, as the table that ListContacts
    ''' builds. An index file that yields no tables therefore still gives a view with the expected
    ''' columns.
    ''' </summary>
    Private Sub AddColumnsMessagesTable(ByRef oTable As DataTable)
        oTable.Columns.Add("MessageID", GetType(String))
        oTable.Columns.Add("Email", GetType(String))
        oTable.Columns.Add("LastName", GetType(String))
        oTable.Columns.Add("FirstName", GetType(String))
        oTable.Columns.Add("Title", GetType(String))
        oTable.Columns.Add("MiddleName", GetType(String))
        oTable.Columns.Add("FullName", GetType(String))
        oTable.Columns.Add("VCardID", GetType(String))
        oTable.Columns.Add("Nickname", GetType(String))
        oTable.Columns.Add("PhoneW", GetType(String))
        oTable.Columns.Add("PhoneH", GetType(String))
        oTable.Columns.Add("PhoneM", GetType(String))
        oTable.Columns.Add("Business", GetType(String))
        oTable.Columns.Add("Department", GetType(String))
    End Sub

    ''' <summary>
    ''' This returns a stylesheet in the old WD-xsl namespace that sorts contacts by OrderString.
    ''' Both branches emit the same CONTACTS/CONTACT shape with 14 children. Because OrderString is
    ''' passed ByRef, the empty-string default and the index renames also change the caller's
    ''' variable.
    ''' </summary>
    Public Function XMLOrderBy(ByRef OrderString As String) As String
        Dim RetString As String

        If Len(OrderString) <= 0 Then
            OrderString = "+ RECEIVED"
        End If

        ' In index mode the sort keys are renamed to the element names used in the index file, so
        ' "+ FULLNAME" becomes "+ FN".
        If UseIndexFiles = 1 Then
            OrderString = Replace(OrderString, "FULLNAME", "FN")
            OrderString = Replace(OrderString, "EMAIL", "EMAIL_PREF_INTERNET")
            ' Index records are ELEMENT nodes under BASEELEMENT. Their ID attribute supplies both
            ' MESSAGEID and VCARDID.
            RetString = "<?xml version='1.0'?>" + _
            "<xsl:stylesheet xmlns:xsl='http://www.w3.org/TR/WD-xsl'>" + _
            "   <xsl:template match='/'>" + _
            "       <CONTACTS>" + _
            "          <xsl:for-each order-by='" + OrderString + "' select='BASEELEMENT/ELEMENT'>" + _
            "           <CONTACT>" + _
            "               <MESSAGEID><xsl:value-of select='@ID'/></MESSAGEID>" + _
            "               <EMAIL><xsl:value-of select='EMAIL_PREF_INTERNET'/></EMAIL>" + _
            "               <LASTNAME><xsl:value-of select='LASTNAME'/></LASTNAME>" + _
            "               <FIRSTNAME><xsl:value-of select='FIRSTNAME'/></FIRSTNAME>" + _
            "               <TITLE><xsl:value-of select='TITLE'/></TITLE>" + _
            "               <MIDDLENAME><xsl:value-of select='MIDDLENAME'/></MIDDLENAME>" + _
            "               <FULLNAME><xsl:value-of select='FN'/></FULLNAME>" + _
            "               <VCARDID><xsl:value-of select='@ID'/></VCARDID>" + _
            "               <NICKNAME><xsl:value-of select='NICKNAME'/></NICKNAME>" + _
            "               <PHONEW><xsl:value-of select='TEL_WORK_VOICE'/></PHONEW>" + _
            "               <PHONEH><xsl:value-of select='TEL_HOME_VOICE'/></PHONEH>" + _
            "               <PHONEM><xsl:value-of select='TEL_CELL_VOICE'/></PHONEM>" + _
            "               <BUSINESS><xsl:value-of select='ORG'/></BUSINESS>" + _
            "               <DEPARTMENT><xsl:value-of select='DEPARTMENT'/></DEPARTMENT>" + _
            "           </CONTACT>" + _
            "           </xsl:for-each>" + _
            "       </CONTACTS>" + _
            "   </xsl:template>" + _
            "</xsl:stylesheet>"

        Else
            ' This branch matches the document that ListContacts builds in memory, where element
            ' names map one to one onto the output.
            RetString = "<?xml version='1.0'?>" + _
            "<xsl:stylesheet xmlns:xsl='http://www.w3.org/TR/WD-xsl'>" + _
            "   <xsl:template match='/'>" + _
            "       <CONTACTS>" + _
            "          <xsl:for-each order-by='" + OrderString + "' select='CONTACTS/CONTACT'>" + _
            "           <CONTACT>" + _
            "               <MESSAGEID><xsl:value-of select='MESSAGEID'/></MESSAGEID>" + _
            "               <EMAIL><xsl:value-of select='EMAIL'/></EMAIL>" + _
            "               <LASTNAME><xsl:value-of select='LASTNAME'/></LASTNAME>" + _
            "               <FIRSTNAME><xsl:value-of select='FIRSTNAME'/></FIRSTNAME>" + _
            "               <TITLE><xsl:value-of select='TITLE'/></TITLE>" + _
            "               <MIDDLENAME><xsl:value-of select='MIDDLENAME'/></MIDDLENAME>" + _
            "               <FULLNAME><xsl:value-of select='FULLNAME'/></FULLNAME>" + _
            "               <VCARDID><xsl:value-of select='VCARDID'/></VCARDID>" + _
            "               <NICKNAME><xsl:value-of select='NICKNAME'/></NICKNAME>" + _
            "               <PHONEW><xsl:value-of select='PHONEW'/></PHONEW>" + _
            "               <PHONEH><xsl:value-of select='PHONEH'/></PHONEH>" + _
            "               <PHONEM><xsl:value-of select='PHONEM'/></PHONEM>" + _
            "               <BUSINESS><xsl:value-of select='BUSINESS'/></BUSINESS>" + _
            "               <DEPARTMENT><xsl:value-of select='DEPARTMENT'/></DEPARTMENT>" + _
            "           </CONTACT>" + _
            "           </xsl:for-each>" + _
            "       </CONTACTS>" + _
            "   </xsl:template>" + _
            "</xsl:stylesheet>"
        End If

        XMLOrderBy = RetString

    End Function

    ''' <summary>
    ''' This left-pads with zeros to MaxLen. For "42" and 5, Space(3) is added in front and every
    ''' space becomes "0", giving "00042". A string already MaxLen long or longer is returned
    ''' unchanged, not truncated.
    ''' </summary>
    Public Function ZeroPrefixString(ByVal InString As String, ByVal MaxLen As Integer) As String
        Dim DiffLen As Integer
        DiffLen = MaxLen - Len(InString)
        If DiffLen > 0 Then
            ' The Replace covers the whole string, so spaces already inside InString also become
            ' zeros. For example, "4 2" with 5 gives "00402".
            ZeroPrefixString = Replace(Space$(DiffLen) + InString, " ", "0")
        Else
            ZeroPrefixString = InString
        End If
    End Function


    ''' <summary>
    ''' Errors are suppressed, so a missing child (SelectSingleNode returning Nothing) yields an
    ''' empty result instead of an exception. ListContacts relies on this for contacts that lack an
    ''' element.
    ''' </summary>
    Public Function GetXMLNodeText(ByRef XMLNode As XmlElement) As String
        On Error Resume Next
        GetXMLNodeText = XMLNode.InnerText
    End Function

    ''' <summary>
    ''' This renames columns that ReadXml inferred from the index file to the names ListContacts
    ''' uses. Matching is on the upper-cased name, so "tel_work_voice" becomes "PhoneW". Columns not
    ''' listed, such as LASTNAME, keep their index names and are found by DataTable's
    ''' case-insensitive name lookup.
    ''' </summary>
    Public Function dvSetColumnNames(ByRef oDVC As DataColumnCollection) As Long
        Dim iCounter As Integer
        Dim oColInfo As DataColumn
        Dim sColName As String
        For iCounter = 0 To oDVC.Count - 1
            sColName = UCase(oDVC(iCounter).ColumnName)
            ' "ID" is the column inferred from the ID attribute of each index ELEMENT.
            If sColName = "ID" Then
                oDVC(iCounter).ColumnName = "MessageID"
            ElseIf sColName = "EMAIL_PREF_INTERNET" Then
                oDVC(iCounter).ColumnName = "Email"
            ElseIf sColName = "FN" Then
                oDVC(iCounter).ColumnName = "FullName"
            ElseIf sColName = "NICKNAME" Then
                oDVC(iCounter).ColumnName = "Nickname"
            ElseIf sColName = "TEL_CELL_VOICE" Then
                oDVC(iCounter).ColumnName = "PhoneM"
            ElseIf sColName = "TEL_HOME_VOICE" Then
                oDVC(iCounter).ColumnName = "PhoneH"
            ElseIf sColName = "TEL_WORK_VOICE" Then
                oDVC(iCounter).ColumnName = "PhoneW"
            End If
        Next
    End Function

    ' Procedure       : LoadDVFromIndex
    ' Description     : Loads the messages from Index folder into a dataview
    Private Function LoadDVFromIndex(ByRef oDV As DataView, ByVal sFolderPath As String, ByRef oMEAOSP As WMFolders)


        ' Every error below is suppressed, and execution continues with the next statement.
        On Error Resume Next
        Dim lErr As Integer

        Dim oDS As DataSet
        Dim oDR As DataRow
        Dim oDTable As DataTable
        Dim sTmpData As String
        Dim sColumn As String

        'If the folder hasn't changed since it was last cached, then no need
        'to reindex
        If FolderIsDirty(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPath) Then
            ' The path must be set on the WMFolders object before IndexContactsFolder rebuilds the
            ' index. The folder is marked clean only afterwards, so the next call skips the
            ' rebuild.
            oMEAOSP.ParentFolderPath = sFolderPath
            lErr = oMEAOSP.IndexContactsFolder(False)
            oMEAOSP = Nothing
            MarkFolderAsClean(Me.Postoffice, Me.UserName, "", Me.RelativeFolderPath)
        End If

        oDS = New DataSet()

        ' If _index.xml is missing, oDV is set to Nothing and the function exits without a return
        ' value, so ListContacts returns Nothing. The two log entries tell a missing folder apart
        ' from a missing index file.
        If Not System.IO.File.Exists(sFolderPath + "\_index.xml") Then
            If Not System.IO.Directory.Exists(sFolderPath) Then
                oDV = Nothing
                LogAction(2, "CONTACTS-LIST-LOAD", Me.Postoffice, Me.UserName, "Folder doesn't exist", 0, 0)
            Else
                oDV = Nothing
                LogAction(2, "CONTACTS-LIST-LOAD_INDEX", Me.Postoffice, Me.UserName, "Index file (XML) doesn't exist", 0, 0)
            End If
            Exit Function
        End If

        ' InferSchema builds tables from the element structure. Only the first table is used
        ' below.
        oDS.ReadXml(sFolderPath + "\_index.xml", XmlReadMode.InferSchema)

        ' An index that yields no tables still produces an empty view with the standard columns.
        If oDS.Tables.Count < 1 Then
            oDTable = New DataTable("Contacts")
            Call AddColumnsMessagesTable(oDTable)
            oDV = New DataView(oDTable)
        Else
            ' Columns are renamed before the view is built, so the "Email" lookup in the loop
            ' below finds the renamed column.
            Call dvSetColumnNames(oDS.Tables(0).Columns)
            oDV = New DataView(oDS.Tables(0))
        End If

        On Error Resume Next

        ' The rows edited here belong to the same table that oDV wraps, so the apostrophe encoding
        ' is visible through the returned view.
        For Each oDR In oDS.Tables(0).Rows
            'encoding of e-mail addresses was not done for the index process
            ' so it has to be done here for the ListContacts() [old method]
            If Not oDR.Item("Email") Is DBNull.Value Then
                oDR.Item("Email") = EncodeJSSafeString(oDR.Item("Email"))
            End If
        Next

        ' The view is returned both ByRef through oDV and as the function value.
        LoadDVFromIndex = oDV

    End Function

    ''' <summary>
    ''' This builds an absolute folder path. For example, "Contacts" with UserName "bob" gives root
    ''' + "\MAILROOT\bob\Contacts". "\Public" gives root + "\PUBROOT". "\Public\Shared" gives root +
    ''' "\PUBROOT\Shared", because Mid from position 9 skips the eight characters of "\PUBLIC\".
    ''' </summary>
    Public Function GetCurrentFolder() As String
        Dim sFolderPath As String

        sFolderPath = RelativeFolderPath

        If Len(RelativeFolderPath) <= 0 Then
            sFolderPath = "\Inbox"
            RelativeFolderPath = "\Inbox"
        End If

        ' A leading forward slash is accepted and kept as is. Only a path with no leading
        ' separator gets a backslash added.
        If Left(sFolderPath, 1) <> "\" And Left(sFolderPath, 1) <> "/" Then
            sFolderPath = "\" + sFolderPath
        End If

        ' The public test looks at RelativeFolderPath, not the prefixed copy. It is
        ' case-insensitive and requires the leading backslash.
        If InStr(1, UCase(RelativeFolderPath), "\PUBLIC") = 1 Then
            If UCase(RelativeFolderPath) = "\PUBLIC" Then
                sFolderPath = GetPostofficeRootPath() + "\PUBROOT"
            Else
                sFolderPath = GetPostofficeRootPath() + "\PUBROOT\" + Mid(sFolderPath, 9)
            End If
        Else
            sFolderPath = GetPostofficeRootPath() + "\MAILROOT\" + UserName + sFolderPath
        End If

        GetCurrentFolder = sFolderPath

    End Function

    Public Function ListContacts() As DataView
        ' This method returns a rowset containing the contacts found in the folder.

        ' If for some reason we get an error, then just return a NOTHING rowset

        Dim FO As FileInfo
        Dim FOs As FileInfo()
        Dim RS As DataRow
        Dim oDirInfo As DirectoryInfo
        Dim DT1 As DataTable
        Dim sFolderPath As String
        Dim i As Integer
        Dim Contact_Items As XmlNodeList
        Dim DOMDoc As XmlDocument
        Dim iCount As Integer
        Dim oMEContact As Contact
        Dim oDV As DataView

        ' Any ".." in the post office, user name or folder ends the call, and the result is
        ' Nothing.
        If InStr(1, Me.Postoffice, "..") <> 0 Then
            Exit Function
        End If
        If InStr(1, Me.UserName, "..") <> 0 Then
            Exit Function
        End If
        If InStr(1, Me.RelativeFolderPath, "..") <> 0 Then
            Exit Function
        End If

        ' One Contact object is reused for every file. Its properties are overwritten on each pass
        ' of the loop below.
        oMEContact = New Contact()

        'MailRoot is fixed, must be calculated
        sFolderPath = RelativeFolderPath

        'No folder specified
        If Len(RelativeFolderPath) <= 0 Then
            sFolderPath = "\Inbox"
            RelativeFolderPath = "\Inbox"
        End If

        NumRecords = 0

        ' From here on, errors do not throw. Each step checks Err.Number and jumps to one of the
        ' labels at the end.
        On Error Resume Next
        ' Create a new XML DOM object.
        DOMDoc = New XmlDocument()
        If Err.Number = 0 Then
            Dim oCollectionInfo As WMFolders

            oCollectionInfo = New WMFolders

            DT1 = New DataTable("Contacts")

            'This should be moved to a Relative based folder to prevent directory transversal attacks
            If Left(sFolderPath, 1) <> "\" Then
                Exit Function
            End If

            ' This path is used only by the non-index branch. The index branch recomputes the
            ' folder with GetCurrentFolder, which also handles "\PUBLIC".
            sFolderPath = GetPostofficeRootPath() + "\MAILROOT\" + Me.UserName + sFolderPath

            'IndexFiles Enabled only if appropriate configSetting is
            'is present
            UseIndexFiles = IndexFilesEnabled()
            On Error Resume Next
            If UseIndexFiles = 1 Then

                Dim sColFolder As String
                sColFolder = GetCurrentFolder()
                ' oDV is still Nothing here. LoadDVFromIndex fills it ByRef and returns it.
                ' TopRecord and RecordsPerPage are not applied in this branch.
                ListContacts = LoadDVFromIndex(oDV, sColFolder, oCollectionInfo)
                Exit Function

            Else 'Fall back to the old way
                ' GetFiles lists only the top level of the folder. A missing folder leaves Err
                ' set, and that leads to FatalError.
                oDirInfo = New DirectoryInfo(sFolderPath)
                FOs = oDirInfo.GetFiles

                If Err.Number = 0 Then
                    If FOs.Length > 0 Then
                        Dim oNewNode As XmlElement
                        Dim oBaseNode As XmlElement
                        Dim sXML As String

                        'This has to have a root element
                        sXML = "<?xml version='1.0'?><CONTACTS></CONTACTS>"
                        ' The document needs a root element so that "/CONTACTS" can be selected as
                        ' the parent for every CONTACT node.
                        DOMDoc.LoadXml(sXML)

                        If Err.Number <> 0 Then
                            GoTo XMLLoadError
                        End If

                        oBaseNode = DOMDoc.SelectSingleNode("/CONTACTS")

                        'Assume ~25 bytes record size - 5k/message
                        i = GetMaxMessageListLength()

                        For Each FO In FOs
                            ' Because the name is upper-cased before the Like test, "a.vcf" and
                            ' "A.Vcf" both match. Other files are ignored.
                            If FO.Name.ToUpper Like "*.VCF" Then

                                'Create an element
                                iCount = iCount + 1
                                oMEContact.Postoffice = Me.Postoffice
                                oMEContact.RelativeFolderPath = Me.RelativeFolderPath
                                oMEContact.UserName = Me.UserName
                                ' The file name is the MessageID. GetContact uses the four
                                ' properties set here to load that card.
                                oMEContact.MessageID = FO.Name

                                oMEContact.GetContact()

                                oNewNode = DOMDoc.CreateNode(CType(NODE_ELEMENT, XmlNodeType), "CONTACT", "")
                                Me.AddElement(DOMDoc, oNewNode, "MESSAGEID", oMEContact.MessageID)
                                ' MESSAGEID, EMAIL and VCARDID are stored without token encoding,
                                ' while the remaining text fields pass through EncodeXMLString.
                                Me.AddElement(DOMDoc, oNewNode, "EMAIL", oMEContact.EMail)
                                Me.AddElement(DOMDoc, oNewNode, "LASTNAME", EncodeXMLString(oMEContact.LastName))
                                Me.AddElement(DOMDoc, oNewNode, "FIRSTNAME", EncodeXMLString(oMEContact.FirstName))
                                Me.AddElement(DOMDoc, oNewNode, "TITLE", EncodeXMLString(oMEContact.Title))
                                Me.AddElement(DOMDoc, oNewNode, "MIDDLENAME", EncodeXMLString(oMEContact.MiddleName))
                                Me.AddElement(DOMDoc, oNewNode, "FULLNAME", EncodeXMLString(oMEContact.FullName))
                                Me.AddElement(DOMDoc, oNewNode, "VCARDID", oMEContact.VCARDID)
                                Me.AddElement(DOMDoc, oNewNode, "NICKNAME", EncodeXMLString(oMEContact.NICKNAME))
                                Me.AddElement(DOMDoc, oNewNode, "PHONEW", EncodeXMLString(oMEContact.PhoneW))
                                Me.AddElement(DOMDoc, oNewNode, "PHONEH", EncodeXMLString(oMEContact.PhoneH))
                                Me.AddElement(DOMDoc, oNewNode, "PHONEM", EncodeXMLString(oMEContact.PhoneM))
                                Me.AddElement(DOMDoc, oNewNode, "BUSINESS", EncodeXMLString(oMEContact.Business))
                                Me.AddElement(DOMDoc, oNewNode, "DEPARTMENT", EncodeXMLString(oMEContact.Department))

                                oBaseNode.AppendChild(oNewNode)
                            End If
                        Next
                    End If 'if there are any files

                    ' The node list is taken whether or not any files were found. With no vCards
                    ' it is empty, and an empty table is returned.
                    Contact_Items = DOMDoc.SelectNodes("/CONTACTS/CONTACT")

                    ' These are the same columns, in the same order, as AddColumnsMessagesTable.
                    DT1.Columns.Add("MessageID", GetType(String))
                    DT1.Columns.Add("Email", GetType(String))
                    DT1.Columns.Add("LastName", GetType(String))
                    DT1.Columns.Add("FirstName", GetType(String))
                    DT1.Columns.Add("Title", GetType(String))
                    DT1.Columns.Add("MiddleName", GetType(String))
                    DT1.Columns.Add("FullName", GetType(String))
                    DT1.Columns.Add("VCardID", GetType(String))
                    DT1.Columns.Add("Nickname", GetType(String))
                    DT1.Columns.Add("PhoneW", GetType(String))
                    DT1.Columns.Add("PhoneH", GetType(String))
                    DT1.Columns.Add("PhoneM", GetType(String))
                    DT1.Columns.Add("Business", GetType(String))
                    DT1.Columns.Add("Department", GetType(String))

                    If Contact_Items.Count > 0 Then
                        Dim oElement As XmlElement
                        Dim sTmp As String, sTmp2 As String

                        If TopRecord < 0 Then TopRecord = 0
                        If RecordsPerPage <= 0 Or RecordsPerPage > 300 Then
                            RecordsPerPage = 10
                        End If

                        ' NumRecords holds the total before TopRecord skips any rows, so a pager
                        ' can compute page counts.
                        NumRecords = Contact_Items.Count

                        ' With 25 contacts and TopRecord 20, rows 20 to 24 are added (five rows).
                        ' A TopRecord at or past the count adds none.
                        For i = TopRecord To Contact_Items.Count - 1
                            ' Create a row for each member node
                            RS = DT1.NewRow()

                            ' Apostrophes are encoded in MessageID and Email, and Email is also
                            ' token-decoded. The other text fields are only token-decoded, and
                            ' VCardID is copied raw.
                            RS.Item("MessageID") = EncodeJSSafeString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("MESSAGEID")))
                            RS.Item("Email") = UnEncodeXMLString(EncodeJSSafeString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("EMAIL"))))
                            RS.Item("LastName") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("LASTNAME")))
                            RS.Item("FirstName") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("FIRSTNAME")))
                            RS.Item("MiddleName") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("MIDDLENAME")))
                            RS.Item("Title") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("TITLE")))
                            RS.Item("FullName") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("FULLNAME")))
                            RS.Item("VCardID") = GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("VCARDID"))
                            RS.Item("Nickname") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("NICKNAME")))
                            RS.Item("PhoneW") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("PHONEW")))
                            RS.Item("PhoneH") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("PHONEH")))
                            RS.Item("PhoneM") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("PHONEM")))
                            RS.Item("Business") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("BUSINESS")))
                            RS.Item("Department") = UnEncodeXMLString(GetXMLNodeText(Contact_Items.Item(i).SelectSingleNode("DEPARTMENT")))
                            DT1.Rows.Add(RS)
                        Next
                    End If
                Else
                    ' This is reached when GetFiles failed, for example when the folder does not
                    ' exist.
                    GoTo FatalError
                End If
            End If 'if UseIndexFiles

            ' Rows keep file enumeration order. No sort is applied here.
            ListContacts = New DataView(DT1)

            DOMDoc = Nothing
            Contact_Items = Nothing
            Exit Function
        Else
            GoTo DOMCreateError
        End If

' None of these labels assigns a return value, so any path that ends here returns Nothing.
DOMCreateError:
        System.Console.WriteLine("CylaTia - ListContacts(): DOMDocument object creation error(" & Err.Number & "): " + Err.Description)
        LogAction(11, "LIST_CONTACTS-DOM_CREATION_ERROR", Me.Postoffice, Me.UserName, "", 0, 0)
        ' Err is cleared so that later Err.Number checks start from zero.
        Err.Number = 0
        On Error Resume Next

XMLLoadError:
        System.Console.WriteLine("CylaTia - ListContacts(): XML load error(" & Err.Number & "): " + Err.Description)
        LogAction(11, "LIST_CONTACTS-XML_LOAD_ERROR", Me.Postoffice, Me.UserName, "", 0, 0)
        Err.Number = 0
        On Error Resume Next

FatalError:
        'Error condition
        System.Console.WriteLine("CylaTia - ListContacts(): Error(" & Err.Number & "): " + Err.Description)
        LogAction(11, "LIST_CONTACTS-ERROR", Me.Postoffice, Me.UserName, "", 0, 0)
        Err.Number = 0
        On Error Resume Next
        Exit Function
    End Function


    ''' <summary>
    ''' If oContactsDV is Nothing, the function returns Nothing before any DataSet is built.
    ''' </summary>
    Public Function GetAddressesDS(ByRef oContactsDV As DataView) As DataSet
        'This method just returns a DataSet with a single Table called 
        ' Addresses with 2 columns, Display and Value
        ' The addresses table contains all of the available email addresses in the Contacts folder.

        Dim DT1 As DataTable
        Dim DS1 As DataSet
        Dim RS As DataRow
        Dim DRV As DataRow
        Dim sEmail As String


        'Create a new table called "Addresses"
        DT1 = New DataTable("Addresses")
        ' Create two columns, Display and Value
        DT1.Columns.Add("Display", GetType(String))
        DT1.Columns.Add("Value", GetType(String))

        If IsNothing(oContactsDV) Then
            Exit Function
        End If

        On Error Resume Next

        ' This iterates the underlying table, not the view, so any sort or filter on oContactsDV
        ' is ignored. Rows with a null Email are skipped.
        For Each DRV In oContactsDV.Table.Rows
            ' Create a row for each member node, and set the
            ' appropriate values
            RS = DT1.NewRow

            If Not DRV.Item("Email") Is DBNull.Value Then
                sEmail = DRV.Item("Email")
                If InStr(sEmail, "&#39;") <> 0 Then
                    sEmail = Replace(sEmail, "&#39;", "'")
                End If

                ' Display Null/Empty values without the formatting
                If DRV.Item("FullName") Is DBNull.Value Then
                    RS.Item("Display") = sEmail
                    RS.Item("Value") = sEmail
                    DT1.Rows.Add(RS)
                ElseIf Len(CStr(DRV.Item("FullName"))) <= 0 Then
                    RS.Item("Display") = sEmail
                    RS.Item("Value") = sEmail
                    DT1.Rows.Add(RS)
                Else
                    RS.Item("Display") = DRV.Item("FullName")
                    RS.Item("Value") = sEmail
                    DT1.Rows.Add(RS)
                End If
            End If
        Next


        ' Set up a DataSet object and add the new "Address" table to it.
        DS1 = New DataSet()
        DS1.Tables.Add(DT1)

        Return DS1

    End Function

    ' Procedure       : GetMailRoot 
    ' Description     : Returns the path to the mailroot folder
    Public Function GetMailRoot() As String

        ' The lookup is delegated to the module-level configuration.
        Return modConfig.GetMailRoot()

    End Function


    ''' <summary>
    ''' This imports a comma-separated file whose first line holds headings. Each heading is mapped
    ''' to its 1-based column. Every later line becomes a new Contact saved with SaveContact. The
    ''' function returns 1 on success and 0 on any error.
    ''' </summary>
    Public Function ImportContacts(ByVal AttachmentContentType As String, ByVal FilePath As String, ByVal FileName As String, ByVal MIMEFileName As String, ByVal MIMEFileTitle As String) As Integer
        Dim oFile As StreamReader
        Dim sRow As String
        Dim sName As String
        Dim sFullName As String
        Dim lCount As Integer
        Dim lRV As Integer
        Dim sEmail As String
        Dim lFullName As Integer
        Dim lEMailFld As Short
        Dim lEMailAddressFld As Integer
        Dim sEMailFld As String
        Dim lLastName As Short
        Dim sLastName As String
        Dim lFirstName As Short
        Dim sFirstName As String
        Dim sMiddleName As String
        Dim lMiddleName As Short
        Dim sBusinessPhone As String
        Dim lBusinessPhone As Short
        Dim sHomePhone As String
        Dim lHomePhone As Short
        Dim sMobilePhone As String
        Dim lMobilePhone As Short
        Dim sHomeFax As String
        Dim lHomeFax As Short
        Dim sBusinessFax As String
        Dim lBusinessFax As Short
        Dim sCompany As String
        Dim lCompany As Short
        Dim sDepartment As String
        Dim lDepartment As Short
        Dim lTitle As Short
        Dim sTitle As String

        Dim oMEContact As Contact
        Dim sRowItem As String
        Dim iCounter As Integer

        ' Any runtime error jumps to HandleError, which returns 0. Rows already saved stay saved.
        On Error GoTo HandleError

        ' FilePath and FileName are joined with no separator, so FilePath must end in one. The
        ' joined path must resolve to a location inside FilePath, so a FileName such as "..\x.csv"
        ' is rejected.
        If Not IsPathInFolder(FilePath, FilePath + FileName) Then
            GoTo HandleError
        End If

        oFile = File.OpenText(FilePath + FileName)

        'Assume that the first line contains the headings
        sRow = oFile.ReadLine

        lCount = 1
        ' sName is seeded so the loop runs at least once. The loop stops at the first empty
        ' heading, so any headings after a blank one are not mapped.
        sName = "fill"
        Do While Len(sName) > 0
            sName = GetRow([sRow], ",", lCount)
            ' Headings are compared upper-cased and must match exactly. For "Name,E-mail,Company",
            ' lFullName=1, lEMailFld=2 and lCompany=3. Duplicate headings keep the last position,
            ' and unmatched fields stay 0.
            Select Case sName.ToUpper
                Case "E-MAIL"
                    lEMailFld = lCount
                Case Is = "E-MAIL ADDRESS"
                    lEMailAddressFld = lCount
                Case "LAST NAME"
                    lLastName = lCount
                Case "FIRST NAME"
                    lFirstName = lCount
                Case "TITLE"
                    lTitle = lCount
                Case "NAME"
                    lFullName = lCount
                Case "MIDDLE NAME"
                    lMiddleName = lCount
                Case "BUSINESS PHONE"
                    lBusinessPhone = lCount
                Case "HOME PHONE"
                    lHomePhone = lCount
                Case "MOBILE PHONE"
                    lMobilePhone = lCount
                Case "BUSINESS FAX"
                    lBusinessFax = lCount
                Case "HOME FAX"
                    lHomeFax = lCount
                Case "COMPANY"
                    lCompany = lCount
                Case "DEPARTMENT"
                    lDepartment = lCount
            End Select
            lCount = lCount + 1
        Loop

        ' Peek returns -1 at the end of the stream, so every remaining line, including blank ones,
        ' becomes a contact.
        Do While Not oFile.Peek = -1
            sRow = oFile.ReadLine

            oMEContact = New Contact

            With oMEContact
                .Postoffice = Me.Postoffice
                .UserName = Me.UserName
                ' Each imported contact gets a new ID from GetUniqueContactID. RelativeFolderPath
                ' is not set here, unlike in ListContacts.
                .MessageID = .GetUniqueContactID
                sEmail = GetRow(sRow, ",", lEMailFld)
                sEMailFld = GetRow(sRow, ",", lEMailAddressFld)
                ' A non-empty "E-mail Address" column takes priority over "E-mail".
                If Len(sEMailFld) > 0 Then
                    .EMail = sEMailFld
                Else
                    .EMail = sEmail
                End If
                .LastName = GetRow(sRow, ",", lLastName)
                .FirstName = GetRow(sRow, ",", lFirstName)
                .Title = GetRow(sRow, ",", lTitle)
                sFullName = GetRow(sRow, ",", lFullName)
                ' Without a "Name" column, FullName is built from the other columns. First "Ann"
                ' and last "Lee" give "Ann Lee", only "Lee" gives "Lee", and only "Ann" gives
                ' "Ann".
                If Len(sFullName) = 0 Then
                    .FullName = .FirstName
                    If Len(.LastName) > 0 Then
                        If Len(.FullName) > 0 Then
                            .FullName = .FullName + " " + .LastName
                        Else
                            .FullName = .LastName
                        End If
                    End If
                Else
                    .FullName = sFullName
                End If
                .MiddleName = GetRow(sRow, ",", lMiddleName)
                .PhoneW = GetRow(sRow, ",", lBusinessPhone)
                .PhoneH = GetRow(sRow, ",", lHomePhone)
                .PhoneM = GetRow(sRow, ",", lMobilePhone)
                .PhoneHF = GetRow(sRow, ",", lHomeFax)
                .PhoneWF = GetRow(sRow, ",", lBusinessFax)
                .Business = GetRow(sRow, ",", lCompany)
                .Department = GetRow(sRow, ",", lDepartment)
            End With

            oMEContact.SaveContact()
        Loop

        oFile.Close()
        oFile = Nothing

        'Return that Import was successful
        ImportContacts = 1
        Exit Function

HandleError:
        System.Console.WriteLine("Error importing contacts (PO: " + Postoffice + ", MB: " + UserName + "):" + Err.Description + " ")
        ImportContacts = 0
        Err.Number = 0
        LogAction(11, "IMPORT_CONTACTS-ERROR", Me.Postoffice, Me.UserName, "Contacts file: " + FilePath + FileName, 0, 0)
        On Error Resume Next
        Exit Function
    End Function

    Private Function IsPathInFolder(ByVal BaseFolder As String, ByVal TargetPath As String) As Boolean
        Dim sBase As String
        Dim sTarget As String
        If Len(BaseFolder) = 0 Then
            sBase = System.IO.Directory.GetCurrentDirectory()
        ElseIf Right(BaseFolder, 1) = "\" Or Right(BaseFolder, 1) = "/" Then
            sBase = Path.GetFullPath(BaseFolder)
        Else
            sBase = Path.GetDirectoryName(Path.GetFullPath(BaseFolder))
        End If
        If Right(sBase, 1) <> Path.DirectorySeparatorChar.ToString() Then
            sBase = sBase + Path.DirectorySeparatorChar.ToString()
        End If
        sTarget = Path.GetFullPath(TargetPath)
        Return Len(sTarget) > Len(sBase) AndAlso String.Compare(sTarget, 0, sBase, 0, Len(sBase), True) = 0
    End Function

    ''' <summary>
    ''' This returns field ItemNumber (1-based) of ItemList. An ItemNumber of 0, which means the
    ''' heading was not found, returns Nothing.
    ''' </summary>
    Private Function GetRow(ByRef ItemList As String, ByRef Delimiter As String, ByRef ItemNumber As Integer) As String
        Dim TmpString As String
        If ItemNumber = 0 Then
            Exit Function
        End If

        'if it starts with quotes then do a special Get
        If Left(ItemList, 1) = """" Then
            TmpString = GetListItemEx(ItemList, Delimiter, ItemNumber)
        Else
            TmpString = GetListItem(ItemList, Delimiter, ItemNumber)
        End If

        'now this works with strings and those without strings
        'as long as the value doesn't have a comma
        'Lets strip out the quotes
        If Left(TmpString, 1) = """" Then TmpString = Right(TmpString, Len(TmpString) - 1)
        If Right(TmpString, 1) = """" Then TmpString = Left(TmpString, Len(TmpString) - 1)
        GetRow = TmpString

    End Function

    Public Function IndexContacts(ByRef ReScan As Boolean) As Integer
        Dim sQuery As String

        Dim FolderToScan As String
        ' ReScan is passed ByRef and unchanged to ScanContacts, and its result is returned.
        FolderToScan = CString(ParentFolderPath)
        IndexContacts = ScanContacts(FolderToScan, ReScan)


    End Function

    ' Procedure       : AddElement
    ' Description     : Add an Element Node to the XML document
    Public Sub AddElement(ByRef oXMLDOMDoc As XmlDocument, ByRef oMessageRoot As XmlElement, ByVal ElementName As String, ByVal ElementValue As String)
        ' Errors are ignored, so a failure leaves the parent without this child and does not stop
        ' the caller.
        On Error Resume Next

        Dim oNewElement As XmlElement

        oNewElement = oXMLDOMDoc.CreateNode(CType(NODE_ELEMENT, XmlNodeType), ElementName, "")
        ' InnerText stores plain text, and XmlDocument escapes markup characters when the document
        ' is serialised.
        oNewElement.InnerText = ElementValue
        oMessageRoot.AppendChild(oNewElement)
        oNewElement = Nothing

    End Sub


    ''' <summary>
    ''' This lazily caches the root. The first call looks it up from Postoffice and stores it in
    ''' PostofficeRootPath. Later calls reuse that value even if Postoffice has changed since.
    ''' </summary>
    Private Function GetPostofficeRootPath() As String

        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = Me.PostofficeRootPath
            Exit Function
        End If

        PostofficeRootPath = GetPostofficeRoot(Me.Postoffice)

        GetPostofficeRootPath = PostofficeRootPath

    End Function


End Class
End Namespace

''' <summary>
''' Manages per-mailbox sharing for a post office: access lists on resources, a user's connections
''' to other people's resources, and the shares a user offers. Every file lives under the post
''' office root in MAILROOT\&lt;mailbox&gt;, namely _Access.XML per resource, _Connections.XML and
''' _Shares.xml. Methods locate these through GetPostofficeRootPath, which caches the root on first
''' use. CurrentUser and CurrentPostoffice must therefore be set before any file-based call. URIs
''' take the form produced by BuildURI, "SF:&lt;postoffice&gt;/&lt;mailbox&gt;/&lt;resource&gt;",
''' and the mailbox and resource segments are split back out to locate access files. Mutating
''' methods load, edit and save the whole XML document, creating an empty root element when the file
''' is missing.
''' </summary>
Public Class Security
    Public CurrentUser As String
    Public CurrentPostoffice As String

    ''' <summary>
    ''' Cache for the post office root path, filled by the first GetPostofficeRootPath call and then
    ''' reused.
    ''' </summary>
    Private PostofficeRootPath As String


    ''' <summary>
    ''' Reads modConfig directly, so the RegistryAccess Wow6432Node redirection does not apply to
    ''' this value.
    ''' </summary>
    Public Function AllowSharing() As Boolean
        AllowSharing = (modConfig.GetRegistryLong("SOFTWARE\cylatia\cylatia", "Collaboration Status") = 1)
    End Function

    ''' <summary>
    ''' Splits on "/", so "SF:PO1/bob/Inbox" gives tokens "SF:PO1", "bob", "Inbox" and returns
    ''' "bob". With fewer than three tokens the function returns Nothing.
    ''' </summary>
    Public Function GetMailboxFromURI(ByVal URI As String) As String
        Dim sTokens() As String
        sTokens = Split(URI, "/")
        If UBound(sTokens) > 1 Then
            GetMailboxFromURI = sTokens(1)
        End If
    End Function

    ''' <summary>
    ''' Returns the third segment ("Inbox" in the BuildURI example); anything after a further "/" is
    ''' ignored.
    ''' </summary>
    Public Function GetResourceFromURI(ByVal URI As String) As String
        Dim sTokens() As String
        sTokens = Split(URI, "/")
        If UBound(sTokens) > 1 Then
            GetResourceFromURI = sTokens(2)
        End If
    End Function

    ''' <summary>
    ''' Looks up the ACL for User in the resource's _Access.XML. Access is granted when the ACL text
    ''' contains RequestedAccess or "F": ACL "RW" passes a "W" request, and "F" passes any request.
    ''' InStr compares case-sensitively, so "r" does not match "R". A missing file, parse error or
    ''' missing entry all yield False.
    ''' </summary>
    Public Function UserHasAccess(ByVal User As String, _
                                  ByVal URI As String, _
                                  Optional ByVal RequestedAccess As String = "R") As Boolean
        Dim sBuffer As String

        ' SetAccess stores user names uppercased, so the lookup key must be uppercased to match.
        sBuffer = UCase(User)
        UserHasAccess = False

        Dim sFileTo As Object
        Dim sResourceFrom, sResourceTo As String

        'Open the correct XML file
        sResourceFrom = GetMailboxFromURI(URI)
        sResourceTo = GetResourceFromURI(URI)

        Dim xmlConnect As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode

        xmlConnect = New Xml.XmlDocument
        ' With no resolver, external DTDs and entities referenced by the file are not fetched.
        xmlConnect.XmlResolver = Nothing
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + sResourceFrom + "\" + sResourceTo + "\_Access.XML"

        ' The path is built from URI segments, so it is normalised and checked before any file is
        ' opened.
        If Not IsUnderMailRoot(CStr(sFileTo)) Then
            UserHasAccess = False
            Exit Function
        End If

        Try
            xmlConnect.Load(sFileTo)

            'Retrieve the ACL
            xmlNode = xmlConnect.SelectSingleNode("//LIST/ITEM[@USER='" + sBuffer + "']/ACL")

            If Not xmlNode Is Nothing Then
                UserHasAccess = InStr(1, xmlNode.InnerText, RequestedAccess) > 0 Or _
                                InStr(1, xmlNode.InnerText, "F") > 0
            Else
                UserHasAccess = False
            End If

        Catch ex As Exception
            UserHasAccess = False
        End Try

    End Function

    ''' <summary>
    ''' Builds the user key as "POSTOFFICE/USER" in upper case; post office "main" and user "bob"
    ''' become "MAIN/BOB".
    ''' </summary>
    Public Function HasAccess(ByVal URI As String, Optional ByVal RequestedAccess As String = "R") As Boolean
        HasAccess = UserHasAccess(UCase(CurrentPostoffice) + "/" + UCase(CurrentUser), URI, RequestedAccess)
    End Function

    ''' <summary>
    ''' Searches the current user's _Connections.XML for a CONNECTION whose URI child equals the URI
    ''' exactly. A missing file, missing node or any exception returns the URI itself, so callers
    ''' always get a displayable string.
    ''' </summary>
    Public Function GetDescriptionFromURI(ByVal URI As String) As String
        Dim sFileTo As Object
        Dim xmlConnect As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode

        xmlConnect = New Xml.XmlDocument
        xmlConnect.XmlResolver = Nothing
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + CurrentUser + "\_Connections.XML"

        Try
            xmlConnect.Load(sFileTo)

            'Retrieve the Description for the URI
            xmlNode = xmlConnect.SelectSingleNode("//CONNECTIONS/CONNECTION[URI='" + URI + "']/DESCRIPTION")
            If Not xmlNode Is Nothing Then
                GetDescriptionFromURI = xmlNode.InnerText
            Else
                'Nothing defined for this URI.  Default to the URI itself
                GetDescriptionFromURI = URI
            End If

        Catch ex As Exception
            'Nothing defined for this URI.  Default to the URI itself
            GetDescriptionFromURI = URI
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 when the user's ITEM element was removed and saved, and 0 otherwise; an empty
    ''' User leaves the default 0. The whole ITEM is deleted, not just its ACL.
    ''' </summary>
    Public Function RemoveAccess(ByVal URI As String, ByVal User As String) As Long
        Dim sResourceFrom As String
        Dim sResourceTo As String
        Dim xmlConnect As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode
        Dim sFileTo As Object
        Dim sBuffer As Object

        If Len(User) > 0 Then
            sBuffer = UCase(User)

            'Open the correct XML file
            sResourceFrom = GetMailboxFromURI(URI)
            sResourceTo = GetResourceFromURI(URI)

            xmlConnect = New Xml.XmlDocument
            xmlConnect.XmlResolver = Nothing
            sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + sResourceFrom + "\" + sResourceTo + "\_Access.XML"

            If Not IsUnderMailRoot(CStr(sFileTo)) Then
                RemoveAccess = 0
                Exit Function
            End If

            Try
                xmlConnect.Load(sFileTo)
            Catch ex As Exception
                RemoveAccess = 0
                Exit Function
            End Try

            Try
                'Retrieve the ACL
                xmlNode = xmlConnect.SelectSingleNode("//LIST/ITEM[@USER='" & sBuffer & "']")

                If xmlNode Is Nothing Then
                    RemoveAccess = 0
                Else
                    'remove
                    xmlConnect.DocumentElement.RemoveChild(xmlNode)
                    ' RemoveChild works only on direct children of the root; an ITEM nested deeper
                    ' makes it throw, and the Catch turns that into 0.
                    xmlConnect.Save(sFileTo)

                    RemoveAccess = -1
                End If

                Exit Function

            Catch ex As Exception

                RemoveAccess = 0

            End Try

        End If
    End Function

    ''' <summary>
    ''' Grants or replaces a user's ACL string. An existing ACL node has its text overwritten;
    ''' otherwise a new ITEM with a USER attribute and an ACL child is appended. Returns True only
    ''' after a successful save, and an empty User leaves False.
    ''' </summary>
    Public Function SetAccess(ByVal URI As String, ByVal User As String, Optional ByVal RequestedAccess As String = "R") As Boolean
        Dim sResourceFrom As String
        Dim sResourceTo As String
        Dim xmlConnect As Xml.XmlDocument
        Dim xmlNode As Xml.XmlNode
        Dim sFileTo As Object
        Dim sBuffer As Object

        Dim xmlACLNode As Xml.XmlNode
        Dim xmlAttr As Xml.XmlAttribute

        If Len(User) > 0 Then

            sBuffer = UCase(User)

            'Open the correct XML file
            sResourceFrom = GetMailboxFromURI(URI)
            sResourceTo = GetResourceFromURI(URI)

            xmlConnect = New Xml.XmlDocument
            xmlConnect.XmlResolver = Nothing
            sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + sResourceFrom + "\" + sResourceTo + "\_Access.XML"

            If Not IsUnderMailRoot(CStr(sFileTo)) Then
                SetAccess = False
                Exit Function
            End If

            Try
                xmlConnect.Load(sFileTo)
            Catch ex As Exception
                SetAccess = False
                ' Starting from an empty LIST lets the first grant on a resource create its
                ' _Access.XML. A successful save later overrides the False set just above.
                xmlConnect.LoadXml("<LIST></LIST>")
            End Try

            Try
                'Retrieve the ACL
                xmlNode = xmlConnect.SelectSingleNode("//LIST/ITEM[@USER='" & sBuffer & "']/ACL")

                If xmlNode Is Nothing Then
                    'Create the new item and ACL node
                    xmlNode = xmlConnect.CreateElement("ITEM")

                    'Add the user attribute
                    xmlAttr = xmlNode.Attributes.Append(xmlConnect.CreateAttribute("USER"))
                    ' Stored uppercased so UserHasAccess and RemoveAccess, which also uppercase,
                    ' find it.
                    xmlAttr.Value = sBuffer
                    xmlAttr = Nothing

                    xmlACLNode = xmlConnect.CreateElement("ACL")
                    xmlACLNode.InnerText = RequestedAccess
                    xmlNode.AppendChild(xmlACLNode)

                    'Add the item to the file
                    xmlConnect.DocumentElement.AppendChild(xmlNode)

                Else
                    'replace the permissions
                    xmlNode.InnerText = RequestedAccess

                End If
                xmlConnect.Save(sFileTo)
                SetAccess = True

            Catch ex As Exception

                SetAccess = False

            End Try

        End If

    End Function

    ''' <summary>
    ''' Once cached, the root is returned whatever Postoffice is passed, so one instance serves one
    ''' post office. An empty result is not cached and is requested again on the next call.
    ''' </summary>
    Public Function GetPostofficeRootPath(ByVal Postoffice As String) As String
        If Len(PostofficeRootPath) > 0 Then
            GetPostofficeRootPath = PostofficeRootPath
        Else
            PostofficeRootPath = modConfig.GetPostofficeRoot(Postoffice)
            GetPostofficeRootPath = PostofficeRootPath
        End If
    End Function

    ''' <summary>
    ''' Normalises both paths with GetFullPath, which resolves ".." segments, so
    ''' "C:\PO\MAILROOT\..\x" becomes "C:\PO\x" and fails the prefix test. Invalid path characters
    ''' raise an exception and yield False.
    ''' </summary>
    Private Function IsUnderMailRoot(ByVal sPath As String) As Boolean
        Dim sBase As String
        Dim sFull As String
        Try
            sBase = IO.Path.GetFullPath(GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\")
            sFull = IO.Path.GetFullPath(sPath)
        Catch ex As Exception
            Return False
        End Try
        ' The base ends with a separator, so a sibling such as "MAILROOTX" does not match. The
        ' comparison ignores case, and the strict length test rejects the MAILROOT folder itself.
        Return sFull.Length > sBase.Length AndAlso String.Compare(sFull, 0, sBase, 0, sBase.Length, True) = 0
    End Function

    '******************************************************************************************************
    '******************************************************************************************************
    '******************************************************************************************************
    '*
    '*   Get the current users connections.
    '*
    '******************************************************************************************************
    '******************************************************************************************************
    '******************************************************************************************************

    Public Function GetConnections(Optional ByVal SortOrder As String = "") As DataView
        ' Returns a view over the first inferred table, the CONNECTION rows, or Nothing if reading
        ' fails or no table is inferred.
        Dim dsResult As DataSet
        dsResult = New DataSet
        Dim sFile As Object

        On Error Resume Next

        sFile = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" _
                + CurrentUser + "\_Connections.XML"

        dsResult.ReadXml(sFile, XmlReadMode.InferTypedSchema)

        ' Under On Error Resume Next, a failure in ReadXml is recorded in Err instead of thrown,
        ' and this check is what turns it into a Nothing result.
        If Err.Number = 0 Then
            If dsResult.Tables.Count > 0 Then
                'Filter
                GetConnections = New DataView(dsResult.Tables(0))

            End If
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' When no CONNECTION matches, RemoveChild receives Nothing and throws, and the Catch reports
    ''' False. The file is rewritten only on an actual removal.
    ''' </summary>
    Public Function RemoveConnection(ByVal URI As String) As Boolean
        Dim xmlConnect As Xml.XmlDocument
        xmlConnect = New Xml.XmlDocument
        xmlConnect.XmlResolver = Nothing
        Dim xmlConnection As Xml.XmlNode

        Dim sFileTo As Object
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + CurrentUser + "\_Connections.XML"

        RemoveConnection = False
        Try
            xmlConnect.Load(sFileTo)

            'Retrieve the connection based upon the URI
            xmlConnection = xmlConnect.SelectSingleNode("//CONNECTIONS/CONNECTION[URI='" + URI + "']")

            xmlConnect.DocumentElement.RemoveChild(xmlConnection)
            xmlConnect.Save(sFileTo)
            RemoveConnection = True
        Catch ex As Exception
            RemoveConnection = False

        End Try
    End Function

    ''' <summary>
    ''' BuildURI("PO1", "bob", "Inbox") gives "SF:PO1/bob/Inbox", the layout GetMailboxFromURI and
    ''' GetResourceFromURI split apart.
    ''' </summary>
    Public Function BuildURI(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Resource As String) As String
        BuildURI = "SF:" + Postoffice + "/" + Mailbox + "/" + Resource
    End Function

    ''' <summary>
    ''' With no Description, the label becomes "bob (Inbox)" for the example URI. Returns True only
    ''' when a new CONNECTION was appended and saved; a duplicate URI returns False without writing.
    ''' </summary>
    Public Function AddConnection(ByVal URI As String, Optional ByVal Description As String = "") As Boolean

        If Description = "" Then
            'Get the resource name
            Description = GetMailboxFromURI(URI) + " (" + GetResourceFromURI(URI) + ")"
        End If

        'add new connection
        Dim xmlConnect As Xml.XmlDocument
        Dim xmlConnection As Xml.XmlNode
        Dim xmlDescribe As Xml.XmlNode
        Dim xmlURI As Xml.XmlNode

        Dim sFileTo As Object

        'Read the connection XML file
        xmlConnect = New Xml.XmlDocument
        xmlConnect.XmlResolver = Nothing
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + CurrentUser + "\_Connections.XML"

        AddConnection = False
        Try
            xmlConnect.Load(sFileTo)
        Catch ex As Exception
            ' A missing or unreadable file starts from an empty CONNECTIONS root, so the first
            ' connection creates the file.
            xmlConnect.LoadXml("<CONNECTIONS></CONNECTIONS>")
        End Try

        'Ensure the URI is not already contained in the file
        Try
            xmlConnection = xmlConnect.SelectSingleNode("//CONNECTIONS/CONNECTION[URI='" + URI + "']")
            If xmlConnection Is Nothing Then

                'Create the new item and description node
                xmlConnection = xmlConnect.CreateElement("CONNECTION")
                xmlDescribe = xmlConnect.CreateElement("DESCRIPTION")
                xmlDescribe.InnerText = Description
                xmlConnection.AppendChild(xmlDescribe)

                xmlURI = xmlConnect.CreateElement("URI")
                xmlURI.InnerText = URI
                xmlConnection.AppendChild(xmlURI)

                'Add the connection to the file
                xmlConnect.DocumentElement.AppendChild(xmlConnection)
                xmlConnect.Save(sFileTo)
                AddConnection = True
            Else
                AddConnection = False
            End If
        Catch ex As Exception
            AddConnection = False
        End Try

    End Function

    ''' <summary>
    ''' Reads the current user's own resource access list into a view of its ITEM rows. A path
    ''' outside MAILROOT, a read error or an empty file all leave the result as Nothing.
    ''' </summary>
    Public Function GetAccess(ByVal Resource As String, Optional ByVal SortOrder As String = "") As DataView
        Dim dsResult As DataSet
        dsResult = New DataSet

        On Error Resume Next

        Dim sFile As Object

        sFile = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" _
                + CurrentUser + "\" + Resource + "\_Access.xml"

        If Not IsUnderMailRoot(CStr(sFile)) Then Exit Function

        dsResult.ReadXml(sFile, XmlReadMode.InferTypedSchema)

        If Err.Number = 0 Then
            If dsResult.Tables.Count > 0 Then
                'Filter
                GetAccess = New DataView(dsResult.Tables(0))

            End If
            Exit Function
        End If
    End Function

    ''' <summary>
    ''' Uses -1 for a new share saved and 0 for an existing share or any error; the Boolean False
    ''' assigned at the start converts to 0. Description defaults to the resource name.
    ''' </summary>
    Public Function AddShare(ByVal Resource As String, Optional ByVal Description As String = "") As Long
        Dim sFileTo As Object
        If Description = "" Then Description = Resource

        'Read the connection XML file
        Dim xmlShare As Xml.XmlDocument
        xmlShare = New Xml.XmlDocument
        xmlShare.XmlResolver = Nothing
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + CurrentUser + "\_Shares.xml"

        AddShare = False
        Try
            xmlShare.Load(sFileTo)
        Catch ex As Exception
            xmlShare.LoadXml("<SHARES></SHARES>")
        End Try

        Dim xmlConnection As Xml.XmlNode
        Dim xmlDescribe As Xml.XmlNode
        Dim xmlResource As Xml.XmlNode

        'Ensure the URI is not already contained in the file
        Try
            xmlConnection = xmlShare.SelectSingleNode("//SHARES/SHARE[RESOURCE='" + Resource + "']")
            If xmlConnection Is Nothing Then

                'Create the new item and description node
                xmlConnection = xmlShare.CreateElement("SHARE")
                xmlDescribe = xmlShare.CreateElement("DESCRIPTION")
                xmlDescribe.InnerText = Description
                xmlConnection.AppendChild(xmlDescribe)

                'Add the resource node
                xmlResource = xmlShare.CreateElement("RESOURCE")
                xmlResource.InnerText = Resource
                xmlConnection.AppendChild(xmlResource)

                'Add the connection to the file
                xmlShare.DocumentElement.AppendChild(xmlConnection)
                xmlShare.Save(sFileTo)
                AddShare = -1
            Else

                'URI already exists
                AddShare = 0

            End If
        Catch ex As Exception
            AddShare = 0
        End Try

    End Function

    ''' <summary>
    ''' Takes the root straight from modConfig rather than the cache, so it can check another post
    ''' office's mailbox. Returns -1 if that mailbox shares Resource, and 0 if it does not or the
    ''' file cannot be read.
    ''' </summary>
    Public Function GetUserShare(ByVal Postoffice As String, ByVal Mailbox As String, ByVal Resource As String) As Long
        Dim sFileTo As Object
        sFileTo = modConfig.GetPostofficeRoot(Postoffice) + "\MAILROOT\" + Mailbox + "\_Shares.xml"

        Dim xmlShare As Xml.XmlDocument
        xmlShare = New Xml.XmlDocument
        xmlShare.XmlResolver = Nothing

        Dim xmlConnection As Xml.XmlNode

        Try
            xmlShare.Load(sFileTo)

            'Retrieve the resource from the share
            xmlConnection = xmlShare.SelectSingleNode("//SHARES/SHARE[RESOURCE='" + Resource + "']")
            If xmlConnection Is Nothing Then
                GetUserShare = 0
            Else
                GetUserShare = -1
            End If

        Catch ex As Exception
            GetUserShare = 0
        End Try

    End Function

    ''' <summary>
    ''' Returns -1 after removing and saving the matching SHARE, and 0 if none matches or any step
    ''' fails.
    ''' </summary>
    Public Function RemoveShare(ByVal Resource As String) As Long
        'Locate and remove the share
        Dim sFileTo As Object
        sFileTo = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" + CurrentUser + "\_Shares.xml"

        Dim xmlShare As Xml.XmlDocument
        xmlShare = New Xml.XmlDocument
        xmlShare.XmlResolver = Nothing

        Dim xmlConnection As Xml.XmlNode

        Try
            xmlShare.Load(sFileTo)

            'Retrieve the resource from the share
            xmlConnection = xmlShare.SelectSingleNode("//SHARES/SHARE[RESOURCE='" + Resource + "']")
            If xmlConnection Is Nothing Then
                RemoveShare = 0
            Else
                'remove
                xmlShare.DocumentElement.RemoveChild(xmlConnection)
                xmlShare.Save(sFileTo)

                RemoveShare = -1
            End If

        Catch ex As Exception
            RemoveShare = 0
        End Try

    End Function

    ''' <summary>
    ''' Same read pattern as GetConnections, over the current user's _Shares.xml, yielding SHARE
    ''' rows or Nothing.
    ''' </summary>
    Public Function GetShares(Optional ByVal SortOrder As String = "") As DataView

        Dim dsResult As DataSet
        Dim sFile As Object
        dsResult = New DataSet
        On Error Resume Next

        sFile = GetPostofficeRootPath(CurrentPostoffice) + "\MAILROOT\" _
                + CurrentUser + "\_Shares.xml"

        dsResult.ReadXml(sFile, XmlReadMode.InferTypedSchema)

        If Err.Number = 0 Then
            If dsResult.Tables.Count > 0 Then

                'Filter
                GetShares = New DataView(dsResult.Tables(0))

            End If
            Exit Function
        End If

    End Function

    ''' <summary>
    ''' Delegates to modOption, and GetSessionKey below creates keys through the same module.
    ''' </summary>
    Public Function ValidSession(ByVal SessionKey As String, ByVal Postoffice As String, ByVal Mailbox As String) As Boolean
        ValidSession = modOption.ValidateSession(SessionKey, Postoffice, Mailbox)
    End Function

    Public Function GetSessionKey(ByVal Postoffice As String, ByVal Mailbox As String) As String
        GetSessionKey = modOption.GenerateSessionKey(Postoffice, Mailbox)
    End Function

End Class

Namespace Enterprise
    Public Class uscListFolders
        Inherits System.Web.UI.UserControl

        Protected WithEvents tblManage As System.Web.UI.WebControls.Table

        Dim gPassword, gPostoffice, gUserName As String
        Public ManageMode As Integer
        Public sFolderType As String
        Dim oLanguageTokens As CylaTia.LanguageTokens
        Protected UscCapImgFolders As NetWebMail.Enterprise.uscCapImgFolders

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim lThisAuthProvider As CylaTia.RegistryAccess
            'Put user code to initialize the page here


            If Len(Session("AUTH_USERNAME")) <= 0 Then
                Dim oWebPath As New CylaTia.WebPath
                Dim sFormsWebPath As String
                sFormsWebPath = oWebPath.GetFormsWebPath(Request)

                If Not IsNothing(sFormsWebPath) Then
                    oWebPath = Nothing
                    Response.Redirect(sFormsWebPath & "Timeout.aspx")
                End If
            End If

            gPostoffice = Session("POSTOFFICE")
            gUserName = Session("AUTH_USERNAME")
            gPassword = Session("AUTH_PASSWORD")

            If ManageMode = 0 Then
                tblManage.Visible = False
            Else

                Dim oOptions As New CylaTia.Options

                Dim iDedicatedMDirMode As Integer
                iDedicatedMDirMode = oOptions.GetOptionValue("PublicFolderAuthoringMode", gPostoffice, gUserName)
                If iDedicatedMDirMode <> 1 Then
                    tblManage.Visible = False
                Else
                    tblManage.Visible = True
                End If
            End If

            lThisAuthProvider = New CylaTia.RegistryAccess
            Dim sTokensPath As String = lThisAuthProvider.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
            oLanguageTokens = New CylaTia.LanguageTokens(sTokensPath)

            If UCase(Type) = "PUBLIC" Then
                UscCapImgFolders.Text = "[ME_TXT-PublicFolders]"
            Else
                UscCapImgFolders.Text = "[ME_TXT-Folders]"
            End If

        End Sub

        Public Property Type() As String
            Get
                Return sFolderType
            End Get
            Set(ByVal Value As String)
                sFolderType = Value
                UscCapImgFolders.ToggleElement = "divFolders_" & sFolderType
            End Set
        End Property

        Public Sub GetFolders()
            If UCase(sFolderType) = "PUBLIC" Then
                ListPublicFolders()
            Else
                ListFolders()
            End If
        End Sub

        Private Function GetFolderDataSet(ByRef DSFolders As DataSet) As Long
            Dim oFolders As CylaTia.MailFolders
            Dim oDataSet As DataSet
            Dim SCacheKey As String
            Dim oFldTS As Object
            Dim iFolderIndexMode As Integer

            oFolders = New CylaTia.MailFolders
            oFolders.UserName = gUserName
            oFolders.Postoffice = gPostoffice
            oFolders.Password = gPassword
            SCacheKey = oFolders.Postoffice & "-" & oFolders.UserName & "-" & "FldTS"

            oDataSet = Cache(SCacheKey)

            oFldTS = 0

            On Error Resume Next
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            iFolderIndexMode = oFolders.GetIndexMode
            If iFolderIndexMode > 0 Then

                oFldTS = Session("ME_FldTS")
                'Folder index is enabled.
                If oFolders.IndexNeedsUpdating(oFldTS) Then

                    'Get index
                    DSFolders = oFolders.GetFolders(gPostoffice, gUserName, gPassword)

                    'Store index in cache
                    Cache(SCacheKey) = DSFolders

                    'Store time stamps in session
                    Session("ME_MsgTS") = oFolders.GetIndexTimeStamp
                Else
                    'Index has not been updated.

                    If oDataSet Is Nothing Then
                        'Get index
                        DSFolders = oFolders.GetFolders(gPostoffice, gUserName, gPassword)

                        'Store index in cache
                        Cache(SCacheKey) = DSFolders

                        'Store time stamps in session
                        Session("ME_FldTS") = oFolders.GetIndexTimeStamp
                    Else
                        'Get the data from the cache
                        DSFolders = oDataSet
                    End If
                End If
            Else
                DSFolders = oFolders.GetFolders(gPostoffice, gUserName, gPassword)
            End If

            Session("POSTOFFICE_ROOT_PATH") = oFolders.PostofficeRootPath
            Return 1

        End Function

        Private Function ListFolders()
            Dim oFolderTable As DataSet
            Dim oFolder As DataRow
            Dim result As Object

            GetFolderDataSet(oFolderTable)

            If oFolderTable.Tables("Folders").Rows.Count = 0 Then
                Response.Write(oLanguageTokens.GetTokenValue("[ME_TXT-NoFolders]"))
                Exit Function
            End If

            If oFolderTable.Tables("Folders").Rows.Count > 0 Then

                Dim asp As New CylaTia.ASPTreeView
                Dim node As CylaTia.ASPNode
                Dim nodes As CylaTia.ASPNodes

                Dim sFolderName, sFolderPath, sParentPath, sFolderParentPath As String

                asp.RunWithinCOM(Request, Response)
                Response.Write("<TABLE class=""ME_FolderListBackground"" WIDTH=""100%"" CELLPADDING=2 CELLSPACING=2>")

                asp.LicenseKey = "XXXX-XXXX-XXXX"
                asp.CSS_Class = "TreeView"

                asp.ImagePath = Session("skin")
                asp.LineStyle = CylaTia.ASPTreeView.ASPCCTreeLineStyle.ASPC_TREE_LINES_DOTTED
                asp.Style = CylaTia.ASPTreeView.ASPCCTreeStyle.TREE_STYLE_MACHINTOSH_PLUS
                asp.PathSeparator = "/"
                asp.ExpandAll = False

                asp.UpLevelClientTree = True
                asp.CancelBrowserChecks = False

                nodes = asp.Nodes

                node = nodes.Add(Nothing, 0, "Root")
                node.Text = "<b>" & oLanguageTokens.GetTokenValue("[ME_TXT-Mailbox]") & " - " & gUserName & "</b>"
                node.Image = "mailbox.gif"
                node.ExpandedImage = "mailbox.gif"

                For Each oFolder In oFolderTable.Tables("Folders").Rows

                    sFolderParentPath = oFolder("FolderParentRelativePath")
                    sFolderName = oFolder("FolderName")

                    Select Case UCase(sFolderParentPath & sFolderName)

                        Case "\" & "CALENDAR", "\" & "CONTACTS", "\" & "PUBLIC"

                        Case Else

                            If Len(sFolderParentPath) = 1 Then
                                sParentPath = "Root"
                            Else
                                sParentPath = Server.HtmlEncode("Root" & Left(EscapeJS(Replace(sFolderParentPath, "\", "/")), Len(sFolderParentPath) + CDbl(GetEscapeCount(sFolderParentPath)) - 1))
                            End If
                            sFolderPath = sFolderParentPath
                            If Len(sFolderParentPath) = 1 Then
                                sFolderPath = Server.HtmlEncode("Root/" & EscapeJS(sFolderName))
                            Else
                                sFolderPath = Server.HtmlEncode("Root" & EscapeJS(Replace(sFolderParentPath, "\", "/")) & EscapeJS(sFolderName))
                            End If

                            nodes = asp.Nodes
                            node = nodes.Add(sParentPath, 4, sFolderPath)

                            If CStr(oFolder("NumUnReadMessages")) = "0" Then
                                node.Text = "<A style='text-decoration:none' TITLE=""" & oFolder("NumMessages") & " " & oLanguageTokens.GetTokenValue("[ME_TXT-Messages]") & """ HREF=""right.aspx?ID=" & Server.UrlEncode(sFolderParentPath & sFolderName) & "&TS=" & Now.ToOADate & """ TARGET=right>" & GetFolderDisplayName(sFolderName) & "</A>"
                            Else
                                node.Text = "<A style='text-decoration:none' TITLE=""" & oFolder("NumMessages") & " " & oLanguageTokens.GetTokenValue("[ME_TXT-Messages]") & """ HREF=""right.aspx?ID=" & Server.UrlEncode(sFolderParentPath & sFolderName) & "&TS=" & Now.ToOADate & """ TARGET=right><B>" & GetFolderDisplayName(sFolderName) & " (" & oFolder("NumUnReadMessages") & ")</B></A>"
                            End If
                            node.Image = GetFolderIcon(sFolderParentPath & sFolderName)
                            node.ExpandedImage = "icon_openfold.gif"
                            If sParentPath = "Root" Then
                                node.EnsureVisible = True
                            Else
                                node.EnsureVisible = False
                            End If

                    End Select

                Next

                asp.Show()

                Response.Write("</TABLE>")
            End If

            Return result

        End Function

        Private Sub ListPublicFolders()
            Dim oFolders As CylaTia.MailFolders
            Dim oFolderTable As DataSet
            Dim oFolder As DataRow

            oFolders = New CylaTia.MailFolders
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            oFolderTable = oFolders.GetFolders(gPostoffice, gUserName, gPassword, "\PUBLIC")

            Session("POSTOFFICE_ROOT_PATH") = oFolders.PostofficeRootPath

            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oFolders.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            Dim asp As New CylaTia.ASPTreeView
            Dim node As CylaTia.ASPNode
            Dim nodes As CylaTia.ASPNodes
            Dim sParentPath As String
            Dim sFolderPath As String
            Dim sFolderName As String
            Dim sFolderParentPath As String

            asp.RunWithinCOM(Request, Response)
            Response.Write("<TABLE WIDTH=""100%"" CELLPADDING=2 CELLSPACING=2>")

            asp.LicenseKey = "XXXX-XXXX-XXXX"
            asp.CSS_Class = "TreeView"
            asp.ImagePath = Session("skin")
            asp.LineStyle = CylaTia.ASPTreeView.ASPCCTreeLineStyle.ASPC_TREE_LINES_DOTTED
            asp.Style = CylaTia.ASPTreeView.ASPCCTreeStyle.TREE_STYLE_MACHINTOSH_PLUS
            asp.PathSeparator = "\"
            asp.ExpandAll = False
            asp.UpLevelClientTree = True
            asp.CancelBrowserChecks = False

            nodes = asp.Nodes

            node = nodes.Add(Nothing, 0, "PublicRoot")
            node.Text = "<A HREF=""right.aspx?ID=" & Server.UrlEncode("\PUBLIC") & "&TS=" & Now.ToOADate & """ TARGET=right><b>Public Root</b></A>"
            node.Image = "icon_clsdfold.gif"
            node.ExpandedImage = "icon_openfold.gif"

            For Each oFolder In oFolderTable.Tables("Folders").Rows

                sFolderParentPath = oFolder("FolderParentRelativePath")
                sFolderName = oFolder("FolderName")

                Select Case UCase(sFolderParentPath & sFolderName)

                    Case "\" & "CALENDAR", "\" & "CONTACTS"

                    Case Else

                        If Len(sFolderParentPath) = 1 Then
                            sParentPath = "PublicRoot"
                        Else
                            sParentPath = Server.HtmlEncode("PublicRoot" & Left(EscapeJS(Replace(sFolderParentPath, "\", "/")), Len(sFolderParentPath) + CDbl(GetEscapeCount(sFolderParentPath)) - 1))
                        End If
                        sFolderPath = sFolderParentPath
                        If Len(sFolderParentPath) = 1 Then
                            sFolderPath = Server.HtmlEncode("PublicRoot/" & EscapeJS(sFolderName))
                        Else
                            sFolderPath = Server.HtmlEncode("PublicRoot" & EscapeJS(Replace(sFolderParentPath, "\", "/")) & EscapeJS(sFolderName))
                        End If

                        nodes = asp.Nodes
                        node = nodes.Add(sParentPath, 4, sFolderPath)

                        node.Text = "<A style='text-decoration:none' HREF=""right.aspx?ID=" & Server.UrlEncode("\PUBLIC" & sFolderParentPath & sFolderName) & "&TS=" & Now.ToOADate & """ TARGET=right>" & GetFolderDisplayName(sFolderName) & "</A>"
                        node.Image = GetFolderIcon(sFolderParentPath & sFolderName)
                        node.ExpandedImage = "icon_openfold.gif"
                        node.EnsureVisible = True

                End Select

            Next

            asp.Show()

            Response.Write("</TABLE>")

        End Sub

        Private Function GetFolderIcon(ByVal FolderPath As String) As String

            Select Case UCase(FolderPath)

                Case "\INBOX"
                    Return "Inbox.gif"
                Case "\DELETED ITEMS"
                    Return "DeletedItems.gif"
                Case "\CONTACTS"
                    Return "Contacts.gif"
                Case "\DRAFTS"
                    Return "Drafts.gif"
                Case "\SENT ITEMS"
                    Return "SentItems.gif"
                Case "\JUNK E-MAIL"
                    Return "JunkEmail.gif"
                Case "\" & "CALENDAR"
                    Return "Calendar.gif"
                Case Else
                    Return "icon_clsdfold.gif"

            End Select

        End Function

        Private Function GetFolderIconURL(ByVal FolderPath As String) As String

            Select Case UCase(FolderPath)

                Case "\INBOX"
                    Return Session("skin") & "Inbox.gif"
                Case "\DELETED ITEMS"
                    Return Session("skin") & "DeletedItems.gif"
                Case "\CONTACTS"
                    Return Session("skin") & "Contacts.gif"
                Case "\DRAFTS"
                    Return Session("skin") & "Drafts.gif"
                Case "\SENT ITEMS"
                    Return Session("skin") & "SentItems.gif"
                Case "\JUNK E-MAIL"
                    Return Session("skin") & "JunkEmail.gif"
                Case "\" & "CALENDAR"
                    Return Session("skin") & "Calendar.gif"
                Case Else
                    Return Session("skin") & "icon_clsdfold.gif"

            End Select

        End Function

        Private Function GetFolderDisplayName(ByVal sPhysicalName As String) As String
            Select Case UCase(sPhysicalName)

                Case "INBOX"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-Inbox]")
                    End If
                Case "DELETED ITEMS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-DeletedItems]")
                    End If
                Case "SENT ITEMS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-SentItems]")
                    End If
                Case "DRAFTS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-Drafts]")
                    End If
                Case "CONTACTS"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-Contacts]")
                    End If
                Case "CALENDAR"
                    If Len(oLanguageTokens.GetTokenValue("[ME_TXT-Calendar]")) > 0 Then
                        Return oLanguageTokens.GetTokenValue("[ME_TXT-Calendar]")
                    End If
                Case Else
                    Return sPhysicalName
            End Select

        End Function

        Public Function EscapeJS(ByVal sInput As String) As String

            EscapeJS = Replace(sInput, "'", "\'") ' Escapte any single quotes.

        End Function

        Private Function GetEscapeCount(ByVal sInput As String) As String

            GetEscapeCount = InstrCount(sInput, "'")

        End Function

        Public Function InstrCount(ByVal StringToSearch As String, ByVal StringToFind As String) As Long

            Dim l_SplitArray() As String

            If Len(StringToFind) Then
                l_SplitArray = Split(StringToSearch, StringToFind)
                InstrCount = UBound(l_SplitArray)
            End If
        End Function

    End Class
End Namespace

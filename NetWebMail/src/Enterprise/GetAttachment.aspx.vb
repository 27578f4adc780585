Namespace Enterprise
Public Class GetAttachment
    Inherits System.Web.UI.Page

    Dim sFilter As String
    ''' <summary>
    ''' Holds the token map for the session's language. Page_Load rebuilds it on each request, and
    ''' it supplies the license error text.
    ''' </summary>
    Public oLanguageTokens As CylaTia.LanguageTokens
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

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
    ''' Does one of two things. It streams the requested attachment as a binary download and ends
    ''' the response, or, when the license check fails, it registers a startup script that alerts
    ''' the localized error.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        On Error GoTo 0
        Dim gPostoffice, gUserName, gPassword, gMessageID, sDownloadFolder, sFileNameData As String
        Dim sFilename, sRelativeFolderPath, sLoadImages As String
        Dim sSelectedFolder As String
        Dim sSelectedAddressbook As String
        Dim iLoop, iTempSeq, Result As Integer
        Dim aReadReplacements As ArrayList
        Dim iMinRows As Integer
        Dim oAttachment As CylaTia.Messages.Message.Attachment
        Dim oLicense As CylaTia.Licensing
        Dim bPageEnabled As Boolean
        Dim sLicenseErrorMessage As String

        ' A request with no username in session is sent to Timeout.aspx under the forms web path,
        ' and Response.Redirect ends the request there. If GetFormsWebPath returns Nothing,
        ' execution falls through to the rest of the method.
        If IsNothing(Session("AUTH_USERNAME")) Then
            Dim oWebPath As New CylaTia.WebPath
            Dim sTempWebPath As String

            sTempWebPath = oWebPath.GetFormsWebPath(Request)
            If Not IsNothing(sTempWebPath) Then
                oWebPath = Nothing
                Response.Redirect(sTempWebPath & "Timeout.aspx")
            End If
        End If

        Dim oRegistry As CylaTia.RegistryAccess
        Dim sTokenFilePath As String
        oRegistry = New CylaTia.RegistryAccess
        ' The path joins the registry application directory with the session language, so a lang
        ' of "en" gives "<dir>\Webmail-default.net-tokens-en.map".
        sTokenFilePath = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sTokenFilePath)

        oLicense = New CylaTia.Licensing
        ' Only a result of exactly 1 enables the download. Any other value disables it and fetches
        ' the localized error message used by the script branch below.
        Result = oLicense.GrantedLicense(10101)
        If Result = 1 Then
            bPageEnabled = True
        Else
            bPageEnabled = False
            sLicenseErrorMessage = oLanguageTokens.GetTokenValue("[ME_TXT-InvalidLicenseDownloadAttachmentDisabled]")
        End If

        If bPageEnabled Then
            Dim bPopupEnabled As Boolean
            oAttachment = New CylaTia.Messages.Message.Attachment

            Response.ContentType = "application/binary"
            ' The presence test reads the query string, but the value comes from Request.Item,
            ' which also searches form, cookie and server variables. An empty or missing Folder
            ' falls back to "\Inbox".
            If Len(Request.QueryString.Item("Folder")) > 0 Then
                sRelativeFolderPath = Request.Item("Folder")
            Else
                sRelativeFolderPath = "\Inbox"
            End If

            oAttachment.Postoffice = Session("POSTOFFICE")
            oAttachment.UserName = Session("AUTH_USERNAME")
            oAttachment.MessageID = Request.QueryString.Item("MessageID")
            oAttachment.SequenceID = Request.QueryString.Item("Seq")
            oAttachment.RelativeFolderPath = sRelativeFolderPath
            oAttachment.AttachmentFileName = Request.QueryString.Item("FileName")
            ' The browser saves the download under the FileName query value. The header is added
            ' before GetAttachment writes any content to the response.
            Response.AddHeader("Content-Disposition", "attachment;filename=""" & oAttachment.AttachmentFileName & """")
            ' A cached root path is passed on only when it is non-empty. Afterwards the object's
            ' root path is written back to session so later pages can reuse it.
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oAttachment.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' The attachment object receives the page's Response and writes the file content into
            ' it.
            oAttachment.GetAttachment(Page.Response)
            Session("POSTOFFICE_ROOT_PATH") = oAttachment.PostofficeRootPath

            oAttachment = Nothing
            ' Ending the response here stops page rendering, so no form markup is appended after
            ' the binary content.
            Response.End()
        Else

            Dim bResult, bAllowNewWindows As Boolean
            Dim oOptions As CylaTia.Options
            Dim sScript As String
            Dim sWindowMaxHeight As String
            oOptions = New CylaTia.Options

            ' A non-empty session value takes precedence. Otherwise the system option is read with
            ' an "account/username" key, and only "1" counts as allowed.
            If Len(Session("AllowNewWindows")) > 0 Then
                bAllowNewWindows = (Session("AllowNewWindows") = "1")
            Else
                bAllowNewWindows = (oOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-AllowNewWindows") = "1")
            End If

            sScript = "<script language=JavaScript>"

            ' When new windows are allowed, the script alerts and then closes the current window.
            ' Otherwise it alerts and navigates to ListAttachments.aspx in read mode for the same
            ' message and folder.
            If bAllowNewWindows Then
                sScript = sScript & "alert(""" & sLicenseErrorMessage & """); self.close();"
            Else
                sScript = sScript & "alert(""" & sLicenseErrorMessage & """);"
                Dim sLocation As String
                ' Folder is URL-encoded because it contains backslashes, so "\Inbox" becomes
                ' "%5cInbox".
                sLocation = "ListAttachments.aspx?Mode=Read&ID=" & Request.Item("MessageID") & "&Folder=" & Server.UrlEncode(Request.Item("Folder"))
                sScript = sScript & "window.location = '" & sLocation & "';"
            End If
            sScript = sScript & "</script>"
            ' The script is registered under the key "ClientScript", emitted near the end of the
            ' form, and runs when the browser loads the page.
            RegisterStartupScript("ClientScript", sScript)
        End If
    End Sub
End Class
End Namespace

Imports System.Data.SqlClient
Imports CylaTia
Imports System.Web
Imports System.Web.Mail
Imports System.Web.HttpApplication
Imports System.Web.Security.FormsAuthentication
Imports System.Security.Cryptography

''' <summary>
''' Sends every visitor to the login form of the site matched by host name, in that site's language.
''' It falls back to the "default" site and EN.
''' </summary>
Public Class _default1
    Inherits System.Web.UI.Page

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oGeneralFunctions As CylaTia.Features = New CylaTia.Features()
        Dim sSiteBaseName, sSessionLang As String
        If Not IsNothing(oGeneralFunctions) Then
            sSiteBaseName = oGeneralFunctions.GetSiteBaseName(GetSiteName())
            sSessionLang = oGeneralFunctions.GetSiteLanguage(GetSiteName())
        End If

        ' The site language is stored in the session so later pages load matching tokens. If it is
        ' empty, the session language is left unchanged.
        If Len(sSessionLang) > 0 Then
            Session("lang") = sSessionLang
        End If

        ' For example, base "corp" with lang "FR" gives corp/lang/FR/Forms/login.aspx. No base and
        ' no lang gives default/lang/EN/Forms/login.aspx.
        If Len(sSiteBaseName) > 0 Then
            If Len(sSessionLang) > 0 Then
                Response.Redirect(sSiteBaseName & "/lang/" & sSessionLang & "/Forms/login.aspx")
            Else
                Response.Redirect(sSiteBaseName & "/lang/EN/Forms/login.aspx")
            End If
        Else
            If Len(sSessionLang) > 0 Then
                Response.Redirect("default/lang/" & sSessionLang & "/Forms/login.aspx")
            Else
                Response.Redirect("default/lang/EN/Forms/login.aspx")
            End If
        End If

    End Sub

    Private Function GetSiteName() As String
        ' HTTP_HOST is the Host header as sent, including a port if one was given, so the site
        ' lookup sees it as well.
        Dim strServerName As String = Request.ServerVariables("HTTP_HOST")
        Return strServerName

    End Function
End Class

Public Class [Global]
    Inherits System.Web.HttpApplication


#Region " Component Designer Generated Code "

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    Public Sub New()
        ' Loads the MEWebmail assembly by partial name before the components are initialised.
        System.Reflection.Assembly.LoadWithPartialName("MEWebmail")
        InitializeComponent()

    End Sub

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' Runs once per application start. Settings are cached in Application state and are not reread
    ''' by this code until the application restarts.
    ''' </summary>
    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application is started

        Dim oOptions As CylaTia.Options = New CylaTia.Options()
        Dim sPath As String
        Dim nMessagesPerPage As Integer
        Dim nMessageListSize As Integer
        Dim nSessionTimeout As Integer
        Dim nScriptTimeout As Integer
        Dim nClearDeletedOnLogOff As Integer
        Dim nAllowNewWindows As Integer
        Dim nNotificationStatus As Integer
        Dim nPollFrequency As Integer

        Quickwebsoft.Licensing.ProductNumber = "<PRODUCT_NUMBER>"
        Quickwebsoft.Licensing.LicenseSerial = "<LICENSE_SERIAL>"
        Quickwebsoft.Licensing.LicenseKey = "<LICENSE_KEY>"
        Quickwebsoft.Licensing.LicenseTo = "Sample Licensee - Developer"
        Quickwebsoft.Licensing.SetLicense()

        sPath = oOptions.GetOptionString("WebMailWebPath", "", "")

        ' An empty path means a root install ("") only when ForceRootPath is 1; otherwise the path
        ' is "/MEWebMail".
        If Len(sPath) = 0 Then
            'Check to see if this should be root install
            If (oOptions.GetOptionValue("ForceRootPath", "", "") = 1) Then
                sPath = ""
            Else
                sPath = "/MEWebMail"
            End If
        End If

        nMessagesPerPage = oOptions.GetOptionValue("MessagesPerPage", "", "")

        ' Zero is treated as unset, so 0 cannot be configured here; the fallbacks are 15, 320, 40
        ' and 1800.
        If nMessagesPerPage = 0 Then
            nMessagesPerPage = 15
        End If

        nMessageListSize = oOptions.GetOptionValue("MessageListSize", "", "")

        If nMessageListSize = 0 Then
            nMessageListSize = 320
        End If

        nSessionTimeout = oOptions.GetOptionValue("SessionTimeout", "", "")

        If nSessionTimeout = 0 Then
            nSessionTimeout = 40
        End If

        nScriptTimeout = oOptions.GetOptionValue("ScriptTimeout", "", "")

        If nScriptTimeout = 0 Then
            nScriptTimeout = 1800
        End If

        ' These four have no fallback, so an unset option is stored as 0.
        nClearDeletedOnLogOff = oOptions.GetOptionValue("ClearDeletedOnLogOff", "", "")
        nAllowNewWindows = oOptions.GetOptionValue("AllowNewWindows", "", "")
        nNotificationStatus = oOptions.GetOptionValue("NotificationStatus", "", "")
        nPollFrequency = oOptions.GetOptionValue("PollFrequency", "", "")

        Application("MEWebPath") = sPath
        Application("MessagePollFrequency") = nPollFrequency
        Application("MessagesPerPage") = nMessagesPerPage
        Application("MessageListSize") = nMessageListSize
        Application("SessionTimeout") = nSessionTimeout
        Application("ClearDeletedOnLogOff") = nClearDeletedOnLogOff
        Application("AllowNewWindows") = nAllowNewWindows
        Application("ScriptTimeout") = nScriptTimeout
        Application("NotificationStatus") = nNotificationStatus

        ' Set last, so Initialised is true only after every value above is stored.
        Application("Initialised") = True

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session is started

    End Sub

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires at the beginning of each request
    End Sub

    Sub Application_AuthenticateRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires upon attempting to authenticate the user


    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when an error occurs

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the session ends

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)
        ' Fires when the application ends

    End Sub

    ''' <summary>
    ''' Output caching that varies by "sessionid" is keyed on the session cookie value, giving each
    ''' session its own cached copy.
    ''' </summary>
    Public Overrides Function GetVaryByCustomString(ByVal context As HttpContext, ByVal arg As String) As String

        ' The argument is matched case-insensitively. With no session cookie, or for any other
        ' argument, the base behaviour applies.
        If arg.ToLower = "sessionid" Then
            Dim cook As System.Web.HttpCookie = context.Request.Cookies("ASP.NET_SessionId")

            If Not cook Is Nothing Then
                Return cook.Value

            End If
        End If

        Return MyBase.GetVaryByCustomString(context, arg)

    End Function

End Class

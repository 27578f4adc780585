''' <summary>
''' Writes a caption bar as three table cells: a left cap image, a centered caption, and a right cap
''' image. The caption is the language-file lookup of the Text property, and every image path is
''' prefixed with the session skin.
''' </summary>
Public Class uscCapImg
    Inherits System.Web.UI.UserControl

    Protected WithEvents liCap As System.Web.UI.WebControls.Literal

    Dim sFolderText As String

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Holds a token key rather than display text; Page_Load passes it to GetTokenValue, so it must
    ''' be set before Load runs.
    ''' </summary>
    Public Property Text() As String
        Get

            Return sFolderText

        End Get
        Set(ByVal Value As String)

            sFolderText = Value

        End Set
    End Property

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oRegistry As CylaTia.RegistryAccess
        Dim sLanguageFilename As String
        Dim oLanguageTokens As CylaTia.LanguageTokens
        Dim oWebPath As CylaTia.WebPath
        Dim sRedirect As String

        ' A missing skin value is treated as an expired session and sends the user to Timeout.aspx
        ' under the forms path; when that path is Nothing, the control renders anyway with empty
        ' image prefixes.
        If Len(Session("skin")) <= 0 Then

            oWebPath = New CylaTia.WebPath
            sRedirect = oWebPath.GetFormsWebPath(Request)

            If (Not IsNothing(sRedirect)) Then

                oWebPath = Nothing
                Response.Redirect(sRedirect & "Timeout.aspx")

            End If

        End If

        oRegistry = New CylaTia.RegistryAccess
        ' The token file is chosen per language: the registry's application directory, then
        ' Webmail-default.net-tokens-, the session lang value, and .map.
        sLanguageFilename = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFilename)

        liCap.Text = "<TD width=""10""><IMG SRC=""" + Session("skin") + "men_cap_left.gif"" HEIGHT=""25"">" + _
                "</TD>" + _
                "<TD WIDTH=""100%"" HEIGHT=""25"" CLASS=ME_Menucap BACKGROUND=""" + Session("skin") + "men_cap_bg.gif"">" + _
                "<CENTER>" + oLanguageTokens.GetTokenValue(sFolderText) + "</CENTER>" + _
                "</TD>" + _
                "<TD WIDTH=""10"">" + _
                "<IMG SRC=""" + Session("skin") + "men_cap_right.gif"" HEIGHT=""25"">" + _
                "</TD>"

    End Sub

End Class

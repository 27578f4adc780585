Namespace Enterprise
''' <summary>
''' Caption for a collapsible section. Hosts set Text and ToggleElement on it.
''' </summary>
Public Class uscCapImgFolders
    Inherits System.Web.UI.UserControl

    Public sFolderText As String
    ''' <summary>
    ''' Id of the element this caption toggles, such as "divConnections" or "divUsage". It is empty
    ''' by default.
    ''' </summary>
    Public ToggleElement As String = ""
    Public ToggleMode As Integer = 0
    Public oLanguageTokens As CylaTia.LanguageTokens
    Protected WithEvents liCap As System.Web.UI.WebControls.Literal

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
        Dim objWebPath As CylaTia.WebPath
        Dim sFormsWebPath As String

        '***************************************************************************
        '* Confirm that we are still logged on ' 
        '* Otherwise, redirect to logon page ' 
        '***************************************************************************
        If Len(Session("skin")) <= 0 Then
            objWebPath = New CylaTia.WebPath
            sFormsWebPath = objWebPath.GetFormsWebPath(Request)

            If IsNothing(sFormsWebPath) = False Then
                objWebPath = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        Dim oReg As New CylaTia.RegistryAccess
        Dim language As String
        ' Hosts set Text and ToggleElement in their own Load, which runs before this child
        ' control's Load.
        language = oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(language)
    End Sub

    ''' <summary>
    ''' Stores the token key as given, such as "[ME_TXT-Connections]", with no lookup here.
    ''' </summary>
    Public Property Text() As String
        Get
            Return sFolderText
        End Get
        Set(ByVal Value As String)
            sFolderText = Value
        End Set
    End Property
End Class
End Namespace

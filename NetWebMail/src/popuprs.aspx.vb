Imports System
Imports System.Diagnostics
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports Com.Keyoti.RapidSpell
Imports NetWebMail.Enterprise
Imports CylaTia
Imports System.IO
Imports FreeTextBoxControls
Imports Quickwebsoft.Web.UI.WebControls
Imports System.Configuration

''' <summary>
''' Spell-check popup page. The dictionary file is chosen from the session language code.
''' </summary>
Public Class RapidSpellCheckerPopUp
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

#Region "Spell Checker"
    Protected WithEvents rapidSpellWeb As Com.Keyoti.RapidSpell.RapidSpellWeb

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        Dim objUserDic As UserDictionary
        objUserDic = New UserDictionary
        Dim sDictionaryFile As String
        Dim objReg As New RegistryAccess

        'Set Key here
        rapidSpellWeb.LicenseKey = ConfigurationSettings.AppSettings("rsweb-license-key")

        Dim sMEConfigPath As String
        ' Dictionary paths are built under the configuration directory read from the registry. A
        ' backslash is added before "dictionaries", so the value must not end with one.
        sMEConfigPath = objReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory")

        ' UCase makes the match case-insensitive. Any other code, including a missing session
        ' value, falls back to the US English dictionary.
        Select Case UCase(Session("lang"))
            Case "FR"
                sDictionaryFile = sMEConfigPath & "\dictionaries\French\french.dict"
            Case "DE"
                sDictionaryFile = sMEConfigPath & "\dictionaries\German\german.dict"
            Case "ES"
                sDictionaryFile = sMEConfigPath & "\dictionaries\Spanish\spanish.dict"
            Case Else
                sDictionaryFile = sMEConfigPath & "\dictionaries\US-English\us-english-v2-whole.dict"
        End Select

        ' The file must be set before the dictionary is attached to the control and the control is
        ' bound.
        objUserDic.dictFile = sDictionaryFile
        rapidSpellWeb.UserDictionary = objUserDic

        'Bind control to page and render it
        rapidSpellWeb.DataBind()

    End Sub

#End Region

End Class

Option Strict Off
Option Explicit On 

Imports CylaTia
Imports Microsoft.VisualBasic.Strings
Imports System.Configuration.ConfigurationSettings
Imports Com.Keyoti.RapidSpell

Partial Public Class pinSpell
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Reads the dictionary folder from the registry, picks a dictionary file by session language,
    ''' and attaches it to the spell-check control as its user dictionary before binding.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ud As New UserDictionary
        Dim oRegistry As CylaTia.RegistryAccess = New CylaTia.RegistryAccess

        rapidSpellWeb.LicenseKey = AppSettings("rsweb-license-key")

        Dim sConfPath As String = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Configuration Directory")

        Dim sDict As String
        ' UCase makes the match case-insensitive, so "fr" and "Fr" both pick French; any other
        ' code, including a missing session value, falls through to the US English dictionary.
        Select Case UCase(Session("lang"))
            Case "FR"
                sDict = sConfPath & "\dictionaries\French\french.dict"

            Case "DE"
                sDict = sConfPath & "\dictionaries\German\german.dict"

            Case "ES"
                sDict = sConfPath & "\dictionaries\Spanish\spanish.dict"

            Case Else
                sDict = sConfPath & "\dictionaries\US-English\us-english-v2-whole.dict"

        End Select

        ' The dictionary must be set before DataBind so the control binds with the
        ' language-specific file.
        ud.dictFile = sDict
        rapidSpellWeb.UserDictionary = ud

        rapidSpellWeb.DataBind()
    End Sub

End Class

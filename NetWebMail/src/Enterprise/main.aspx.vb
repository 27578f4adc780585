Namespace Enterprise
''' <summary>
''' Main frame page. It serves the folder pane width and the scrolling attribute to its markup.
''' </summary>
Public Class main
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
        'Turn off cache so dont reload page every time. Cache seems to cause a problem with the session timeout and popups.
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()
    End Sub

    ''' <summary>
    ''' An empty option gives 220. Otherwise the value is converted to a whole number, e.g. "0180"
    ''' gives "180" and "180.6" gives "181".
    ''' </summary>
    Public Function GetFrameColumnWidth(ByVal FrameName As String) As String
        Dim oWebMailOptions As New CylaTia.Options
        Dim sValue As String
        sValue = "220"
        sValue = oWebMailOptions.GetSystemOption(2, Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-Base-Enterprise-FolderFrameWidth")
        If sValue = "" Then
            Return 220
        Else
            Return CStr(CLng(sValue))
        End If
    End Function

    Public Function GetScrollingMode(ByVal FrameName As String) As String
        ' Uses the first two letters of the browser type, e.g. "IE6" gives "IE". Only IE turns
        ' scrolling off.
        Dim sBrowserType As String = UCase(Left(Request.Browser.Type, 2))
        If sBrowserType = "IE" Then
            Return "scrolling='NO'"
        Else
            Return "scrolling='AUTO'"
        End If
    End Function
End Class
End Namespace

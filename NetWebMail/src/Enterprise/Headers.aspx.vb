Option Explicit On
Imports System.Web.UI
Imports System.Web.UI.WebControls
Namespace Enterprise
Public Class Headers
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' These are per-request fields filled by Page_Load. A new page instance is created for each
    ''' request, so no values carry over between requests.
    ''' </summary>
    Public gPostoffice, MessageID, RelativeFolderPath, gUserName, gPassword, WindowTitle, Subject As String
    Public WebMailWebPath, sHeaders As String
    Public sCharset As Object
    Public ReportApplicationError As Object
    Public oMessage As CylaTia.Messages.MailMessage
    Public Result As Integer
    Public oOptions As CylaTia.Options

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
    ''' Dispatches on Mode. "Delete" removes the message and transfers to List.aspx, "Close" only
    ''' transfers, and any other value loads the message and shows its raw header text.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here

        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oWebPath As New CylaTia.WebPath
            Dim sTempWebPath As String

            sTempWebPath = oWebPath.GetFormsWebPath(Request)
            If Not IsNothing(sTempWebPath) Then
                oWebPath = Nothing
                Response.Redirect(sTempWebPath & "Timeout.aspx")
            End If
        End If

        MessageID = Request.Item("ID")

        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        If Len(Request.Item("Folder")) > 0 Then
            RelativeFolderPath = Request.Item("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If

        Dim sMode As String

        sMode = Request.Item("Mode")
        If sMode = "Delete" Then
            oMessage = New CylaTia.Messages.MailMessage
            oMessage.Postoffice = gPostoffice
            oMessage.UserName = gUserName
            oMessage.RelativeFolderPath = RelativeFolderPath
            oMessage.MessageID = MessageID
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' The delete result is stored but not checked; control transfers to List.aspx either
            ' way.
            Result = oMessage.DeleteMessage()
            Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
            oMessage = Nothing
            CloseDialog()
        Else
            If sMode = "Close" Then
                CloseDialog()
            Else
                ' With an empty ID nothing is loaded, so the title becomes "Headers-" and the text
                ' box is left empty.
                If Len(MessageID) > 0 Then
                    oMessage = New CylaTia.Messages.MailMessage
                    oMessage.MarkAsRead = -1
                    oMessage.Postoffice = gPostoffice
                    oMessage.UserName = gUserName
                    oMessage.Password = gPassword
                    oMessage.MessageID = MessageID
                    oMessage.RelativeFolderPath = RelativeFolderPath
                    oMessage.MarkAsRead = 0
                    oMessage.FlagStatus = 0
                    oMessage.HTMLFormattingEnabled = False
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    ' On success, the root path is cached in session and the header text and
                    ' subject are copied out. On failure, a notice is written and Response.End
                    ' stops the page before the text box is filled.
                    If oMessage.GetMessage(True) Then
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        sHeaders = oMessage.MessageHeader
                        Subject = oMessage.Subject
                    Else
                        oMessage = Nothing
                        Response.Write("Message has been delete and no longer exists<BR>")
                        ' The link reloads this page with Mode=Close, which only transfers to
                        ' List.aspx.
                        Response.Write("Please click <a href=""Headers.aspx?Mode=Close"">here</a> to close this window.")
                        Response.End()
                    End If
                    oMessage = Nothing
                End If
                ' The subject is HTML-encoded, so "A & B" yields "Headers-A &amp; B".
                WindowTitle = "Headers-" & Server.HtmlEncode(Subject)
                txtHeaders.Text = sHeaders
            End If
        End If

    End Sub

    ''' <summary>
    ''' Server.Transfer runs List.aspx within the same request without changing the browser URL, and
    ''' it ends this page's execution.
    ''' </summary>
    Private Sub CloseDialog()
        Server.Transfer("List.aspx")
    End Sub

    ''' <summary>
    ''' Page_Load runs first on every postback, so the message is fetched again before this handler
    ''' transfers back to read.aspx with the same ID, URL-encoded Folder and Page values.
    ''' </summary>
    Sub btnClose_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClose.Click
        Server.Transfer("read.aspx?ID=" & Request.Item("ID") & "&Folder=" & Server.UrlEncode(Request.Item("Folder")) & "&Page=" & Request.Item("Page"))
    End Sub
End Class
End Namespace

Imports CylaTia.Components
Imports CylaTia.Messages
Public Class Headers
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

    Public gPostoffice As String
    Public sCharset
    Public MessageID As String
    Public RelativeFolderPath As String
    Public ReportApplicationError
    Public oOptions As CylaTia.Options
    Public gUserName As String
    Public gPassword As String
    Public WebMailWebPath As String
    Public WindowTitle, Subject, b As String
    Public Result As Integer
    Public oMessage As CylaTia.Messages.MailMessage

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This function is called to obtain the headers for a particular message.
        Dim Utilities As New CylaTia.Utilities

        If Len(Session("AUTH_USERNAME")) <= 0 Then
            ' If we have no user name, redirect to the login page
            ' this is required if the session has timed out.

            Dim oWebPath As New CylaTia.WebPath
            Dim WebMailWebPath As String
            WebMailWebPath = oWebPath.GetFormsWebPath(Request)

            If Not IsNothing(WebMailWebPath) Then
                oWebPath = Nothing
                Response.Redirect(WebMailWebPath & "Timeout.aspx")
            End If
        End If

        MessageID = Request("ID")
        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        If Len(Request("Folder")) > 0 Then
            RelativeFolderPath = Request("Folder")
        Else
            RelativeFolderPath = "\Inbox"
        End If

        Select Case Request("Mode")
            Case "Delete"
                'This option should not be used
                oMessage = New CylaTia.Messages.MailMessage
                oMessage.Postoffice = gPostoffice
                oMessage.UserName = gUserName
                oMessage.RelativeFolderPath = RelativeFolderPath
                oMessage.MessageID = MessageID
                If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                    oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                End If
                Result = oMessage.DeleteMessage
                Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                oMessage = Nothing

                Utilities.CloseDialog(Response)
                Utilities = Nothing
            Case "Close"
                Utilities.CloseDialog(Response)
                Utilities = Nothing
            Case Else

                If Len(MessageID) > 0 Then
                    oMessage = New CylaTia.Messages.MailMessage
                    oMessage.MarkAsRead = True
                    oMessage.Postoffice = gPostoffice
                    oMessage.UserName = gUserName
                    oMessage.Password = gPassword
                    oMessage.MessageID = MessageID
                    oMessage.RelativeFolderPath = RelativeFolderPath

                    'If we want to set the mark parameter
                    oMessage.MarkAsRead = False
                    oMessage.FlagStatus = 0
                    oMessage.HTMLFormattingEnabled = False
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    If oMessage.GetMessage(True) = True Then
                        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath
                        b = oMessage.MessageHeader
                        Subject = oMessage.Subject
                    Else
                        oMessage = Nothing
                        Response.Write("Message has been delete and no longer exists" & "<BR>")
                        Response.Write("Please click <a href=""headers.aspx?Mode=Close"">here</a> to close this window.")
                        Response.End()
                    End If
                    oMessage = Nothing
                End If

                WindowTitle = "Headers-" & Server.HtmlEncode(Subject)

        End Select

    End Sub
End Class

Option Strict Off

Imports System.IO
Imports CylaTia.Messages
Imports CylaTia
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports System.Data

''' <summary>
''' Lists the attachments of one message. Page_Load checks the login, reads the message and folder
''' from the query string, screens both with ClimbsOut, then binds the attachment DataSet to
''' DataList1.
''' </summary>
Public Class uscListAttachmentsWithAction
    Inherits System.Web.UI.UserControl

    Public gActionURL As String
    Public gPostOffice As String
    Public gUserName As String
    Public gPassword As String
    Public gMessageID As String
    Public gRelativeFolderPath As String
    ''' <summary>
    ''' Created in Page_Load rather than declared in markup. Its Text is set only when a path is
    ''' refused or the message has no attachments.
    ''' </summary>
    Public lblAttachFeedback As Label

    Public oLanguageTokens As CylaTia.LanguageTokens
    Public oPaths As New CylaTia.WebPath
#Region " Web Form Designer Generated Code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim ds As DataSet
        Dim oMessage As New CylaTia.Messages.MailMessage


        ' Len of a missing session value is 0, so an absent login counts as not signed in.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oPaths As New CylaTia.WebPath
            Dim sFormsWebPath As String
            sFormsWebPath = oPaths.GetFormsWebPath(Request)
            If IsNothing(sFormsWebPath) = False Then


                oPaths = Nothing
                ' Response.Redirect with one argument ends the request. The steps below therefore
                ' run only for signed-in users, or when no forms path was found.
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If
        'add the language tokens
        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        gMessageID = Request("ID")
        gActionURL = Request("ActionURL")
        lblAttachFeedback = New Label

        Dim sLanguageTokensMapFilePath As String
        Dim oRegnew As New CylaTia.RegistryAccess
        ' The token map is chosen by language. For example, Session("lang") "en" selects
        ' Webmail-default.net-tokens-en.map in the registered application directory.
        sLanguageTokensMapFilePath = oRegnew.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageTokensMapFilePath)

        oMessage.Postoffice = gPostOffice
        oMessage.UserName = gUserName
        oMessage.Password = gPassword
        oMessage.MessageID = gMessageID
        If Len(Request("Folder")) > 0 Then
            gRelativeFolderPath = Request("Folder")
        Else
            gRelativeFolderPath = "\Inbox"
        End If
        ' This check runs before either value reaches MailMessage. On a match the no-attachments
        ' text is shown and DataList1 stays unbound.
        If ClimbsOut(gRelativeFolderPath) OrElse ClimbsOut(gMessageID) Then
            lblAttachFeedback.Text = "(" + oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") + ")"
            Exit Sub
        End If
        oMessage.RelativeFolderPath = gRelativeFolderPath
        ' Reuses a root path cached in the session. After GetAttachments, the value held by
        ' oMessage is written back for the next load.
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

        ds = oMessage.GetAttachments()
        DataList1.DataSource = ds
        Session("POSTOFFICE_ROOT_PATH") = oMessage.PostofficeRootPath

        DataList1.DataBind()
        ' Expects GetAttachments to return at least one table. An empty first table yields the
        ' no-attachments text.
        If ds.Tables(0).Rows.Count = 0 Then
            lblAttachFeedback.Text = "(" + oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") + ")"
        End If
    End Sub

    ''' <summary>
    ''' Returns True for a colon anywhere in the path. It also returns True for any segment, split
    ''' on both slash kinds, that contains ".." and holds only dots and spaces. So "\Inbox\..\x"
    ''' gives True, "\a..b" gives False because trimming leaves "a..b", and Nothing gives False.
    ''' </summary>
    Private Function ClimbsOut(ByVal sPath As String) As Boolean
        If sPath Is Nothing Then Return False
        If sPath.IndexOf(":") >= 0 Then Return True
        Dim sPart As String
        For Each sPart In sPath.Split("\"c, "/"c)
            If sPart.IndexOf("..") >= 0 AndAlso sPart.Trim(" "c, "."c).Length = 0 Then Return True
        Next
        Return False
    End Function
End Class

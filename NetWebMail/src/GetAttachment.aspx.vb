Public Class GetAttachment
    Inherits System.Web.UI.Page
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim nWebmailLicensed As Integer
        Dim bWebmailLicensed As Boolean
        Dim sLicenseMessage As String
        On Error Resume Next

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

        Dim LanguageFileName As String
        Dim oRegistryAccess As New CylaTia.RegistryAccess
        LanguageFileName = oRegistryAccess.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(LanguageFileName)

        Dim oLicensing As New CylaTia.Licensing
        nWebmailLicensed = oLicensing.GrantedLicense(10101)

        If nWebmailLicensed = 1 Then
            bWebmailLicensed = True
        Else
            bWebmailLicensed = False
            sLicenseMessage = oLanguageTokens.GetTokenValue("[ME_TXT-InvalidLicenseDownloadAttachmentDisabled]")
        End If
        If bWebmailLicensed = True Then

            Dim imsg As New CylaTia.Messages.Message.Attachment
            Response.ContentType = "application/binary"

            'Determine which folder we want to read the messages from.
            Dim Folder As String
            If Len(Request.QueryString("Folder")) > 0 Then
                Folder = Request("Folder")
            Else
                Folder = "\Inbox"
            End If

            imsg.Postoffice = Session("POSTOFFICE")
            imsg.UserName = Session("AUTH_USERNAME")

            imsg.MessageID = Request.QueryString("MessageID")
            imsg.SequenceID = Request.QueryString("Seq")
            imsg.RelativeFolderPath = Folder
            imsg.AttachmentFileName = Request.QueryString("FileName")

            Response.AddHeader("Content-Disposition", "attachment;filename=""" & imsg.AttachmentFileName & """")
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                imsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If

            imsg.GetAttachment(Me.Page.Response)
            Session("POSTOFFICE_ROOT_PATH") = imsg.PostofficeRootPath

            imsg = Nothing
            Response.End()
        Else
            Dim sJavaScript As String
            sJavaScript = "<script language=JavaScript>"
            sJavaScript = sJavaScript & "alert(""" & sLicenseMessage & """); self.close();"
            sJavaScript = sJavaScript & "</script>"
            Me.RegisterStartupScript("ClientScript", sJavaScript)
        End If
    End Sub
End Class

Public Class Action
    Inherits System.Web.UI.Page
    Public NewMessageCount As String
    Public Frequency As Integer
    Public oPaths As New CylaTia.WebPath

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
        Response.CacheControl = "no-cache"
        Response.ExpiresAbsolute = Now()
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = -1

        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        If Application("NotificationStatus") <> "1" Then
            Response.End()
            Exit Sub
        End If

        Frequency = Application("MessagePollFrequency")
        If (Len(Frequency) <= 0) Or IsNumeric(Frequency) = False Then
            Frequency = 60000 'default it to one minute 
        ElseIf Frequency = 0 Then
            Frequency = 60000 'default it to one minute 
        End If
        
        Dim oMessages As New CylaTia.Messages.MailMessages
        oMessages.Postoffice = Session("POSTOFFICE")
        oMessages.UserName = Session("AUTH_USERNAME")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMessages.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        NewMessageCount = oMessages.GetNewMessageCount

        Session("POSTOFFICE_ROOT_PATH") = oMessages.PostofficeRootPath
        If NewMessageCount > 0 Then
            Session("FormsWebPath") = oPaths.GetVirtualDirectoryName(Request, "default", Application("MEWebPath")) & "/default/lang/" & Session("lang") & "/Forms"
        End If
    End Sub

End Class

Public Class GetContent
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

        Dim imsg As New CylaTia.Messages.Message.Attachment

        'Determine which folder we want to read the messages from.
        Dim Folder, Postoffice, Password, UserName As String
        If Len(Request("FLD")) > 0 Then
            Folder = Request("FLD")
        Else
            Folder = "\Inbox"
        End If

        Postoffice = Session("POSTOFFICE")
        UserName = Session("AUTH_USERNAME")
        Password = Session("AUTH_PASSWORD")

        imsg.Postoffice = Postoffice
        imsg.UserName = UserName

        imsg.MessageID = Request("ID")
        imsg.RelativeFolderPath = Folder
        imsg.ContentID = Request("CID")
        imsg.ContentLocation = Request("CLOC")
        imsg.SequenceID = Request("Seq")

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            imsg.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        imsg.GetContent(Me.Page.Response)
        Session("POSTOFFICE_ROOT_PATH") = imsg.PostofficeRootPath

        imsg = Nothing
        'let the calling page handle the response closure.

    End Sub


End Class

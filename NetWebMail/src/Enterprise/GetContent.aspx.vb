Namespace Enterprise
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
        'Put user code to initialize the page here

        Dim oAttachment As CylaTia.Messages.Message.Attachment
        Dim oOptions As CylaTia.Options

        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oWebPath As New CylaTia.WebPath
            Dim sTempWebPath As String

            sTempWebPath = oWebPath.GetFormsWebPath(Request)
            If Not IsNothing(sTempWebPath) Then
                oWebPath = Nothing
                Response.Redirect(sTempWebPath & "Timeout.aspx")
            End If
        End If

        Dim sRelativeFolderPath, gPostoffice, gUserName, gPassword As String
        If Len(Request.Item("FLD")) > 0 Then
            sRelativeFolderPath = Request.Item("FLD")
        Else
            sRelativeFolderPath = "\Inbox"
        End If

        gPostoffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        oAttachment = New CylaTia.Messages.Message.Attachment
        oAttachment.Postoffice = gPostoffice
        oAttachment.UserName = gUserName
        oAttachment.MessageID = Request.Item("ID")
        oAttachment.RelativeFolderPath = sRelativeFolderPath
        oAttachment.ContentID = Request.Item("CID")
        oAttachment.ContentLocation = Request.Item("CLOC")
        oAttachment.SequenceID = Request.Item("Seq")
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oAttachment.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If
        oAttachment.GetContent(Page.Response)
        Session("POSTOFFICE_ROOT_PATH") = oAttachment.PostofficeRootPath
        oAttachment = Nothing

    End Sub

End Class
End Namespace

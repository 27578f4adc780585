Namespace Enterprise
''' <summary>
''' Sets the mailbox and post office the hosting page works on, and whether the access table is
''' shown.
''' </summary>
Public Class uscAccess
    Inherits System.Web.UI.UserControl

    Private gPostoffice As String
    Private gUserName As String
    Private gPassword As String


    '*******************************************************************************************
    '* Calling objects '
    '* used to access the selected mailbox '
    '*******************************************************************************************
    Public SelectedMailbox As String
    Public SelectedPostoffice As String

    Public AccessList As String = "R"

    '*******************************************************************************************
    '* Create Session Objects that will be used to store user login '
    '*******************************************************************************************
    Public oSecurity As New CylaTia.Security
    Dim oWebPath As CylaTia.WebPath
    Dim sFormsPath As String
    Protected WithEvents tblAccess As System.Web.UI.WebControls.Table

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    '*******************************************************************************************
    '* Initialise our page '
    '*******************************************************************************************
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init

        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
    End Sub

    ''' <summary>
    ''' Call this before reading SelectedMailbox or SelectedPostoffice, since only this method fills
    ''' them. It always returns 1, so the result carries no outcome.
    ''' </summary>
    Public Function CheckAccess() As Long
        '*******************************************************************************************
        '* Get the information from the Session Object  '
        '*******************************************************************************************
        gUserName = Session("AUTH_USERNAME")
        gPostoffice = Session("AUTH_ACCOUNT")

        ' When AUTH_ACCOUNT is empty or missing, POSTOFFICE from the session is used instead.
        If gPostoffice = "" Then
            gPostoffice = Session("POSTOFFICE")
        End If

        gPassword = Session("AUTH_PASSWORD")
        '*******************************************************************************************
        '* Check if sharing has been enabled  '
        '*******************************************************************************************
        If oSecurity.AllowSharing() = False Then
            SelectedMailbox = gUserName
            SelectedPostoffice = gPostoffice
            tblAccess.Visible = False
        Else
            SelectedPostoffice = gPostoffice


            ' A URI in the request selects another mailbox. It is used only after a read check
            ' made as the logged-in user.
            If Request("URI") <> "" Then
                ' The user and post office must be set before HasAccess so the check runs for this
                ' login.
                oSecurity.CurrentPostoffice = gPostoffice
                oSecurity.CurrentUser = gUserName
                If oSecurity.HasAccess(Request("URI"), "R") = True Then
                    SelectedMailbox = oSecurity.GetMailboxFromURI(Request("URI"))
                    tblAccess.Visible = True
                Else
                    oWebPath = New CylaTia.WebPath
                    sFormsPath = oWebPath.GetFormsWebPath(Request)
                    ' Redirect ends the request, so a denied user never gets a selected mailbox.
                    Response.Redirect(sFormsPath & "AccessDenied.aspx?URI=" & Server.UrlEncode(Request("URI")))
                    tblAccess.Visible = False
                End If
            Else
                ' Without a URI the user's own mailbox is used.
                tblAccess.Visible = False
                SelectedMailbox = gUserName
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Makes the read check and, with a connection's URI (passed on by the list), points the message at
    ''' the other mailbox's folder, leaving it unread there.
    ''' </summary>
    Public Sub SelectMessage(ByVal oMessage As CylaTia.Messages.MailMessage)
        CheckAccess()
        If Len(Request("URI")) > 0 Then
            oMessage.UserName = SelectedMailbox
            oMessage.RelativeFolderPath = "\" & oSecurity.GetResourceFromURI(Request("URI"))
            oMessage.MarkAsRead = False
        End If
    End Sub

End Class
End Namespace

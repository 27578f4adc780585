' Shows the signed-in user's shared connections in a grid under a collapsible caption. The control
' hides itself unless sharing is allowed globally and the user's "Shares" option equals 1.
' Page_Load reads the user and postoffice from session, checks both gates, then sets the caption
' text and toggle target. On the first request only, it binds the grid to the connections returned
' by oSecurity for that user.
Namespace Enterprise
Public Class uscConnections
    Inherits System.Web.UI.UserControl


    Protected WithEvents dgConnections As System.Web.UI.WebControls.DataGrid
    Protected UscCapImgFolders As NetWebMail.Enterprise.uscCapImgFolders


    Dim DV As Data.DataView

    Private gMailbox As String
    Private gPostoffice As String

    Public oSecurity As New CylaTia.Security
    Dim oWebmailOptions As New CylaTia.Options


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
    ''' Matching is case-insensitive and checked in the order Calendar, Contacts, Inbox, so a URI
    ''' containing both "Inbox" and "Calendar" gets calendar.gif; anything else gets the
    ''' closed-folder icon.
    ''' </summary>
    Public Function GetConnectionIcon(ByVal sURI As String) As String
        If InStr(1, sURI, "Calendar", CompareMethod.Text) <> 0 Then
            Return "calendar.gif"
        ElseIf InStr(1, sURI, "Contacts", CompareMethod.Text) <> 0 Then
            Return "icon_contact.gif"
        ElseIf InStr(1, sURI, "Inbox", CompareMethod.Text) <> 0 Then
            Return "Inbox.gif"
        Else
            Return "icon_clsdfold.gif"
        End If

    End Function


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        gMailbox = Session("AUTH_USERNAME")
        gPostoffice = Session("AUTH_ACCOUNT")

        ' An empty AUTH_ACCOUNT falls back to the POSTOFFICE session value, the same rule
        ' uscAccess uses.
        If gPostoffice = "" Then
            gPostoffice = Session("POSTOFFICE")
        End If

        If oSecurity.AllowSharing = False Then
            Me.Visible = False
            Exit Sub
        End If
        ' Anything but an option value of 1 (including an unset option) hides the whole control
        ' for this user.
        If oWebmailOptions.GetOptionValue("Shares", gPostoffice, gMailbox) <> 1 Then
            Me.Visible = False
            Exit Sub
        End If


        UscCapImgFolders.Text = "[ME_TXT-Connections]"

        If Me.Visible = False Then
            UscCapImgFolders.Visible = False
        End If

        UscCapImgFolders.ToggleElement = "divConnections"

        ' Binding happens only on the first request; on postbacks the grid keeps its rows from
        ' view state.
        If True <> Page.IsPostBack Then

            ' CurrentUser and CurrentPostoffice must be set before GetConnections so the lookup is
            ' scoped to this mailbox.
            oSecurity.CurrentUser = gMailbox
            oSecurity.CurrentPostoffice = gPostoffice

            DV = oSecurity.GetConnections("")

            ' A Nothing result hides only the grid; the caption stays visible.
            If DV Is Nothing Then
                dgConnections.Visible = False
            Else
                dgConnections.DataSource = DV
                dgConnections.DataBind()
            End If
        End If

    End Sub

End Class
End Namespace

''' <summary>
''' Lists one message's attachments in DataList1, or sets a no-attachments message on
''' lblAttachFeedback. Page_Load calls GetAttachements, which checks the session and reads the
''' credentials from session. It also reads the message ID and folder from the request and validates
''' both with IsMailboxRelativePath and IsMessageFileName before any MailMessage lookup. The public
''' fields keep those values after Load.
''' </summary>
Public Class uscListAttachments
    Inherits System.Web.UI.UserControl

    ' =========================================================================
    ' PUBLIC VARIABLES 
    ' =========================================================================

    Public gPassword As String
    Public gUserName As String
    Public gMessageID As String
    Public gPostOffice As String

    ''' <summary>
    ''' Recreated on every Load, so text set on it lasts only for that request.
    ''' </summary>
    Public lblAttachFeedback As System.Web.UI.WebControls.Label
    Public gRelativeFolderPath As String


    Public oLanguageTokens As CylaTia.LanguageTokens

    Protected WithEvents DataList1 As System.Web.UI.WebControls.DataList

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ' =========================================================================
    ' EVENT HANDLERS 
    ' =========================================================================

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor. 
        InitializeComponent()
    End Sub


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call GetAttachements()

    End Sub


    ' =========================================================================
    ' PRIVATE METHODS 
    ' =========================================================================

    Private Function GetAttachements()
        Dim oMailMessage As New CylaTia.Messages.MailMessage
        Dim oDataset As System.data.DataSet

        Dim sLanguageFilename As String
        Dim oRegistry As CylaTia.RegistryAccess

        Dim oWebPath As CylaTia.WebPath
        Dim sRedirect As String

        If Len(Session("AUTH_USERNAME")) <= 0 Then

            oWebPath = New CylaTia.WebPath
            sRedirect = oWebPath.GetFormsWebPath(Request)

            If (Not IsNothing(sRedirect)) Then

                oWebPath = Nothing
                Response.Redirect(sRedirect & "Timeout.aspx")

            End If

        End If

        gPostOffice = Session("POSTOFFICE")
        gUserName = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        ' ID comes from the request, which is why it is checked by IsMessageFileName below.
        gMessageID = Request("ID")

        lblAttachFeedback = New System.Web.UI.WebControls.Label

        oRegistry = New CylaTia.RegistryAccess
        sLanguageFilename = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFilename)

        oMailMessage.Postoffice = gPostOffice
        oMailMessage.UserName = gUserName
        oMailMessage.Password = gPassword
        oMailMessage.MessageID = gMessageID

        If Len(Request("Folder")) > 0 Then
            gRelativeFolderPath = Request("Folder")
        Else
            ' Without a Folder parameter the inbox is used.
            gRelativeFolderPath = "\Inbox"
        End If

        ' Both checks run before RelativeFolderPath is set or any attachment data is read, so a
        ' rejected folder or ID never reaches MailMessage.
        If Not IsMailboxRelativePath(gRelativeFolderPath) OrElse Not IsMessageFileName(gMessageID) Then
            lblAttachFeedback.Text = "(" & oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") & ")"
            Exit Function
        End If

        oMailMessage.RelativeFolderPath = gRelativeFolderPath

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailMessage.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        oDataset = oMailMessage.GetAttachments()

        DataList1.DataSource = oDataset
        ' Stores whatever root path the MailMessage holds after the query, for reuse by later
        ' requests in the session.
        Session("POSTOFFICE_ROOT_PATH") = oMailMessage.PostofficeRootPath

        DataList1.DataBind()

        ' Reads only the first table, so GetAttachments must return a DataSet with at least one
        ' table.
        If oDataset.Tables(0).Rows.Count = 0 Then
            lblAttachFeedback.Text = "(" & oLanguageTokens.GetTokenValue("[ME_TXT-NoAttachmentsAvailable]") & ")"
        End If

    End Function

    ''' <summary>
    ''' Nothing passes. A colon rejects drive-style paths, and a leading \\ or // rejects network
    ''' paths. A segment between slashes is rejected if it contains .. and consists only of dots and
    ''' spaces: in \Inbox\..\x the segment .. trims to empty and fails, while \Inbox\a..b passes
    ''' because trimming leaves a..b.
    ''' </summary>
    Private Shared Function IsMailboxRelativePath(ByVal sPath As String) As Boolean
        Dim sPart As String

        If sPath Is Nothing Then Return True
        If sPath.IndexOf(":") >= 0 OrElse sPath.StartsWith("\\") OrElse sPath.StartsWith("//") Then Return False

        For Each sPart In sPath.Split("\"c, "/"c)
            If sPart.IndexOf("..") >= 0 AndAlso sPart.Trim(" "c, "."c).Length = 0 Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' Nothing passes; otherwise the ID must contain no backslash, slash, colon or .., so it stays
    ''' a single name without path parts: abc passes, ..\abc fails.
    ''' </summary>
    Private Shared Function IsMessageFileName(ByVal sID As String) As Boolean
        If sID Is Nothing Then Return True
        Return sID.IndexOf("\") < 0 AndAlso sID.IndexOf("/") < 0 AndAlso sID.IndexOf(":") < 0 AndAlso sID.IndexOf("..") < 0
    End Function


End Class

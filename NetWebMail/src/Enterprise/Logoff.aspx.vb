Namespace Enterprise
''' <summary>
''' Ends the session: optionally empties deleted items, drops cached timestamps, clears the session,
''' then renders the login page.
''' </summary>
Public Class logoff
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
        Dim oWebMailOptions As New CylaTia.Options
        Dim bClearDeletedOnLogOff As Boolean

        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Response.Redirect("Timeout.aspx")
        End If

        Dim strPostOffice As String = Session("POSTOFFICE")
        Dim strMailbox As String = Session("AUTH_USERNAME")
        Dim strPassword As String = Session("AUTH_PASSWORD")

        ' A session value takes precedence over the system option, and in both cases only "1"
        ' turns clearing on.
        If Len(Session("ClearDeletedOnLogOff")) > 0 Then
            bClearDeletedOnLogOff = (CStr(Session("ClearDeletedOnLogOff")) = "1")
        Else
            ' The option is keyed by account and user, e.g. account "po1" and user "u1" give
            ' "po1/u1".
            bClearDeletedOnLogOff = (oWebMailOptions.GetSystemOption("2", Session("AUTH_ACCOUNT") & "/" & Session("AUTH_USERNAME"), "WebMail-ClearDeletedOnLogOff") = "1")
        End If


        '- Empty the deleted items folder
        '--------------------------------------------------
        If bClearDeletedOnLogOff Then
            Dim oFTR As New CylaTia.Folders.MailFolder
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oFTR.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' The folder is emptied by deleting it and creating it again at the root. The create
            ' must follow the delete.
            oFTR.DeleteFolder(strPostOffice, strMailbox, strPassword, "\Deleted Items")
            oFTR.CreateFolder(strPostOffice, strMailbox, strPassword, "\", "Deleted Items")
            ' Stores the root path in the session so later folder calls in the same session reuse
            ' it.
            Session("POSTOFFICE_ROOT_PATH") = oFTR.PostofficeRootPath
            oFTR = Nothing
        End If


        '- Remove the sessions from the cache as well
        '------------------------------------------------------------
        On Error Resume Next
        Dim strFolderTimestampKey As String
        Dim strMessageTimestampKey As String
        ' For example, postoffice "po1" and mailbox "u1" give "po1-u1-FldTS" and "po1-u1-MsgTS".
        strFolderTimestampKey = strPostOffice & "-" & strMailbox & "-FldTS"
        strMessageTimestampKey = strPostOffice & "-" & strMailbox & "-MsgTS"
        ' From here on, errors are skipped, so the session clear and the login page always run.
        Cache.Remove(strMessageTimestampKey)
        Cache.Remove(strFolderTimestampKey)

        '- Is is not essential to clean up everything as using this language they 
        '- will just login again and recreate their session anyway
        '- To be sure we call .clear()
        '------------------------------------------------------------
        Session.Clear()

        '- Need to write a flag to the client to remove the appids
        '------------------------------------------------------------
        Server.Execute("login.aspx?TS=" & Now().ToOADate)
    End Sub

End Class
End Namespace

Imports Microsoft.VisualBasic.FileSystem
Imports System.Web
Imports System.Web.UI.Page


Namespace Enterprise
''' <summary>
''' Accepts a CSV file uploaded by the signed-in user and imports it as mailbox contacts. Page_Load
''' checks the session, fills the page-level account and mailbox fields from session values on each
''' postback, and builds the user's Drafts folder path. It then calls FileSave to write the posted
''' file there under a fixed name and passes that location to the contacts component. On success,
''' control transfers to the contacts list; otherwise an HTML error message and a continue link are
''' written.
''' </summary>
Public Class import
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

    ''' <summary>
    ''' Filled from Session at the start of each postback and read only within that request.
    ''' </summary>
    Dim gAccount, gMailbox, gPassword As String
    Dim gRelativeFolderPath As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oContacts As New CylaTia.MailboxContact.Contacts
        Dim oUploader As New CylaTia.FileUpload

        ' check the session
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oPath As New CylaTia.WebPath
            Dim strFormsWebPath As String = oPath.GetFormsWebPath(Request)
            If IsNothing(strFormsWebPath) = 0 Then
                oPath = Nothing
                Response.Redirect(strFormsWebPath & "Timeout.aspx")
            End If
        End If

        If Page.IsPostBack = True Then
            ' From here on, runtime errors do not stop the handler, so Err is checked after the
            ' upload test to report any failure with its number, source and description.
            On Error Resume Next
            gAccount = Session("POSTOFFICE")
            gMailbox = Session("AUTH_USERNAME")
            gPassword = Session("AUTH_PASSWORD")

            Dim intResult As Integer

            If txtFile.PostedFile Is Nothing Then
                Response.Write("<BR>Error : Error receiving file from browser upload.<BR>")
                Response.End()
            End If
            If Err.Number <> 0 Then
                Response.Write("<BR>Error MEUP002: Error receiving file from browser upload.<BR>")
                Response.Write("Error (" & CStr(Err.Number) & "), Source:" & Err.Source & ", Description: " & Err.Description & ".<BR>")
                Response.End()
            End If

            ' Used both as the transfer target on success and as the continue link on failure.
            Dim strSelfLink As String = "list.aspx?ID=" & Server.UrlEncode("\Contacts")

            ' An empty POSTOFFICE value is reported as an expired session.
            If Len(gAccount) > 0 Then
                gRelativeFolderPath = "\Drafts"
                oContacts.Postoffice = gAccount
                oContacts.UserName = gMailbox
                oContacts.RelativeFolderPath = gRelativeFolderPath

                ' For account "acme" and mailbox "bob", this gives <mail
                ' root>\acme\MAILROOT\bob\Drafts, and each upload reuses the same _myupload.csv
                ' there.
                oUploader.Path = oContacts.GetMailRoot & "\" & gAccount & "\MAILROOT\" & gMailbox & "\Drafts"
                oUploader.FileName = "_myupload.csv"

                Dim strFullFileName As String
                Dim strURL As String

                If FileSave(oUploader) = True Then
                    strFullFileName = oUploader.Path
                    ' Only the browser-side file name, without its directory, is passed on to
                    ' ImportContacts.
                    strURL = System.IO.Path.GetFileName(txtFile.PostedFile.FileName)

                    intResult = oContacts.ImportContacts("application/binary", strFullFileName, "_myupload.csv", strURL, strURL)
                    oContacts = Nothing
                    oUploader = Nothing

                    ' A result of 1 is the only value treated as success.
                    If intResult = 1 Then
                        Server.Transfer(strSelfLink)
                    Else
                        Response.Write("<HTML><BODY>Contacts could not be imported.<BR><BR>")
                        Response.Write("An internal error occurred while importing contacts from the CSV file specified.<BR><BR>")
                    End If
                Else
                    Response.Write("<HTML><BODY>Contacts could not be imported.<BR><BR>")
                    Response.Write("File save failed for the following reason: " & _
                        "Could not upload the specified CSV file - the server path may be invalid.<BR><BR>")
                End If
            Else
                Response.Write("<HTML><BODY>Error MEUP001: The ASP.NET Session expired during the upload.<BR>")
                Response.Write(oUploader.UploadError & "<BR><BR>")
            End If

            Response.Write("Please <A href=" & Chr(34) & strSelfLink & Chr(34) & ">click here</A> to continue")
            Response.Write("</BODY></HTML>")
        End If
    End Sub

    ''' <summary>
    ''' Resolves the full target name from the uploader, deletes any existing file at that name
    ''' while ignoring delete errors, then saves the posted file; returns False if the name cannot
    ''' be resolved or the save raises an error.
    ''' </summary>
    Private Function FileSave(ByVal oUpload As CylaTia.FileUpload) As Boolean

        Dim strFileName As String

        If Not oUpload.ResolveFileName(strFileName) Then Return False
        If Dir(strFileName) <> "" Then
            On Error Resume Next
            Kill(strFileName)
        End If
        ' Replaces the earlier Resume Next, so a failure in SaveAs jumps to SaveFailed instead of
        ' falling through to Return True.
        On Error GoTo SaveFailed
        txtFile.PostedFile.SaveAs(strFileName)
        Return True
SaveFailed:
        Return False

    End Function

End Class
End Namespace

''' <summary>
''' Shows one stored contact, chosen by the ID request value, from a mailbox folder that defaults to
''' \Contacts. Page_Load checks that the session holds a user name, sends an empty page when no ID
''' is given, and loads the contact with the session's post office, user name and password. It then
''' copies the contact's fields into public string fields. It also wires the edit button and the
''' e-mail link to open compose windows through the client OpenNewWindow function. On a postback
''' with Cmd=Delete the same contact is deleted, and the post office root path is kept in
''' Session("POSTOFFICE_ROOT_PATH"), which the address book page also reads and writes.
''' </summary>
Public Class previewContact
    Inherits System.Web.UI.Page

    Public RelativeFolderPath, gPostOffice, gUsername, gPassword As String
    Public MessageID As String
    Public EMail, LastName, FirstName, Title, MiddleName As String
    Public FullName, NickName, PhoneW, PhoneH, PhoneM As String
    Public Business, Department As String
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

    Protected WithEvents btnEdit As System.Web.UI.WebControls.Button
    Protected WithEvents hlEmail As System.Web.UI.WebControls.HyperLink

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Response.CacheControl = "no-cache"
        Response.AddHeader("Pragma", "no-cache")
        Response.Expires = 0
        Response.ExpiresAbsolute = Now()
        Dim oContact As CylaTia.MailboxContact.Contact

        ' An empty user name in the session sends the user to Timeout.aspx under the forms web
        ' path; if no path is found the page carries on.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim oPaths As New CylaTia.WebPath
            Dim sWebPath As String = oPaths.GetFormsWebPath(Request)
            If IsNothing(sWebPath) = False Then
                oPaths = Nothing
                Response.Redirect(sWebPath & "Timeout.aspx")
            End If
        End If

        MessageID = Request("ID")
        ' Without an ID an empty HTML page is sent and the response is ended, so no contact is
        ' loaded or deleted.
        If Len(MessageID) <= 0 Then
            Response.Write("<HTML><BODY></BODY></HTML>")
            Response.End()
            Exit Sub
        End If
        gPostOffice = Session("POSTOFFICE")
        gUsername = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")
        If Len(Request("Folder")) > 0 Then
            RelativeFolderPath = Server.UrlDecode((Request("Folder")))
        Else
            RelativeFolderPath = "\Contacts"
        End If
        If Len(MessageID) > 0 Then
            'edit this entry
            btnEdit.Attributes("OnClick") = "OpenNewWindow('" & "compose.aspx" & "?ID=" & Replace(Server.HtmlEncode(MessageID), "'", "&#39;") & "&Mode=Edit&Folder=" & Server.UrlEncode(RelativeFolderPath) & "',570,450);return false;"

            oContact = New CylaTia.MailboxContact.Contact
            oContact.Postoffice = gPostOffice
            oContact.UserName = gUsername
            oContact.Password = gPassword
            oContact.MessageID = MessageID
            oContact.RelativeFolderPath = RelativeFolderPath
            If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
            End If
            ' If GetContact fails, a small page saying no contact is selected is written and the
            ' response is ended, so the delete branch below is not reached.
            If oContact.GetContact Then
                EMail = oContact.EMail
                LastName = oContact.LastName
                FirstName = oContact.FirstName
                Title = oContact.Title
                MiddleName = oContact.MiddleName
                FullName = oContact.FullName
                NickName = oContact.NICKNAME
                PhoneW = oContact.PhoneW
                PhoneH = oContact.PhoneH
                PhoneM = oContact.PhoneM
                Business = oContact.Business
                Department = oContact.Department

                oContact = Nothing
                hlEmail.Attributes.Add("HREF", "#")
                ' The compose URL is built from the virtual directory, the session language and
                ' the contact's address, with apostrophes turned into %27 so the JavaScript string
                ' stays intact.
                hlEmail.Attributes.Add("onclick", "OpenNewWindow('" & oPaths.GetVirtualDirectoryName(Request, "default", Application("MEWebPath")) & "/default/lang/" & Session("lang") & "/Forms/MAI/compose.aspx?MsgTo=" & Replace(EMail, "'", "%27") & "',720,700)")
                hlEmail.Text = Server.HtmlEncode(EMail)
            Else
                oContact = Nothing
                Response.Write("<HTML><HEAD><LINK REL='stylesheet' TYPE='text/css' HREF='" & Session("skin") & "me.css'><BODY class=ME_messages><TABLE class=ME_ButtonBG CELLPADDING=0 CELLSPACING=0 BORDER=0 width='100%'><TR><TD VALIGN=top WIDTH='100%'><BR>&nbsp;<BR>")
                Response.Write("</TD></TR></TABLE>")
                Response.Write("<BR><BR><BR><TABLE width='100%'><TR><TD align=center CLASS=ME_StandardText>No contact selected</TD></TR></TABLE></BODY></HTML>")
                Response.End()
            End If
        End If
        ' Delete runs only after the contact has been loaded above, using the same folder and ID;
        ' the resulting root path is saved back to the session.
        If Page.IsPostBack Then
            Select Case Request("Cmd")
                Case "Delete"
                    Dim Result As Integer
                    oContact = New CylaTia.MailboxContact.Contact
                    oContact.Postoffice = gPostOffice
                    oContact.UserName = gUsername
                    oContact.RelativeFolderPath = RelativeFolderPath
                    oContact.MessageID = MessageID
                    If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
                        oContact.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
                    End If
                    Result = oContact.DeleteContact
                    Session("POSTOFFICE_ROOT_PATH") = oContact.PostofficeRootPath
                    oContact = Nothing
            End Select
        End If
    End Sub
End Class

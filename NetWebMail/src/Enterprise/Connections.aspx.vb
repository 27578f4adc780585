' Lists the signed-in user's connections to shared folders and lets the user add or remove them.
' Page_Load hides the whole page when sharing is off. Otherwise it reads the mailbox and
' postoffice from the session and binds the grid on first load. Adding builds a URI from the
' postoffice, the requested mailbox and a folder picked by type, and adds it only if read access
' is granted. After an add or a delete, RebindData reloads the grid and RefreshFolderList reloads
' the folder frame. Each oSecurity call is preceded by setting its CurrentUser and
' CurrentPostoffice.
Namespace Enterprise
Public Class Connections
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

    Private DV As System.Data.DataView
    ''' <summary>
    ''' Page_Load sets gMailbox and gPostoffice on every request before the click handlers run,
    ''' because field values do not survive between requests.
    ''' </summary>
    Private gMailbox As String
    Private gPostoffice As String
    Public oSecurity As New CylaTia.Security()


    Private Sub btnDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)


    End Sub
    ''' <summary>
    ''' The registered script reloads the frame named left, two parent levels up, so the folder tree
    ''' shows the changed connections; the key check stops a second registration in the same
    ''' request.
    ''' </summary>
    Private Sub RefreshFolderList()
        Dim sJScript As New System.Text.StringBuilder
        sJScript.Append("<script language='JavaScript'>" & vbCrLf)
        sJScript.Append("<!--" & vbCrLf)
        sJScript.Append("window.parent.parent.left.location.reload();" & vbCrLf)
        sJScript.Append("// -->" & vbCrLf)
        sJScript.Append("</script>")

        If Not IsStartupScriptRegistered("RefreshConnections") Then
            RegisterStartupScript("RefreshConnections", sJScript.ToString)
        End If
    End Sub
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim sFolder As Object
        Dim strMailbox As Object = Request("ME_MAILBOX_NAME")
        Dim sMailbox As String = Request("ME_MAILBOX_NAME")
        Dim sType As Object = Request("ME_MBXFOLDERTYPE")

        ' The type is upper-cased before matching, so "vcf" gives "Contacts". FLD and any unknown
        ' type both take the folder name from ME_MBX_FOLDER.
        Select Case UCase(sType)
            Case "INBOX"
                sFolder = "Inbox"
            Case "FLD"
                sFolder = Request("ME_MBX_FOLDER")
            Case "VCF"
                sFolder = "Contacts"
            Case "CAL"
                sFolder = "Calendar"
            Case Else
                sFolder = Request("ME_MBX_FOLDER")
        End Select

        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gMailbox
        Dim uri As String = oSecurity.BuildURI(gPostoffice, sMailbox, sFolder)

        ' The connection is added only when HasAccess grants "R" on the built URI; otherwise the
        ' browser goes to AccessDenied.aspx with that URI.
        If oSecurity.HasAccess(uri, "R") Then
            oSecurity.AddConnection(uri, "")
            Me.RebindData()
            Me.RefreshFolderList()
        Else
            ' The URI's ":" and "/" are kept as they are; other reserved characters are encoded.
            Response.Redirect("AccessDenied.aspx?URI=" & Replace(Replace(Server.UrlEncode(uri), "%3a", ":"), "%2f", "/"))
        End If
    End Sub


    Sub DeleteItem(ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        oSecurity.CurrentPostoffice = gPostoffice
        oSecurity.CurrentUser = gMailbox
        ' The text of the clicked row's first cell is passed to RemoveConnection, so the grid's
        ' first column must hold the connection value.
        oSecurity.RemoveConnection(CType(e.Item, System.Web.UI.WebControls.TableRow).Cells(0).Text)
        Me.RebindData()
        Me.RefreshFolderList()
    End Sub


    Sub dgConnections_Command(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs)
        Dim strCommand As String = CType(e.CommandSource, System.Web.UI.WebControls.LinkButton).CommandName
        Select Case strCommand
            Case "Delete"
                DeleteItem(e)
        End Select
    End Sub

    Public Function GetConnectionIcon(ByVal sURI As String) As String
        ' Checks run in order and ignore case, so a URI containing both "calendar" and "inbox"
        ' gets calendar.gif. InStr returns 0 when the word is absent, which counts as False.
        If InStr(1, sURI, "Calendar", CompareMethod.Text) Then
            Return "calendar.gif"
        ElseIf InStr(1, sURI, "Contacts", CompareMethod.Text) Then
            Return "icon_contact.gif"
        ElseIf InStr(1, sURI, "Inbox", CompareMethod.Text) Then
            Return "Inbox.gif"
        Else
            Return "icon_clsdfold.gif"
        End If
    End Function


    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' When sharing is not allowed, the session values are never read and no binding happens.
        If Not oSecurity.AllowSharing() Then
            Me.Visible = False
            Exit Sub
        End If

        gMailbox = Session("AUTH_USERNAME")
        gPostoffice = Session("AUTH_ACCOUNT")
        ' An empty or missing AUTH_ACCOUNT falls back to the POSTOFFICE session value.
        If gPostoffice = "" Then
            gPostoffice = Session("POSTOFFICE")
        End If


        ' On postbacks the grid is rebound only by the handlers that change connections.
        If Not Page.IsPostBack Then
            RebindData()
        End If
    End Sub

    Public Function RebindData()
        oSecurity.CurrentUser = gMailbox
        oSecurity.CurrentPostoffice = gPostoffice
        DV = oSecurity.GetConnections("")
        ' When GetConnections returns Nothing, the list table is hidden instead of binding an
        ' empty grid.
        If DV Is Nothing Then
            Me.tblConnectionList.Visible = False
        Else
            Me.tblConnectionList.Visible = True
            Me.dgConnections.DataSource = DV
            Me.dgConnections.DataBind()
        End If
    End Function
End Class
End Namespace

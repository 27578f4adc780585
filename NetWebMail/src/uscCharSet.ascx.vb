' Emits an HTML meta Content-Type tag whose charset comes from the signed-in user's mailbox,
' redirecting to Timeout.aspx first when no username is in session. Option Strict Off lets the
' Mailbox be used late-bound through an Object variable.
Option Strict Off

Public Class uscCharSet
    Inherits System.Web.UI.UserControl

    Protected WithEvents liCharSet As System.Web.UI.WebControls.Literal

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


        Dim oMailbox As Object = New CylaTia.Mailbox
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

        ' The postoffice is taken from AUTH_ACCOUNT and the mailbox from AUTH_USERNAME; both are
        ' assigned before GetCharset is called.
        oMailbox.Postoffice = Session("AUTH_ACCOUNT")
        oMailbox.Mailbox = Session("AUTH_USERNAME")

        liCharSet.Text = "<meta http-equiv=""Content-Type"" content=""text/html; charset=" & oMailbox.GetCharset & """>"

    End Sub

End Class

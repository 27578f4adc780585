Namespace Enterprise
''' <summary>
''' Emits a meta Content-Type tag carrying the mailbox's charset.
''' </summary>
Public Class uscCharSet
    Inherits System.Web.UI.UserControl

    Protected WithEvents liCharSet As System.Web.UI.WebControls.Literal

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
        ' Declared as Object, so the Mailbox members below are resolved at run time.
        Dim oMailbox As Object
        Dim objWebPath As CylaTia.WebPath
        Dim sFormsWebPath As String

        oMailbox = New CylaTia.Mailbox

        '***************************************************************************
        '* Confirm that we are still logged on ' 
        '* Otherwise, redirect to logon page ' 
        '***************************************************************************
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            objWebPath = New CylaTia.WebPath
            sFormsWebPath = objWebPath.GetFormsWebPath(Request)

            If IsNothing(sFormsWebPath) = False Then
                objWebPath = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        oMailbox.Postoffice = Session("AUTH_ACCOUNT")
        oMailbox.Mailbox = Session("AUTH_USERNAME")
        ' The charset is inserted as returned, inside a double-quoted attribute.
        liCharSet.Text = "<meta http-equiv=""Content-Type"" content=""text/html; charset=" & oMailbox.GetCharset() & """>"
    End Sub

End Class
End Namespace

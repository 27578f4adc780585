Option Explicit On 

Imports System

Namespace Enterprise
Public Class uscStyleHeader
    Inherits System.Web.UI.UserControl


#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents ltHeader As System.Web.UI.WebControls.Literal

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

        ' An empty or missing skin in session means the session has expired, so the user is sent
        ' to the Timeout page instead of getting a stylesheet link.
        If Len(Session("skin")) > 0 Then

        Else

            Dim WebPath As New CylaTia.WebPath
            Dim FormWebPath As String
            FormWebPath = WebPath.GetFormsWebPath(Request)
            If Not IsNothing(FormWebPath) Then
                WebPath = Nothing
                ' Response.Redirect ends the response here by default, so the stylesheet line
                ' below is not reached after a redirect.
                Response.Redirect(FormWebPath & "Timeout.aspx")
            End If

        End If
        ' The skin value is a path prefix with "me.css" appended directly, so it must end with a
        ' separator, e.g. "skins/blue/" gives "skins/blue/me.css".
        ltHeader.Text = "<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & Convert.ToString(Session("skin")) & "me.css"" > "

    End Sub

End Class
End Namespace

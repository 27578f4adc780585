Option Strict Off
Imports CylaTia
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Public Class uscStyleHeader
    Inherits System.Web.UI.UserControl

#Region " Web Form Designer Generated Code "

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Len(Session("skin")) <= 0 Then
            Dim oPaths As New CylaTia.WebPath
            Dim sFormsWebPath As String
            sFormsWebPath = oPaths.GetFormsWebPath(Request)
            If IsNothing(sFormsWebPath) = False Then


                oPaths = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        ltHeader.Text = "<LINK REL=""stylesheet"" TYPE=""text/css"" HREF=""" & Convert.ToString(Session("skin")) & "me.css"" > "

    End Sub
End Class

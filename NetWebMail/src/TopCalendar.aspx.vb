''' <summary>
''' Toolbar page whose buttons reload the appointments frame for the calendar named in URI, each
''' in its own view mode.
''' </summary>
Public Class TopCalendar
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lbtDay As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtWeek As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtMonth As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbtYear As System.Web.UI.WebControls.LinkButton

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
        ' Len of a missing session value is 0, so an absent user name also counts as an
        ' expired session.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            ' session has run out!

            ' get the login page and use it for the path of our next step
            Dim web As New CylaTia.WebPath
            Dim path As String = web.GetFormsWebPath(Request)

            ' With no path found the page still renders; otherwise Redirect ends the response,
            ' so the button setup below is skipped.
            If Not IsNothing(path) Then
                web = Nothing
                Response.Redirect(path + "Timeout.aspx")
            End If
        End If

        ' JavaScriptStringEncode stops a quote in URI from ending the single-quoted script
        ' string. frames[1] relies on the appointments frame being second in the parent
        ' frameset.
        lbtDay.Attributes.Add("onclick", "window.parent.frames[1].location='Appointments.aspx?Mode=Day&URI=" + System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("URI"))) + "'")
        lbtWeek.Attributes.Add("onclick", "window.parent.frames[1].location='Appointments.aspx?Mode=Week&URI=" + System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("URI"))) + "'")
        lbtMonth.Attributes.Add("onclick", "window.parent.frames[1].location='Appointments.aspx?Mode=Month&URI=" + System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("URI"))) + "'")
        lbtYear.Attributes.Add("onclick", "window.parent.frames[1].location='Appointments.aspx?Mode=Year&URI=" + System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Request("URI"))) + "'")
    End Sub

End Class

Namespace Enterprise
Public Class Action
	Inherits System.Web.UI.Page

	Public NewMessageCount As String
	Public Frequency As Integer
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

	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

		Dim oMailMessages As CylaTia.Messages.MailMessages

		Response.CacheControl = "no-cache"
		Response.ExpiresAbsolute = Now()
		Response.AddHeader("Pragma", "no-cache")
		Response.Expires = -1

		'Check the session authentication details are stored and re-direct to the login page if not evident.
		If Len(Session("AUTH_USERNAME")) <= 0 Then
			Response.Redirect("Timeout.aspx")
		End If

		If CStr(Application("NotificationStatus")) <> "1" Then
			Response.End()
			Exit Sub
		End If

		Frequency = CInt(Application("MessagePollFrequency"))
		If Len(Frequency) <= 0 Or IsNumeric(Frequency) = False Then
			Frequency = 60000
		ElseIf Frequency = 0 Then
			Frequency = 60000
		End If

		oMailMessages = New CylaTia.Messages.MailMessages
		oMailMessages.Postoffice = Session("POSTOFFICE")
		oMailMessages.UserName = Session("AUTH_USERNAME")
		If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
			oMailMessages.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
		End If
		NewMessageCount = oMailMessages.GetNewMessageCount()
		Session("POSTOFFICE_ROOT_PATH") = oMailMessages.PostofficeRootPath

		If NewMessageCount > 0 Then
			Session("FormsWebPath") = oPaths.GetVirtualDirectoryName(Request, "enterprise", Application("MEWebPath")) & "/enterprise/lang/" & Session("lang") & "/Forms"
		End If

	End Sub

End Class
End Namespace

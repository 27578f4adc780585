Namespace Enterprise
	''' <summary>
	''' Start page. Its only member reports a version string.
	''' </summary>
	Public Class _default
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
			' Put user code to initialize the page here

		End Sub

		''' <summary>
		''' The version is a fixed literal, "1.1". It is not read from the assembly or any setting.
		''' </summary>
		Public Function GetVersionNum() As String

			Return "1.1"
		End Function

	End Class
End Namespace

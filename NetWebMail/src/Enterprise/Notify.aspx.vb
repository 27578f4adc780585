Namespace Enterprise
    ''' <summary>
    ''' Notification page; its only setting is how long a notice is shown.
    ''' </summary>
    Public Class Notify
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' Reset to 10000 on every load, postbacks included. No other value is assigned in this
        ''' class.
        ''' </summary>
        Public NotificationDisplayTime As Integer


#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
            'Put user code to initialize the page here
            NotificationDisplayTime = 10000
        End Sub

    End Class
End Namespace

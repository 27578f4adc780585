Partial Public Class Timeout
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        '//   Put user code to initialize the page here

    End Sub

End Class

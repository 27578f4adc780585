Namespace Enterprise
 Public Class right
 Inherits System.Web.UI.Page
  Public CurrentView As String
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
    ' The ID is matched case-insensitively against the two folder names.
    Dim sId As String = UCase(Request("ID"))

    Select Case sId
      Case "\CONTACTS"
        CurrentView = "VCF"
      Case "\CALENDAR"
        CurrentView = "CAL"
      Case Else
        ' The URI is searched case-insensitively, so "Calendar" wins if both words appear. A
        ' missing or unmatched URI selects mail.
        Dim sURI As Object = Request("URI")
        If InStr(1, sURI, "Calendar", CompareMethod.Text) <> 0 Then
          CurrentView = "CAL"
        ElseIf InStr(1, sURI, "Contacts", CompareMethod.Text) <> 0 Then
          CurrentView = "VCF"
        Else
          CurrentView = "MAI"
        End If
    End Select
  End Sub

  Function GetScrollingMode(ByVal FrameName As String) As String
    ' Every frame gets auto scrolling; FrameName is ignored.
    Return "scrolling='auto'"
  End Function
 End Class
End Namespace

Imports System
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports System.Windows.Forms

''' <summary>
''' Provides the ui type editor for the pinEdit toolbar collection property
''' </summary>
Public Class ToolbarEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        ' Modal makes the property grid show an ellipsis button that calls EditValue.
        Return UITypeEditorEditStyle.Modal
    End Function

    Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        Dim objValue As Object = value

        Dim objWindowsFormsEditorService As IWindowsFormsEditorService
        If Not provider Is Nothing Then
            objWindowsFormsEditorService = _
              CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        End If

        If Not objWindowsFormsEditorService Is Nothing Then
            Dim objToolbarEditorForm As New ToolbarEditorForm
            Try
                objToolbarEditorForm.Toolbar = value

                objWindowsFormsEditorService.ShowDialog(objToolbarEditorForm)

                ' The form's Toolbar is returned after the dialog closes, whatever button closed
                ' it, and becomes the property's new value.
                Return objToolbarEditorForm.Toolbar
            Finally
                objToolbarEditorForm.Dispose()
            End Try
        Else
            ' Without a provider or editor service no dialog can be shown, so the value is
            ' left unchanged.
            Return value
        End If
    End Function
End Class

''' <summary>
''' The toolbar collection
''' </summary>
Public Class Toolbar
    Private objToolbar As New Collection
    Private m_sID As String

    Public Sub New(ByVal sId As String)
        m_sID = sId
    End Sub

    Public ReadOnly Property Id() As String
        Get
            Return m_sID
        End Get
    End Property

    Public Function Add(ByVal objToolbarItem As ToolbarItem)
        ' The item's Id becomes the collection key, so a second item with an equal Id
        ' (compared case-insensitively) raises an error and is not added.
        objToolbar.Add(objToolbarItem, objToolbarItem.Id)
    End Function

    Public Function Remove(ByVal sID As String)
        ' An ID that is not in the collection makes Remove raise an error, which is ignored
        ' here, so removing an unknown ID does nothing.
        On Error Resume Next
        Me.Items.Remove(sID)
    End Function

    ''' <summary>
    ''' This returns the live collection, not a copy, so changes made through it change the
    ''' toolbar.
    ''' </summary>
    Public Function Items() As Collection
        Return objToolbar
    End Function
End Class

'''<summary> 
'''This class extends the default designer for the pinEdit class. It handles all rendering and styling 
'''related activities within the Visual Studio .Net design environment. 
'''</summary> 
Public Class pinEditDesign
    Inherits System.Web.UI.Design.ControlDesigner

#Region "Properties"
    '''<summary> 
    '''This property appends functionality to the AllowResize method already present within the base ControlDesigner class. 
    '''</summary> 
    Public Overrides ReadOnly Property AllowResize() As Boolean
        Get
            ' True lets the control be resized on the design surface, and the new size feeds
            ' GetDesignTimeHtml.
            Return True
        End Get
    End Property

#End Region

#Region "Methods"
    '''<summary> 
    '''This method overrides the default GetDesignTimeHtml in the base ControlDesigner. 
    '''It appends functionality to this method by specifying a value and styles to 
    '''return before rendering. 
    '''</summary> 
    '''<returns>This method returns the rendered contents for the server control during Design Time.</returns> 
    Public Overrides Function GetDesignTimeHtml() As String
        Dim objEditor As pinEdit = CType(Component, pinEdit)

        Dim sHTML As String = "<table style='background-color: buttonface'>"
        sHTML += "<tr><td><FONT face=Arial><STRONG><FONT size=4>pinEdit <FONT color=red>4.0</FONT></FONT></STRONG></FONT></td></tr>"
        sHTML += "</table>"
        sHTML += "<table>"
        sHTML += "<tr><td></td></tr>"
        sHTML += "</table>"

        ' Width and Height are rendered as Unit strings such as "300px", so the placeholder
        ' follows the control's size as it is resized.
        Return "<p style='border: 2px inset;width:" & objEditor.Width.ToString() & ";height:" & objEditor.Height.ToString() & "'>" & sHTML & "</p>"
    End Function

    '''<summary> 
    '''This method overrides the GetEmptyDesignTimeHtml method called by the base ControlDesigner class. 
    '''It appends functionality to the method by specifying custom values and styles 
    '''</summary> 
    '''<returns>This method returns a string representing a value of "Empty".</returns> 
    Protected Overrides Function GetEmptyDesignTimeHtml() As String
        Return MyBase.CreatePlaceHolderDesignTimeHtml("Empty")
    End Function

    '''<summary> 
    '''This method overrides the GetErrorDesignTimeHtml method called by the base ControlDesigner class. 
    '''It appends functionality to the method by specifying custom values and styles. 
    '''</summary> 
    '''<returns>This method returns a string representing error information of the exception.</returns> 
    Protected Overrides Function GetErrorDesignTimeHtml(ByVal e As Exception) As String
        Return CreatePlaceHolderDesignTimeHtml("Error: " & e.Message)
    End Function

#End Region

End Class

' Stands in for FreeTextBoxControls.FreeTextBox, the HTML editor control that E.compose uses when
' the message format is HTML and pinEdit is not chosen. It renders a plain <textarea> (name = UniqueID,
' id = ClientID, background = BackColor, lang = Language) whose posted value becomes Text again
' (IPostBackDataHandler). Above it, the toolbar buttons the page adds itself (ToolbarButton: Title,
' ScriptBlock, e.g. the spell-check button) are drawn as plain buttons on GutterBackColor; the stock
' formatting items (Bold, Cut, InsertTable, ...) are accepted but draw nothing, since a textarea has
' no rich editing. The page's buttons, GutterBackColor and Language are kept across postbacks, since
' the page sets them on the first request only. AutoGenerateToolbarsFromString,
' ToolbarStyleConfiguration, ToolbarImagesLocation, SupportFolder and ToolbarButton.ButtonImage are
' kept only.

Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace FreeTextBoxControls

    Public Enum ToolbarStyleConfiguration
        [Default]
        OfficeXP
        Office2003
        OfficeMac
    End Enum

    Public Enum ResourceLocation
        InternalResource
        ExternalFile
        SupportFolderRelative
    End Enum

    Public Class FreeTextBox
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Property Text As String = ""
        Public Property Language As String
            Get
                Return CStr(ViewState("Language"))
            End Get
            Set(ByVal value As String)
                ViewState("Language") = value
            End Set
        End Property
        Public Property AutoGenerateToolbarsFromString As Boolean = True
        Public Property ToolbarStyleConfiguration As ToolbarStyleConfiguration
        Public Property ToolbarImagesLocation As ResourceLocation
        Public Property SupportFolder As String
        Public Property GutterBackColor As Color
            Get
                Return CType(If(ViewState("GutterBackColor"), Color.Empty), Color)
            End Get
            Set(ByVal value As Color)
                ViewState("GutterBackColor") = value
            End Set
        End Property
        Public ReadOnly Property Toolbars As New List(Of Toolbar)

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Textarea)
        End Sub

        ''' <summary>The page adds its toolbar buttons on the first request only, so they are kept across postbacks.</summary>
        Protected Overrides Function SaveViewState() As Object
            Dim buttons As New ArrayList()
            For Each bar As Toolbar In Toolbars
                For Each item As ToolbarItem In bar.Items
                    Dim button As ToolbarButton = TryCast(item, ToolbarButton)
                    If button IsNot Nothing Then buttons.Add(New String() {button.ButtonImage, button.Title, button.ScriptBlock})
                Next
            Next
            Return New Pair(MyBase.SaveViewState(), If(buttons.Count = 0, Nothing, buttons))
        End Function

        Protected Overrides Sub LoadViewState(ByVal savedState As Object)
            Dim state As Pair = DirectCast(savedState, Pair)
            MyBase.LoadViewState(state.First)
            If state.Second Is Nothing Then Return
            Dim bar As New Toolbar()
            For Each saved As String() In DirectCast(state.Second, ArrayList)
                bar.Items.Add(New ToolbarButton With {.ButtonImage = saved(0), .Title = saved(1), .ScriptBlock = saved(2)})
            Next
            Toolbars.Clear()
            Toolbars.Add(bar)
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            Dim gutter As String = If(GutterBackColor.IsEmpty, "", " style=""background-color:" & ColorTranslator.ToHtml(GutterBackColor) & """")
            writer.Write("<div" & gutter & ">")
            For Each bar As Toolbar In Toolbars
                For Each item As ToolbarItem In bar.Items
                    Dim button As ToolbarButton = TryCast(item, ToolbarButton)
                    If button IsNot Nothing Then
                        writer.Write("<input type=""button"" value=""" & HttpUtility.HtmlAttributeEncode(button.Title) & """ title=""" &
                                     HttpUtility.HtmlAttributeEncode(button.Title) & """ onclick=""" & HttpUtility.HtmlAttributeEncode(button.ScriptBlock) & """ /> ")
                    End If
                Next
            Next
            writer.Write("</div>")
            MyBase.Render(writer)
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            MyBase.AddAttributesToRender(writer)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.AddAttribute(HtmlTextWriterAttribute.Rows, "20")
            writer.AddAttribute(HtmlTextWriterAttribute.Cols, "80")
            If Not String.IsNullOrEmpty(Language) Then writer.AddAttribute("lang", Language)
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            ' The newline keeps a leading newline of Text, which browsers drop after <textarea>.
            writer.Write(vbLf & HttpUtility.HtmlEncode(Text))
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            Dim posted As String = postCollection(postDataKey)
            If posted Is Nothing OrElse posted = Text Then Return False
            Text = posted
            Return True
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

    End Class

    Public Class Toolbar
        Public ReadOnly Property Items As New List(Of ToolbarItem)
    End Class

    ''' <summary>Base of every toolbar entry.</summary>
    Public MustInherit Class ToolbarItem
    End Class

    ''' <summary>A button of the page's own: Title is its caption, ScriptBlock runs on click.</summary>
    Public Class ToolbarButton
        Inherits ToolbarItem
        Public Property ButtonImage As String
        Public Property Title As String = ""
        Public Property ScriptBlock As String = ""
    End Class

    ' Stock toolbar items: accepted, drawn as nothing.
    Public Class ToolbarSeparator : Inherits ToolbarItem : End Class
    Public Class ParagraphMenu : Inherits ToolbarItem : End Class
    Public Class FontFacesMenu : Inherits ToolbarItem : End Class
    Public Class FontSizesMenu : Inherits ToolbarItem : End Class
    Public Class FontForeColorsMenu : Inherits ToolbarItem : End Class
    Public Class FontForeColorPicker : Inherits ToolbarItem : End Class
    Public Class FontBackColorsMenu : Inherits ToolbarItem : End Class
    Public Class FontBackColorPicker : Inherits ToolbarItem : End Class
    Public Class Print : Inherits ToolbarItem : End Class
    Public Class Preview : Inherits ToolbarItem : End Class
    Public Class Cut : Inherits ToolbarItem : End Class
    Public Class Copy : Inherits ToolbarItem : End Class
    Public Class Paste : Inherits ToolbarItem : End Class
    Public Class Delete : Inherits ToolbarItem : End Class
    Public Class Undo : Inherits ToolbarItem : End Class
    Public Class Redo : Inherits ToolbarItem : End Class
    Public Class Bold : Inherits ToolbarItem : End Class
    Public Class Italic : Inherits ToolbarItem : End Class
    Public Class Underline : Inherits ToolbarItem : End Class
    Public Class StrikeThrough : Inherits ToolbarItem : End Class
    Public Class SuperScript : Inherits ToolbarItem : End Class
    Public Class SubScript : Inherits ToolbarItem : End Class
    Public Class RemoveFormat : Inherits ToolbarItem : End Class
    Public Class JustifyLeft : Inherits ToolbarItem : End Class
    Public Class JustifyRight : Inherits ToolbarItem : End Class
    Public Class JustifyCenter : Inherits ToolbarItem : End Class
    Public Class JustifyFull : Inherits ToolbarItem : End Class
    Public Class BulletedList : Inherits ToolbarItem : End Class
    Public Class NumberedList : Inherits ToolbarItem : End Class
    Public Class Indent : Inherits ToolbarItem : End Class
    Public Class Outdent : Inherits ToolbarItem : End Class
    Public Class CreateLink : Inherits ToolbarItem : End Class
    Public Class Unlink : Inherits ToolbarItem : End Class
    Public Class InsertImage : Inherits ToolbarItem : End Class
    Public Class InsertTable : Inherits ToolbarItem : End Class
    Public Class EditTable : Inherits ToolbarItem : End Class
    Public Class InsertTableRowBefore : Inherits ToolbarItem : End Class
    Public Class InsertTableRowAfter : Inherits ToolbarItem : End Class
    Public Class DeleteTableRow : Inherits ToolbarItem : End Class
    Public Class InsertTableColumnBefore : Inherits ToolbarItem : End Class
    Public Class InsertTableColumnAfter : Inherits ToolbarItem : End Class
    Public Class DeleteTableColumn : Inherits ToolbarItem : End Class
    Public Class InsertRule : Inherits ToolbarItem : End Class
    Public Class InsertDate : Inherits ToolbarItem : End Class
    Public Class InsertTime : Inherits ToolbarItem : End Class
    Public Class SelectAll : Inherits ToolbarItem : End Class

End Namespace

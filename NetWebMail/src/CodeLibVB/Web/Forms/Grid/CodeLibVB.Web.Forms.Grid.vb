#Region " Imports "
Option Explicit On
Imports System
Imports System.Web
Imports System.Drawing
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports NetWebMail.CodeLibVB.Web.UI
Imports Quickwebsoft.Web.UI.WebControls.EventCalendar
#End Region

#Region " CodeLibVB.Web.Forms.Grid "
Namespace CodeLibVB.Web.Forms.Grid

#Region " CodeLibVBGridAttColumn "
	''' <summary>
	''' Cell template that renders one clickable icon per grid row. BindControl uses ImageType to
	''' choose the icon, the alt text and the click script. Inheriting Page supplies the Server
	''' object that builds the query strings.
	''' </summary>
	Public Class CodeLibVBGridAttColumn
		Inherits Page
		Implements ITemplate

		Private _MappingName As String = ""
		''' <summary>
		''' Used as a path prefix for the icon files, not as a format string: "images/" gives
		''' "images/PaperClip.gif".
		''' </summary>
		Private _Format As String = ""
		Private _ImageType As String = ""
		''' <summary>
		''' Folder name that is URL-encoded and passed as the Folder query parameter in every
		''' generated link.
		''' </summary>
		Private _Att1 As String = ""

		''' <summary>
		''' When Att1 is omitted, every link carries an empty Folder parameter.
		''' </summary>
		Sub New(ByVal MappingName As String, ByVal Format As String, ByVal ImageType As String, Optional ByVal Att1 As String = "")
            Me.MappingName = MappingName
			Me.Format = Format
			Me.ImageType = ImageType
			Me.Att1 = Att1
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property Format() As String
			Get
				Return _Format
			End Get
			Set(ByVal Value As String)
				_Format = Value
		  End Set
		End Property

		Public Property ImageType() As String
			Get
				Return _ImageType
			End Get
			Set(ByVal Value As String)
				_ImageType = Value
		  End Set
		End Property

		Public Property Att1() As String
			Get
				Return _Att1
			End Get
			Set(ByVal Value As String)
				_Att1 = Value
		  End Set
		End Property

		''' <summary>
		''' The grid calls this for each item it builds from the template. The image is added empty
		''' and is filled in later by BindControl, when the item data-binds, because the row's data
		''' is only available then.
		''' </summary>
		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			' A CodeLibVBCustomImage is created instead of a plain Image so that the onclick
			' script is rendered without HTML encoding.
			Dim CellImg As System.Web.UI.WebControls.Image = New CodeLibVBCustomImage
			AddHandler CellImg.DataBinding, AddressOf BindControl
			container.Controls.Add(CellImg)
		End Sub

		''' <summary>
		''' Runs during the item's DataBinding. The image's NamingContainer is the DataGridItem, and
		''' its DataItem is cast to DataRowView, so the grid must be bound to a DataView or
		''' DataTable that has a MessageID column.
		''' </summary>
		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)
			' Get the Image control that raised this event.
            Dim MyImage As CodeLibVBCustomImage = CType(sender, CodeLibVBCustomImage)

			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the Image control from the 
			' Container property.
            Dim container As DataGridItem = CType(MyImage.NamingContainer, DataGridItem)

			' Get the DataRowView bound to this item.
			Dim dataRowView As DataRowView = CType(container.DataItem, DataRowView)

            ' Matching is exact and case-sensitive under the default binary string comparison. Any
            ' other ImageType leaves the image with no URL, alt text or click handler.
            Select Case ImageType
				Case "Attachment"
                    MyImage.ImageUrl = Format & "PaperClip.gif"

					' The paper clip URL is always assigned, but the image is shown only when the
					' row's Attachments value equals True.
					If dataRowView.Item("Attachments") = True Then
                        MyImage.Visible = True
					Else
                        MyImage.Visible = False
					End If

                    MyImage.Style.Add("cursor", "hand")
                    MyImage.AlternateText = "View attachments in new window"
                    ' The ID and folder are URL-encoded so they stay valid inside the
                    ' single-quoted script string and the query. OpenNewWindow is a client-side
                    ' function expected on the page, called here with 570 by 450. Returning false
                    ' stops the click from doing anything further.
                    MyImage.Attributes.Add("onclick", "OpenNewWindow('ListAttachments.aspx?Mode=Read&ID=" & Server.UrlEncode(Convert.ToString(dataRowView.Item("MessageID"))) & "&Folder=" & Server.UrlEncode(Att1) & "&ComposeMode=Attachments',570,450);return false;")
				Case "Preview"
					' Read Status is compared with the string "1". Any other value, including 0,
					' shows the unopened letter icon.
					If dataRowView.Item("Read Status") = "1" Then
                        MyImage.ImageUrl = Format & "openedletter.gif"
					Else
                        MyImage.ImageUrl = Format & "letter.gif"
					End If
                    MyImage.Style.Add("cursor", "hand")
                    MyImage.AlternateText = "Open message in the preview panel"
                    ' The page loads into the window or frame named PreviewPane, so repeated
                    ' clicks reuse that target instead of opening new windows.
                    MyImage.Attributes.Add("onclick", "window.open('preview.aspx?ID=" & Server.UrlEncode(Convert.ToString(dataRowView.Item("MessageID"))) & "&Folder=" & Server.UrlEncode(Att1) & "','PreviewPane');return false;")
				Case "Read"
                    MyImage.ImageUrl = Format & "icon_readlaunch.gif"
                    MyImage.AlternateText = "Open message in new window"
                    MyImage.Style.Add("cursor", "hand")
                    ' Uses the same message ID as the preview case, but opens read.aspx in a 570
                    ' by 450 popup.
                    MyImage.Attributes.Add("onclick", "OpenNewWindow('read.aspx?ID=" & Server.UrlEncode(Convert.ToString(dataRowView.Item("MessageID"))) & "&Mode=Compose&Folder=" & Server.UrlEncode(Att1) & "',570,450);return false;")
				' Contact rows reuse the MessageID column as their key.
				Case "ContactPreview"
                    MyImage.ImageUrl = Format & "icon-contact.gif"
                    MyImage.AlternateText = "Open contact details in the preview panel"
                    MyImage.Style.Add("cursor", "hand")
                    MyImage.Attributes.Add("onclick", "window.open('preview.aspx?ID=" & Server.UrlEncode(Convert.ToString(dataRowView.Item("MessageID"))) & "&Folder=" & Server.UrlEncode(Att1) & "','PreviewPane');return false;")
				Case "ContactRead"
                    MyImage.ImageUrl = Format & "icon_readlaunch.gif"
                    MyImage.AlternateText = "Open contact details in a new window"
                    MyImage.Style.Add("cursor", "hand")
                    ' Contacts open for editing in compose.aspx with Mode=Edit, not in read.aspx.
                    MyImage.Attributes.Add("onclick", "OpenNewWindow('compose.aspx?ID=" & Server.UrlEncode(Convert.ToString(dataRowView.Item("MessageID"))) & "&Mode=Edit&Folder=" & Server.UrlEncode(Att1) & "',570,450);return false;")

            End Select

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridCheckBoxColumn "
	''' <summary>
	''' Template for a row-selection checkbox that carries the row's key, so the selected rows can
	''' be identified after a postback.
	''' </summary>
	Public Class CodeLibVBGridCheckBoxColumn
		Implements ITemplate

		Private _MappingName As String

		Sub New(ByVal MappingName As String)
			Me.MappingName = MappingName
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
			End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellCheckBox As New CheckBox
			AddHandler CellCheckBox.DataBinding, AddressOf BindControl
			container.Controls.Add(CellCheckBox)
		End Sub

		''' <summary>
		''' Runs when the grid item data-binds, after InstantiateIn has added the checkbox to the
		''' cell.
		''' </summary>
		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)
			' Get the CheckBox control that raised this event.
			Dim MyCheckBox As CheckBox = CType(sender, CheckBox)
			' Added to SetPersisting EnableViewState set to TRUE
			MyCheckBox.EnableViewState = True

			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the CheckBox control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyCheckBox.NamingContainer, DataGridItem)

			' DataItem is a DataRowView only when the grid source is a DataView or DataTable, and
			' the column named by MappingName must exist in it.
			Dim dataRowView As DataRowView = CType(container.DataItem, DataRowView)

            ' Every row uses the same ID. The DataGridItem naming container keeps the rendered IDs
            ' unique, so each row's box can be found with FindControl("SelectThis").
            MyCheckBox.ID = "SelectThis"
            ' The key is always stored in an attribute named MessageID, whatever MappingName is.
            ' CStr throws on a DBNull key.
            MyCheckBox.Attributes.Add("MessageID", CStr(dataRowView.Item(MappingName)))

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridDateLabelColumn "
	''' <summary>
	''' Template for a date cell that formats the bound value and opens the message in the preview
	''' pane when clicked.
	''' </summary>
	Public Class CodeLibVBGridDateLabelColumn
		Inherits Page
		Implements ITemplate

		Private _MappingName As String = ""
		Private _RelativeFolderPath As String = ""
		''' <summary>
		''' A .NET DateTime format string. An empty value selects the default layout.
		''' </summary>
		Private _Format As String = ""

		Sub New(ByVal MappingName As String, ByVal RelativeFolderPath As String, ByVal Format As String)
			Me.MappingName = MappingName
			Me.RelativeFolderPath = RelativeFolderPath
			Me.Format = Format
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property RelativeFolderPath() As String
			Get
				Return _RelativeFolderPath
			End Get
			Set(ByVal Value As String)
				_RelativeFolderPath = Value
		  End Set
		End Property

		Public Property Format() As String
			Get
				Return _Format
			End Get
			Set(ByVal Value As String)
				_Format = Value
		  End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellLabel As New CodeLibVBCustomLabel
			AddHandler CellLabel.DataBinding, AddressOf BindControl
			container.Controls.Add(CellLabel)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)

            Dim MyLabel As CodeLibVBCustomLabel = CType(sender, CodeLibVBCustomLabel)
			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the Label control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyLabel.NamingContainer, DataGridItem)

			' With a custom format, any conversion or formatting exception is caught, and the
			' label is left blank.
			If Format <> "" Then
				Try
					MyLabel.Text = CType(DataBinder.Eval(container.DataItem, MappingName), DateTime).ToString(Format)
				Catch
				End Try
			Else
				' The default pattern uses a 12-hour clock without AM/PM, so 14:05 on 7 March
				' gives "02:05 Mar 07". There is no Try here, so a null or non-date value throws.
				MyLabel.Text = CType(DataBinder.Eval(container.DataItem, MappingName), DateTime).ToString("hh:mm MMM dd")
			End If

			MyLabel.Style.Add("cursor", "hand")
			' The tooltip is HTML-encoded here because CodeLibVBCustomLabel writes ToolTip
			' straight into the title attribute.
			MyLabel.ToolTip = Server.HtmlEncode(CType(DataBinder.Eval(container.DataItem, MappingName), String))
			' The row must also have a MessageID column. RelativeFolderPath becomes the Folder
			' parameter.
			Dim link As String = "window.open('preview.aspx?ID=" & Server.UrlEncode(Convert.ToString(DataBinder.Eval(container.DataItem, "MessageID"))) & "&Folder=" & Server.UrlEncode(RelativeFolderPath) & "','PreviewPane');return false;"
            MyLabel.Attributes.Add("onclick", link)

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridLabelColumn "
	''' <summary>
	''' Template for a plain text cell with the same click-to-preview behaviour as the date column.
	''' </summary>
	Public Class CodeLibVBGridLabelColumn
		Inherits Page
		Implements ITemplate

		Private _MappingName As String = ""
		Private _RelativeFolderPath As String = ""
		Private _Format As String = ""

		Sub New(ByVal MappingName As String, ByVal RelativeFolderPath As String, ByVal Format As String)
			Me.MappingName = MappingName
			Me.RelativeFolderPath = RelativeFolderPath
			Me.Format = Format
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property RelativeFolderPath() As String
			Get
				Return _RelativeFolderPath
			End Get
			Set(ByVal Value As String)
				_RelativeFolderPath = Value
		  End Set
		End Property

		Public Property Format() As String
			Get
				Return _Format
			End Get
			Set(ByVal Value As String)
				_Format = Value
		  End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellLabel As New CodeLibVBCustomLabel
			AddHandler CellLabel.DataBinding, AddressOf BindControl
			container.Controls.Add(CellLabel)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)

            Dim MyLabel As CodeLibVBCustomLabel = CType(sender, CodeLibVBCustomLabel)
			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the Label control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyLabel.NamingContainer, DataGridItem)

			' DBNull is checked first because converting it with CType to String would throw.
			If DataBinder.Eval(container.DataItem, MappingName) Is DBNull.Value Then
                MyLabel.Text = ""
			Else
                ' The text is encoded here because CodeLibVBCustomLabel writes Text into the page
                ' without encoding it.
                MyLabel.Text = Server.HtmlEncode(CType(DataBinder.Eval(container.DataItem, MappingName), String))
			End If

			MyLabel.Style.Add("cursor", "hand")
			' Convert.ToString turns DBNull into an empty string, so the tooltip needs no null
			' check.
			MyLabel.ToolTip = Server.HtmlEncode(Convert.ToString(DataBinder.Eval(container.DataItem, MappingName)))
			Dim link As String = "window.open('preview.aspx?ID=" & Server.UrlEncode(Convert.ToString(DataBinder.Eval(container.DataItem, "MessageID"))) & "&Folder=" & Server.UrlEncode(RelativeFolderPath) & "','PreviewPane');return false;"
            MyLabel.Attributes.Add("onclick", link)

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridLinkLabelColumn "
	''' <summary>
	''' Template for a hyperlink cell whose target is NavigateURL followed directly by the escaped
	''' cell value. NavigateURL is a raw prefix with nothing added between it and the value.
	''' </summary>
	Public Class CodeLibVBGridLinkLabelColumn
		Implements ITemplate

		Private _MappingName As String = ""
		Private _NavigateURL As String = ""

		Sub New(ByVal MappingName As String, ByVal NavigateURL As String)
			Me.MappingName = MappingName
			Me.NavigateURL = NavigateURL
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property NavigateURL() As String
			Get
				Return _NavigateURL
			End Get
			Set(ByVal Value As String)
				_NavigateURL = Value
		  End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellLabel As New HyperLink
			AddHandler CellLabel.DataBinding, AddressOf BindControl
			container.Controls.Add(CellLabel)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)
			' Get the HyperLink control that raised this event.
			Dim MyLabel As HyperLink = CType(sender, HyperLink)

			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the HyperLink control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyLabel.NamingContainer, DataGridItem)

			' CType to String throws if the value is DBNull.
			Dim Value As String = CType(DataBinder.Eval(container.DataItem, MappingName), String)
			MyLabel.Text = HttpUtility.HtmlEncode(Value)
			MyLabel.NavigateUrl = NavigateURL & Replace(Uri.EscapeDataString(Value), "%40", "@")

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridPictureColumn "
	''' <summary>
	''' Template that assigns a byte-array column to the Picture property of a CodeLibVBPicture
	''' control.
	''' </summary>
	Public Class CodeLibVBGridPictureColumn
		Implements ITemplate

		Private _MappingName As String

		Sub New(ByVal MappingName As String)
			Me.MappingName = MappingName
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
			End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellPicture As New CodeLibVBPicture
			AddHandler CellPicture.DataBinding, AddressOf BindControl
			container.Controls.Add(CellPicture)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)
			' Get the System.Web.UI.WebControls.DataGridItem that
			' contains the image control from the Container property
            Dim CellPicture As CodeLibVBPicture = CType(sender, CodeLibVBPicture)
			Dim container As DataGridItem = CType(CellPicture.NamingContainer, DataGridItem)

			' The column must hold Byte() data; a DBNull value makes the cast throw.
			CellPicture.Picture = CType(DataBinder.Eval(container.DataItem, MappingName), Byte())
		End Sub

	End Class
#End Region

#Region " CodeLibVBGridSizeColumn "
	''' <summary>
	''' Template for a size cell that shows the stored byte count rounded to kilobytes.
	''' </summary>
	Public Class CodeLibVBGridSizeColumn
		Inherits Page
		Implements ITemplate

		Private _MappingName As String = ""
		Private _RelativeFolderPath As String = ""
          
		Sub New(ByVal MappingName As String, ByVal RelativeFolderPath As String)
			Me.MappingName = MappingName
			Me.RelativeFolderPath = RelativeFolderPath
		End Sub
 
		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property RelativeFolderPath() As String
			Get
				Return _RelativeFolderPath
			End Get
			Set(ByVal Value As String)
				_RelativeFolderPath = Value
		  End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim CellLabel As New CodeLibVBCustomLabel
			AddHandler CellLabel.DataBinding, AddressOf BindControl
			container.Controls.Add(CellLabel)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)

            Dim MyLabel As CodeLibVBCustomLabel = CType(sender, CodeLibVBCustomLabel)
			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the Label control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyLabel.NamingContainer, DataGridItem)
                
            ' The division is late-bound and produces a Double, and Math.Round rounds halves to
            ' even. So 1536 bytes gives 1.5 and shows "2KB", 2560 gives 2.5 and also shows "2KB",
            ' and anything up to 512 bytes shows "0KB".
            MyLabel.Text = Math.Round(DataBinder.Eval(container.DataItem, MappingName) / 1024) & "KB"

			MyLabel.Style.Add("cursor", "hand")
			' The tooltip keeps the exact byte count.
			MyLabel.ToolTip = CType(DataBinder.Eval(container.DataItem, MappingName), String)
            MyLabel.Attributes.Add("onclick", "window.open('preview.aspx?ID=" & Server.UrlEncode(Convert.ToString(DataBinder.Eval(container.DataItem, "MessageID"))) & "&Folder=" & Server.UrlEncode(RelativeFolderPath) & "','PreviewPane');return false;")

		End Sub

	End Class
#End Region

#Region " CodeLibVBGridTextBoxColumn "
	''' <summary>
	''' Template for an editable text box in each row, optionally with a fixed pixel width.
	''' </summary>
	Public Class CodeLibVBGridTextBoxColumn
		Implements ITemplate

		Private _MappingName As String = ""
		Private _Format As String = ""
		''' <summary>
		''' A value of 0 means no width is applied.
		''' </summary>
		Private _Width As Integer = 0

		''' <summary>
		''' This overload leaves Width at 0.
		''' </summary>
		Sub New(ByVal MappingName As String, ByVal Format As String)
			Me.MappingName = MappingName
			Me.Format = Format
		End Sub

		Sub New(ByVal MappingName As String, ByVal Format As String, ByVal Width As Integer)
			Me.MappingName = MappingName
			Me.Format = Format
			Me.Width = Width
		End Sub

		Public Property MappingName() As String
			Get
				Return _MappingName
			End Get
			Set(ByVal Value As String)
				_MappingName = Value
		  End Set
		End Property

		Public Property Format() As String
			Get
				Return _Format
			End Get
			Set(ByVal Value As String)
				_Format = Value
		  End Set
		End Property

		Public Property Width() As Integer
			Get
				Return _Width
			End Get
			Set(ByVal Value As Integer)
				_Width = Value
		  End Set
		End Property

		Public Overridable Sub InstantiateIn(ByVal container As Control) Implements ITemplate.InstantiateIn
			Dim Cell As New TextBox
			AddHandler Cell.DataBinding, AddressOf BindControl
			container.Controls.Add(Cell)
		End Sub

		Sub BindControl(ByVal sender As Object, ByVal e As EventArgs)
			' Get the TextBox control that raised this event.
			Dim MyTextBox As TextBox = CType(sender, TextBox)

			' Retrieve the System.Web.UI.WebControls.DataGridItem
			' that contains the TextBox control from the 
			' Container property.
			Dim container As DataGridItem = CType(MyTextBox.NamingContainer, DataGridItem)

            ' The text box is refilled from the data on every bind, which replaces any user input
            ' if the grid is rebound before that input is read.
            MyTextBox.Text = CType(DataBinder.Eval(container.DataItem, MappingName), String)
			If Width > 0 Then
                ' Unit(Integer) creates a pixel unit, so 120 renders as 120px.
                MyTextBox.Width = New Unit(Width)
			End If
		End Sub

	End Class
#End Region

End Namespace
#End Region

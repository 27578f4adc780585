' Renders an image supplied as raw bytes. It decodes the bytes with System.Drawing, saves them as
' a JPEG file in a temporary folder under the current request's folder, and points the inherited
' ImageUrl at that file. Assigning Picture does all the work: it either resets the control to its
' invalid-image text or writes a new file and then removes files older than an hour from the
' folder. The control keeps only the bytes and two text settings, and rendering is left to the
' base Image. ReadOnly and MaxLength return fixed values and discard whatever is assigned to them.
Imports System.IO
Imports System.ComponentModel
Imports System.Web.UI

Namespace CodeLibVB.Web.Forms
    <DefaultProperty("InvalidImageText"), ToolboxData("<{0}:CodeLibVBPicture runat=server></{0}:CodeLibVBPicture>")> Public Class CodeLibVBPicture
        Inherits System.Web.UI.WebControls.Image

        Public Sub New()
            MyBase.New()
        End Sub

        ' =========================================================================
        ' PRIVATE MEMBER VARIABLES 
        ' =========================================================================

        Private _InvalidImageText As String = "Invalid Image"

        ''' <summary>
        ''' Set to the incoming bytes only after the JPEG file has been written and ImageUrl
        ''' updated; reset to Nothing on every failure path.
        ''' </summary>
        Private _Picture() As Byte
        ''' <summary>
        ''' Directory name, mapped relative to the current request's folder.
        ''' </summary>
        Private _TempImageDirectory As String = "TempImages"

        ' =========================================================================
        ' EVENT HANDLER OVERRIDES
        ' =========================================================================

        Protected Overrides Sub Render(ByVal output As System.Web.UI.HtmlTextWriter)
            MyBase.Render(output)
        End Sub

        ' =========================================================================
        ' PROPERTY OVERRIDES 
        ' =========================================================================

        <Browsable(False), Description("Returns a reference to the picture (in the form of a byte array)."), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads Property Picture() As Byte()
            Get
                Return _Picture
            End Get
            Set(ByVal Value() As Byte)

                Dim oStream As MemoryStream = Nothing
                Dim oDirectoryInfo As DirectoryInfo
                Dim sTempPath As String
                Dim oBitmap As System.Drawing.Bitmap

                ' Nothing clears the picture: the alt text becomes InValidImageText and the empty
                ' ImageUrl leaves no file reference.
                If Value Is Nothing Then

                    Me.AlternateText = InValidImageText
                    Me.ImageUrl = ""
                    _Picture = Nothing

                Else

                    Try

                        oStream = New MemoryStream(Value)
                        ' Constructing the Bitmap is what checks the bytes: data that is not a
                        ' readable image throws here and lands in the Catch, which resets the
                        ' control exactly as for Nothing.
                        oBitmap = New System.Drawing.Bitmap(oStream)

                        oDirectoryInfo = New DirectoryInfo(Context.Server.MapPath(TempImageDirectory))
                        ' The file name is DateTime.Now in the server culture's default format,
                        ' with backslashes, slashes, dashes, spaces and colons removed, plus .jpg,
                        ' so names vary with culture and change no faster than the formatted time
                        ' does.
                        sTempPath = Path.Combine(oDirectoryInfo.FullName, DateTime.Now.ToString.Replace("\", "").Replace("/", "").Replace("-", "").Replace(" ", "").Replace(":", "") & ".jpg")

                        Dim oFileInfo As FileInfo = New FileInfo(sTempPath)

                        ' If a file with that name exists, the name is rebuilt from the clock
                        ' until it differs, so a second picture within the same formatted time
                        ' waits in this loop until the timestamp moves on.
                        While oFileInfo.Exists

                            sTempPath = Path.Combine(oDirectoryInfo.FullName, DateTime.Now.ToString.Replace("\", "").Replace("/", "").Replace("-", "").Replace(" ", "").Replace(":", "") & ".jpg")
                            oFileInfo = New FileInfo(sTempPath)

                        End While

                        ' Creating the directory only after the name is chosen does nothing when
                        ' it already exists, and gives Save a folder on first use.
                        oDirectoryInfo.Create()
                        oBitmap.Save(sTempPath, System.Drawing.Imaging.ImageFormat.Jpeg)
                        ' The URL is built from the relative directory setting, not the mapped
                        ' physical path, so it resolves against the same request folder that
                        ' MapPath used.
                        Me.ImageUrl = TempImageDirectory & "/" & Path.GetFileName(sTempPath)
                        _Picture = Value

                        ' Cleanup runs only after a successful save and works on the same folder.
                        Call DeleteOldImages(oDirectoryInfo)

                    Catch ex As Exception

                        Me.AlternateText = InValidImageText
                        Me.ImageUrl = ""
                        _Picture = Nothing

                    Finally

                        ' The stream and bitmap are released whether or not the save succeeded;
                        ' the written file does not depend on them.
                        oStream.Close()
                        If Not oBitmap Is Nothing Then oBitmap.Dispose()

                    End Try

                End If

            End Set
        End Property

        ''' <summary>
        ''' Deletes files in the folder whose creation time is more than one hour before the moment
        ''' the sweep started; any exception ends the sweep silently, so files not yet reached
        ''' remain until a later call.
        ''' </summary>
        Private Sub DeleteOldImages(ByRef dir As DirectoryInfo)

            Try

                Dim filelist() As FileInfo = dir.GetFiles()
                Dim i As Integer = 0
                Dim oTimeSpan As TimeSpan
                Dim dt As DateTime
                dt = DateTime.Now

                For i = 0 To filelist.GetLength(0)

                    oTimeSpan = dt.Subtract(filelist(i).CreationTime)

                    If oTimeSpan.TotalHours > 1 Then
                        filelist(i).Delete()
                    End If

                Next
            Catch

            End Try

        End Sub

        <Category("Appearance"), DefaultValue("Invalid Image"), Description("Text displayed if image is invalid."), Bindable(True)> Public Property InValidImageText() As String
            Get
                Return _InvalidImageText
            End Get
            Set(ByVal Value As String)
                _InvalidImageText = Value
            End Set
        End Property

        <Category("Appearance"), DefaultValue("TempImages"), Description("Temporary directory where images are placed before rendering."), Bindable(False)> Public Property TempImageDirectory() As String
            Get
                Return _TempImageDirectory
            End Get
            Set(ByVal Value As String)
                _TempImageDirectory = Value
            End Set
        End Property

        ''' <summary>
        ''' Always reports True, is hidden from the designer, and ignores assignment.
        ''' </summary>
        <Browsable(False), DefaultValue(True), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads Property [ReadOnly]() As Boolean
            Get
                Return True
            End Get
            Set(ByVal Value As Boolean)

            End Set
        End Property

        ''' <summary>
        ''' Always reports 0 and ignores assignment.
        ''' </summary>
        <Browsable(False), DefaultValue(0), DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)> Public Overloads Property [MaxLength]() As Integer
            Get
                Return 0
            End Get
            Set(ByVal Value As Integer)

            End Set
        End Property


    End Class
End Namespace

Imports System.Data
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports NetWebMail.CodeLibVB.Web.Forms.Grid
Imports Xunit

''' <summary>
''' CodeLibVB's grid template columns, which no page of the site uses: a DataGrid bound with them
''' renders a message row's cells.
''' </summary>
Public Class CodeLibVBTests

    ''' <summary>
    ''' Builds a one-row table with a column for each kind of template, binds it to a DataGrid
    ''' through template columns, then renders every cell of that row and checks the HTML each
    ''' template produced.
    ''' </summary>
    <Fact>
    Public Sub GridTemplateColumnsRenderTheRowsCells()
        Dim oTable As New DataTable
        Dim oGrid As New DataGrid

        oTable.Columns.Add("MessageID")
        oTable.Columns.Add("Subject")
        oTable.Columns.Add("From")
        ' Received, Size, Attachments and Photo are given real types so that the templates get a
        ' DateTime, an Integer, a Boolean and a byte array rather than strings.
        oTable.Columns.Add("Received", GetType(DateTime))
        oTable.Columns.Add("Size", GetType(Integer))
        oTable.Columns.Add("Attachments", GetType(Boolean))
        oTable.Columns.Add("Read Status")
        oTable.Columns.Add("Photo", GetType(Byte()))
        ' The ID holds a space and a dot, and the subject holds angle brackets, so the asserts
        ' below can see URL encoding (the space becomes "+") and HTML encoding at work.
        oTable.Rows.Add("A 1.MAI", "<Budget>", "ann@example.com", New DateTime(2024, 3, 5, 22, 7, 0), 3072, True, "0", New Byte() {1, 2})

        ' With generated columns off, the grid holds only the template columns added below, so
        ' cell i of the row comes from template i of the array.
        oGrid.AutoGenerateColumns = False
        ' The order of this array fixes the cell indexes the asserts use, 0 to 8. "From" feeds two
        ' templates, a mailto link and a text box.
        For Each oTemplate As ITemplate In New ITemplate() {New CodeLibVBGridCheckBoxColumn("MessageID"), _
                New CodeLibVBGridAttColumn("Attachments", "skin/", "Attachment", "Inbox"), New CodeLibVBGridAttColumn("Read Status", "skin/", "Preview", "Inbox"), _
                New CodeLibVBGridLabelColumn("Subject", "Inbox", ""), New CodeLibVBGridDateLabelColumn("Received", "Inbox", ""), _
                New CodeLibVBGridSizeColumn("Size", "Inbox"), New CodeLibVBGridLinkLabelColumn("From", "mailto:"), _
                New CodeLibVBGridTextBoxColumn("From", "", 200), New CodeLibVBGridPictureColumn("Photo")}
            ' A DataGrid takes templates only through a TemplateColumn; the ItemTemplate is
            ' instantiated into each item's cell during DataBind.
            Dim oColumn As New TemplateColumn
            oColumn.ItemTemplate = oTemplate
            oGrid.Columns.Add(oColumn)
        Next
        ' A current HttpContext, with a fake request and a response that writes to a StringWriter,
        ' exists only while DataBind runs, and it is reset to Nothing right after so that it does
        ' not carry over into other code on the thread.
        HttpContext.Current = New HttpContext(New HttpRequest("", "http://localhost/MEWebMail/", ""), New HttpResponse(New IO.StringWriter))
        oGrid.DataSource = oTable.DefaultView
        oGrid.DataBind()
        HttpContext.Current = Nothing

        ' Items(0) is the single data row, and each of its cells is rendered on its own with
        ' Render.
        Dim sCells() As String = oGrid.Items(0).Cells.Cast(Of TableCell).Select(Function(c) Render(c)).ToArray()
        ' This is a regex because the check box's id carries prefixes that the grid's naming
        ' containers add around "SelectThis".
        Assert.Matches("<span MessageID=""A 1\.MAI""><input id=""\w*SelectThis\w*"" type=""checkbox""", sCells(0))
        ' The True in Attachments gives the paper-clip image, whose click opens the attachment
        ' list for this ID and folder in a 570 by 450 window.
        Assert.Contains("onclick=""OpenNewWindow('ListAttachments.aspx?Mode=Read&ID=A+1.MAI&Folder=Inbox&ComposeMode=Attachments',570,450);return false;"" src=""skin/PaperClip.gif""", sCells(1))
        Assert.Contains("window.open('preview.aspx?ID=A+1.MAI&Folder=Inbox','PreviewPane');return false;"" src=""skin/letter.gif"" alt=""Open message in the preview panel""", sCells(2))
        ' The subject is HTML-encoded both in the title attribute and in the text, and a click
        ' opens the message in the preview pane.
        Assert.Contains("<span title=""&lt;Budget&gt;"" style=""cursor:hand;"" onclick=""window.open('preview.aspx?ID=A+1.MAI&Folder=Inbox','PreviewPane');return false;"">&lt;Budget&gt;</span>", sCells(3))
        ' The row's 22:07 shows as 10:07, so the time uses a twelve-hour clock with no AM/PM
        ' marker, followed by a month abbreviation and a two-digit day.
        Assert.Contains(">10:07 Mar 05</span>", sCells(4))
        ' The size is shown in kilobytes: 3072 / 1024 = 3, giving "3KB".
        Assert.Contains(">3KB</span>", sCells(5))
        Assert.Contains("<a href=""mailto:ann@example.com"">ann@example.com</a>", sCells(6))
        ' The 200 passed to the template becomes the style width in pixels. The input's name is
        ' generated by the grid, so only its shape is matched.
        Assert.Matches("<input type=""text"" value=""ann@example.com"" name=""[^""]+"" style=""width:200px;"" />", sCells(7))
        ' The two bytes {1, 2} are not an image, so the picture cell falls back to the "Invalid
        ' Image" alternate text.
        Assert.Contains("alt=""Invalid Image""", sCells(8))
    End Sub

    ''' <summary>
    ''' A page of the test's own, put in a folder below the site's root for the length of the test,
    ''' gives the picture control a JPEG's bytes.
    ''' </summary>
    <Fact>
    Public Sub PictureIsServedFromTempImages()
        ' The folder lies inside the site's web folder so that the page written into it is served
        ' by the running site.
        Dim sFolder As String = IO.Path.Combine(Site.RootFolder, "NetWebMail", "web", "PictureTest")
        Dim oJpeg As New IO.MemoryStream
        ' Saving a real 4 by 4 bitmap gives genuine JPEG bytes for the control to accept.
        Using oBitmap As New Drawing.Bitmap(4, 4)
            oBitmap.Save(oJpeg, Drawing.Imaging.ImageFormat.Jpeg)
        End Using
        IO.Directory.CreateDirectory(sFolder)
        IO.File.WriteAllBytes(IO.Path.Combine(sFolder, "PictureTest.jpg"), oJpeg.ToArray())
        ' The page builds three picture controls: p gets the JPEG; q gets it and then null; r gets
        ' it and then three bytes that are no image. The literal at the end reports whether r kept
        ' a picture after the bad bytes.
        IO.File.WriteAllText(IO.Path.Combine(sFolder, "PictureTest.aspx"), "<%@ Page Language=""C#"" %><script runat=""server"">protected override void OnLoad(EventArgs e) { " & _
            "var p = new NetWebMail.CodeLibVB.Web.Forms.CodeLibVBPicture(); Controls.Add(p); p.Picture = System.IO.File.ReadAllBytes(MapPath(""PictureTest.jpg"")); " & _
            "var q = new NetWebMail.CodeLibVB.Web.Forms.CodeLibVBPicture(); Controls.Add(q); q.Picture = p.Picture; q.Picture = null; " & _
            "var r = new NetWebMail.CodeLibVB.Web.Forms.CodeLibVBPicture(); Controls.Add(r); r.Picture = p.Picture; r.Picture = new byte[] { 1, 2, 3 }; " & _
            "Controls.Add(new LiteralControl(r.Picture == null ? ""cleared"" : ""kept"")); }</script>")
        Try
            Dim sPage As String = New Browser().Request("PictureTest/PictureTest.aspx")
            Dim sSrc As String = Regex.Match(sPage, "<img src=""([^""]+)""").Groups(1).Value
            ' The src is relative to the page, and points to a file with a .jpg extension in a
            ' TempImages folder.
            Assert.Matches("^TempImages/\w+\.jpg$", sSrc)
            ' A picture set to nothing or to bytes that are no image shows the alternate text alone.
            Assert.Equal(1, Regex.Matches(sPage, "TempImages/").Count)
            ' Exactly two controls, q and r, fall back to the alternate text, so neither one keeps
            ' the earlier JPEG.
            Assert.Equal(2, Regex.Matches(sPage, "alt=""Invalid Image""").Count)
            ' "cleared" means that setting bytes that are no image made r.Picture read back as
            ' Nothing, not as the JPEG it held before.
            Assert.EndsWith("cleared", sPage.TrimEnd())
            Using oClient As New Net.WebClient
                ' Because the src is relative, it is resolved against the test page's folder, so
                ' the image is fetched from the site itself.
                oClient.DownloadData(Site.Url & "PictureTest/" & sSrc)
                Assert.Equal("image/jpeg", oClient.ResponseHeaders("Content-Type"))
            End Using
        Finally
            ' Deleting the folder recursively removes the page, the JPEG and the TempImages files
            ' created below it, even when an assert has failed.
            IO.Directory.Delete(sFolder, True)
        End Try
    End Sub

    ''' <summary>
    ''' Renders a control, and all of its children, to a string through an HtmlTextWriter over a
    ''' StringWriter.
    ''' </summary>
    Private Shared Function Render(ByVal oControl As Control) As String
        Dim oWriter As New IO.StringWriter
        oControl.RenderControl(New HtmlTextWriter(oWriter))
        Return oWriter.ToString()
    End Function

End Class

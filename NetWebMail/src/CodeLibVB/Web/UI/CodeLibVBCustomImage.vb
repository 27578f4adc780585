Imports System.Web.UI
Namespace CodeLibVB.Web.UI

''' <summary>
''' Image control that writes its own img tag. Only onclick is left unencoded, so the quotes in the
''' JavaScript survive, while every other attribute is HTML-encoded.
''' </summary>
Public Class CodeLibVBCustomImage
    Inherits System.Web.UI.WebControls.Image
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        Dim x As IEnumerator = Attributes.Keys.GetEnumerator()

        writer.Write("<img ")
        While x.MoveNext()
            Dim s As String = CStr(x.Current)
            If s = "onclick" Then
                writer.WriteAttribute(s, Attributes(s), False)
            Else
                writer.WriteAttribute(s, Attributes(s), True)
            End If
            RenderChildren(writer)
        End While

        ' ImageUrl and AlternateText are written as given, without encoding.
        writer.Write(" src=""" + ImageUrl + """")
        writer.Write(" alt=""" + AlternateText + """")
        writer.Write(" border=""0""")
        writer.Write("/>")

    End Sub
End Class

End Namespace

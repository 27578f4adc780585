Imports System.Web.UI
Namespace CodeLibVB.Web.UI

''' <summary>
''' Label that writes its own span tag. ToolTip and Text are left unencoded, so callers must
''' HTML-encode both before assigning them.
''' </summary>
Public Class CodeLibVBCustomLabel
    Inherits System.Web.UI.WebControls.Label
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)

        Dim x As IEnumerator = Attributes.Keys.GetEnumerator()

        writer.Write("<span title=""" + ToolTip + """")

        While x.MoveNext()
            Dim s As String = CStr(x.Current)
            ' Only onclick is written raw, so the quotes in its script stay intact.
            If s = "onclick" Then
                writer.WriteAttribute(s, Attributes(s), False)
            Else
                writer.WriteAttribute(s, Attributes(s), True)
            End If
        End While

        writer.Write(">")
        RenderChildren(writer)
        writer.Write(Text + "</span>")

    End Sub
End Class
End Namespace

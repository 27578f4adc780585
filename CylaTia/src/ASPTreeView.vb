''' <summary>
''' The folder tree of the enterprise pages. Nodes are added through Nodes; Show writes them to
''' the response given to RunWithinCOM as nested lists, each node with its image and text, and its
''' children hidden unless one of them is flagged EnsureVisible. Clicking a node's image shows or hides them.
''' </summary>
Public Class ASPTreeView

    Public Enum ASPCCTreeRelationship
        tvwFirst = 0
        tvwLast = 1
        tvwNext = 2
        tvwPrevious = 3
        tvwChild = 4
    End Enum

    Public Enum ASPCCTreeLineStyle
        ASPC_TREE_LINES_NONE = 0
        ASPC_TREE_LINES_DOTTED = 1
    End Enum

    Public Enum ASPCCTreeStyle
        TREE_STYLE_PLUS = 0
        TREE_STYLE_MACHINTOSH_PLUS = 1
    End Enum

    Public LicenseKey As String
    Public CSS_Class As String
    Public ImagePath As String
    Public LineStyle As ASPCCTreeLineStyle
    Public Style As ASPCCTreeStyle
    Public PathSeparator As String
    Public ExpandAll As Boolean
    Public UpLevelClientTree As Boolean
    Public CancelBrowserChecks As Boolean
    Public ReadOnly Nodes As New ASPNodes

    Private m_Response As System.Web.HttpResponse

    Public Sub RunWithinCOM(ByVal Request As System.Web.HttpRequest, ByVal Response As System.Web.HttpResponse)
        m_Response = Response
    End Sub

    Public Sub Show()
        m_Response.Write(RenderChildren(Nothing, "class=""" & CSS_Class & """"))
    End Sub

    Private Function RenderChildren(ByVal Parent As ASPNode, ByVal Attributes As String) As String
        Dim oNode As ASPNode
        Dim sItems As String = ""
        Dim sImage As String
        Dim oChild As ASPNode
        Dim bOpen As Boolean

        For Each oNode In Nodes
            If oNode.Parent Is Parent Then
                ' EnsureVisible (the same flag as Expanded) on a child opens this node's list.
                bOpen = ExpandAll
                For Each oChild In Nodes
                    If oChild.Parent Is oNode And oChild.EnsureVisible Then bOpen = True
                Next
                sImage = oNode.Image
                If bOpen And Len(oNode.ExpandedImage) > 0 Then sImage = oNode.ExpandedImage
                sItems = sItems & "<li>"
                If Len(sImage) > 0 Then
                    sItems = sItems & "<img src=""" & ImagePath & sImage & """ onclick=""var u=this.parentNode.lastChild;if(u.tagName=='UL')u.style.display=u.style.display?'':'none'"">"
                End If
                If Len(oNode.URL) > 0 Then
                    sItems = sItems & "<a href=""" & oNode.URL & """ target=""" & oNode.Target & """ title=""" & oNode.ToolTipText & """>" & oNode.Text & "</a>"
                Else
                    sItems = sItems & oNode.Text
                End If
                If oNode.Children > 0 Then
                    sItems = sItems & RenderChildren(oNode, IIf(bOpen, "", "style=""display:none"""))
                End If
                sItems = sItems & "</li>"
            End If
        Next

        If Len(sItems) = 0 Then Return ""
        Return "<ul " & Attributes & ">" & sItems & "</ul>"
    End Function

End Class

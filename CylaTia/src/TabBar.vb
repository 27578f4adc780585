''' <summary>
''' Renders a row of tabs as nested HTML tables from the titles and URLs registered through AddNode.
''' Show writes the outer tables and asks GetTabHTML for each position in order. Each position emits
''' the image joining it to its left neighbour, chosen by where SelectedIndex sits, and the last
''' position also closes the row.
''' </summary>
Public Class TabBar
    Public UseSubmitFunction As Boolean
    Public TabOffEndGraphic As String
    Public TabBGEndGraphic As String
    Public TabOffStartGraphic As String
    Public TabOffToOnGraphic As String
    Public TabOnBGGraphic As String
    Public TabOffBGGraphic As String
    Public TabOnStartGraphic As String
    Public TabOnEndGraphic As String
    Public TabOffToOffGraphic As String
    Public TabOnToOffGraphic As String
    Public SelectedIndex As Integer
    Private Titles As New Collection
    Private URLs As New Collection

    ''' <summary>
    ''' The UseSubmit argument always overwrites UseSubmitFunction, so setting that field directly
    ''' before Show has no effect; omitting the argument gives plain href links.
    ''' </summary>
    Public Function Show(Optional ByVal UseSubmit As Boolean = False) As String
        'Function over-rides all others in terms or selected index.
        UseSubmitFunction = UseSubmit

        Dim sTabs As String, lCount As Long
        sTabs = sTabs & "<TABLE NOWRAP background=""" & TabBGEndGraphic & """ width=100% CELLPADDING=0 CELLSPACING=0 BORDER=0><TR NOWRAP><TD NOWRAP class=ME_TabbarBackground><TABLE NOWRAP class=ME_Tabbar NAME='TabBar' CELLPADDING=0 CELLSPACING=0 BORDER=0><TR NOWRAP>"

        ' With no tabs registered, only the empty outer tables are returned.
        If Titles.Count > 0 Then
            For lCount = 1 To Titles.Count
                sTabs = sTabs & GetTabHTML(lCount)
            Next lCount
        End If

        sTabs = sTabs & "</TR></TABLE></TD></TR></TABLE>"
        Show = sTabs
    End Function

    Private Function GetTabHTML(ByRef Index As Integer) As String
        Dim sJS As String
        ' Unselected tabs link through the page's SubmitToPage script or straight to the URL; the
        ' selected tab ignores this and gets a dead '#' link with a bold title.
        If UseSubmitFunction Then
            sJS = "href='#' class=ME_Nolink onclick=""SubmitToPage('" & URLs.Item(Index) & "');return false;"""
        Else
            sJS = "class=ME_Nolink href=""" & URLs.Item(Index) & """"
        End If

        Dim sHTML As String
        ' The first tab has no left neighbour, so it gets a start image instead of a joining one.
        ' A single tab passes both this block and the closing block.
        If Index = 1 Then
            sHTML = ""
            If SelectedIndex = Index Then
                'On
                sHTML = sHTML & "<TD NOWRAP ><IMG SRC='" & TabOnStartGraphic & "'></TD>"
                sHTML = sHTML & "<TD NOWRAP  background=""" & TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & Titles.Item(Index) & "</B></a></TD>"
            Else
                'off
                sHTML = sHTML & "<TD NOWRAP ><IMG SRC='" & TabOffStartGraphic & "'></TD>"
                sHTML = sHTML & "<TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sJS & ">" & Titles.Item(Index) & "</a></TD>"
            End If
        End If

        ' For tab 3, SelectedIndex 3 gives the off-to-on image, SelectedIndex 2 the on-to-off
        ' image, and any other value, including 0 or one out of range, off-to-off. The three tests
        ' exclude each other, so exactly one pair of cells is written.
        If Index <= Titles.Count And Index > 1 Then
            If SelectedIndex = Index Then
                'This Tab is on
                sHTML = sHTML & "<TD NOWRAP><IMG SRC=""" & TabOffToOnGraphic & """></TD>"
                sHTML = sHTML & "<TD NOWRAP background=""" & TabOnBGGraphic & """ class=ME_TabOn ALIGN=""middle""><a href='#' class=ME_Nolink><B>" & Titles.Item(Index) & "</B></a></TD>"
            End If

            If SelectedIndex = Index - 1 Then
                'Previous Tab Is On, draw the graphic and then draw this tab.
                sHTML = sHTML & "<TD NOWRAP><IMG SRC=""" & TabOnToOffGraphic & """></TD>"
                sHTML = sHTML & "<TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sJS & ">" & Titles.Item(Index) & "</a></TD>"
            End If

            If SelectedIndex <> Index And SelectedIndex <> Index - 1 Then
                'Draw the graphic then this tab.
                sHTML = sHTML & "<TD NOWRAP><IMG SRC=""" & TabOffToOffGraphic & """></TD><TD NOWRAP background=""" & TabOffBGGraphic & """ class=ME_TabOff STYLE=""cursor:hand;"" ALIGN=""middle""><a " & sJS & ">" & Titles.Item(Index) & "</a></TD>"
            End If
        End If

        ' The last tab adds a 10-pixel end cell and a filler cell taking the remaining width.
        If Index = Titles.Count Then
            If SelectedIndex = Index Then
                'END is on
                sHTML = sHTML & "<TD NOWRAP WIDTH=10 background='" & TabOnEndGraphic & "'>&nbsp;</td><TD NOWRAP width=""*"">&nbsp;</TD>"
            Else
                'END is off
                sHTML = sHTML & "<TD NOWRAP WIDTH=10  background='" & TabOffEndGraphic & "'>&nbsp;</td><TD NOWRAP width=""*"">&nbsp;</TD>"
            End If

        End If

        GetTabHTML = sHTML
    End Function

    ''' <summary>
    ''' Both collections are keyed by the value itself, so adding a title or URL already present
    ''' makes Collection.Add throw; GetTabHTML pairs them by position.
    ''' </summary>
    Public Function AddNode(ByRef Title, ByRef URL)
        Titles.Add(Title, Title)
        URLs.Add(URL, URL)
    End Function
End Class

' Produces random light or dark colours as six-digit lowercase hex strings, drawing from one
' Random created with the instance.
Imports System.Drawing

Public Class RandomColor
    Dim oRandom As Random

    Sub New()
        oRandom = New Random
    End Sub

    Public Function GetRandomLightColor() As String
        Dim lRed, lGreen, lBlue As Integer
        lRed = oRandom.Next(160, 200)
        lGreen = oRandom.Next(160, 200)
        lBlue = oRandom.Next(160, 200)
        ' Next excludes its upper bound, so each channel runs from 160 to 199. For example, (160,
        ' 170, 180) gives the Name ffa0aab4, and Substring(2, 6) drops the alpha, leaving a0aab4.
        GetRandomLightColor = Color.FromArgb(lRed, lGreen, lBlue).Name.Substring(2, 6)
    End Function

    Public Function GetRandomDarkColor() As String
        Dim lRed, lGreen, lBlue As Integer
        lRed = oRandom.Next(0, 80)
        lGreen = oRandom.Next(0, 80)
        lBlue = oRandom.Next(0, 80)
        GetRandomDarkColor = Color.FromArgb(lRed, lGreen, lBlue).Name.Substring(2, 6)
    End Function

End Class

''' <summary>
''' Builds and registers a browser-side script that periodically warns the user before the server
''' session expires. GetReconnectScript works out the interval and writes a JavaScript block. The
''' block's Reconnect() plays a sound, asks for confirmation and, if the user agrees, requests the
''' reconnect page in the background. KeepAlive is the entry point: it builds the script and
''' attaches it to an ASP.NET page, so GetReconnectScript is only needed directly by callers that
''' want the text itself. All four arguments are placed verbatim inside JavaScript string literals.
''' </summary>
Public Class Reconnect

    Public Function GetReconnectScript(ByVal iSessionTimeout As Integer, _
                                       ByVal sReconnectPage As String, _
                                       ByVal sAlertPrompt As String, _
                                       ByVal sAlertSoundPath As String) As String
        Dim sScript As String
        ' The timeout is in minutes and the interval in milliseconds, so a 20-minute session gives
        ' 20 * 60000 - 30000 = 1,170,000 ms between prompts.
        Dim lTimeout As Integer

        'Subtract 30 seconds to cater for processing clock cycles.
        lTimeout = iSessionTimeout * (60000) - 30000

        sScript = "<script language=""Javascript"" type=""text/javascript"">" + vbCrLf
        sScript = sScript + "<!--" + vbCrLf
        sScript = sScript + "var count=0;" + vbCrLf
        sScript = sScript + "function Reconnect()" + vbCrLf
        sScript = sScript + "	{" + vbCrLf
        sScript = sScript + "	var refresh;" + vbCrLf
        ' The page must contain an element with id BGSOUND_ID, because document.all is indexed by
        ' that id and setting its src is what plays the alert.
        sScript = sScript + "	document.all['BGSOUND_ID'].src='" + sAlertSoundPath + "';  // play a sound" + vbCrLf
        sScript = sScript + "	refresh = confirm(""" + sAlertPrompt + """);" + vbCrLf
        ' Assigning src to a 1x1 Image issues a GET for the reconnect page without navigating
        ' away, which is enough to refresh the server session.
        sScript = sScript + "	var img = new Image(1, 1);" + vbCrLf
        sScript = sScript + "	if (refresh==true)" + vbCrLf
        sScript = sScript + "	{" + vbCrLf
        sScript = sScript + "		img.src = '" + sReconnectPage + "';" + vbCrLf
        sScript = sScript + "		count++;" + vbCrLf
        sScript = sScript + "		window.status = ""Server Refreshed "" + count.toString() + "" time(s)"";" + vbCrLf
        sScript = sScript + "	}" + vbCrLf
        sScript = sScript + "}" + vbCrLf
        ' setInterval repeats, so the prompt comes back every lTimeout ms for as long as the page
        ' stays open, not just once.
        sScript = sScript + "window.setInterval(""Reconnect()"", " + lTimeout.ToString + ");" + vbCrLf
        sScript = sScript + "// -->" + vbCrLf
        sScript = sScript + "</script>" + vbCrLf

        GetReconnectScript = sScript

    End Function

    Public Sub KeepAlive(ByRef Page As Web.UI.Page, _
                         ByVal iTimeout As Integer, _
                         ByVal sReconnectPage As String, _
                         ByVal sMessage As String, _
                         ByVal sAlertSound As String)
        Dim sScript As String

        sScript = GetReconnectScript(iTimeout, sReconnectPage, sMessage, sAlertSound)

        ' The key "Reconnect" identifies the block, and RegisterClientScriptBlock ignores a second
        ' registration with the same key on the same page.
        Page.RegisterClientScriptBlock("Reconnect", sScript)

    End Sub

End Class

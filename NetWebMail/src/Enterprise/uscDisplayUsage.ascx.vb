' Renders a mailbox usage panel for the signed-in user when the global "Show Usage" option is on.
' Page_Load sends the user to Timeout.aspx when there is no AUTH_USERNAME in session. It loads
' language tokens from a map file chosen by the session language, takes the postoffice, user and
' password from session, and then either fills tblShowUsage through GetMailboxSize or hides both
' the table and its caption. GetMailboxSize writes the mailbox's root path back to session.
' GetStyleHeight and later requests then reuse that path instead of resolving it again.
Imports System.Web.UI.WebControls

Namespace Enterprise
Public Class uscDisplayUsage
    Inherits System.Web.UI.UserControl

    Protected WithEvents tblShowUsage As System.Web.UI.WebControls.Table
    Protected WithEvents tblUser As System.Web.UI.WebControls.Table
    Private gPassword As String
    Private gPostoffice As String
    Private oLanguageTokens As CylaTia.LanguageTokens
    Protected WithEvents UscCapImgFolders As uscCapImgFolders
    Private gUSerNAme As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

    End Sub

#End Region
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objWebPath As CylaTia.WebPath
        Dim sFormsWebPath As String

        '***************************************************************************
        '* Confirm that we are still logged on ' 
        '* Otherwise, redirect to logon page ' 
        '***************************************************************************
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            objWebPath = New CylaTia.WebPath
            sFormsWebPath = objWebPath.GetFormsWebPath(Request)

            ' The redirect happens only when a forms path resolves; otherwise loading continues
            ' with an empty user.
            If IsNothing(sFormsWebPath) = False Then
                objWebPath = Nothing
                Response.Redirect(sFormsWebPath & "Timeout.aspx")
            End If
        End If

        ' Get the current language tokens
        Dim oReg As New CylaTia.RegistryAccess

        ' The token file is built from the registry application directory plus the session "lang"
        ' value, so an empty language yields a name ending in "-.map".
        oLanguageTokens = New CylaTia.LanguageTokens(oReg.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-enterprise.net-tokens-" & Session("lang") & ".map")

        '******************************************************
        ' Geth the Postoffice of the current session
        '******************************************************
        gPostoffice = Session("POSTOFFICE")
        gUSerNAme = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        '******************************************************
        ' Check if show usage have been enabled and draw the 
        ' appropriate style + text for the Folder 
        '******************************************************
        If ShowUsage() Then
            GetMailboxSize()
            tblShowUsage.Visible = True
        Else ' if not enable, dont display the table and the caption
            UscCapImgFolders.Visible = False
            tblShowUsage.Visible = False
        End If
        ' The toggle target is set even when the caption has just been hidden.
        UscCapImgFolders.ToggleElement = "divUsage"

    End Sub

    ''' <summary>
    ''' Returns a taller height when a quota exists, because GetMailboxSize then draws a bar row
    ''' plus a text row instead of a single text row.
    ''' </summary>
    Public Function GetStyleHeight() As String
        Dim oMailbox As New CylaTia.Mailbox
        oMailbox.Postoffice = gPostoffice
        oMailbox.Mailbox = gUSerNAme

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If oMailbox.GetQuota() > 0 Then
            oMailbox = Nothing
            Return "HEIGHT: 35px"
        Else
            oMailbox = Nothing
            Return "HEIGHT: 20px"
        End If
    End Function

    Private Function ShowUsage() As Boolean
        Dim oWebmailOptions As Object = New CylaTia.Options

        ' The option value is late-bound through Object and converted to Boolean on return, so any
        ' nonzero value enables the panel.
        Return oWebmailOptions.GetOptionValue("Show Usage", "", "")
    End Function

    Private Function GetMailboxSize() As Long
        Dim lSize As Long
        Dim lQuota As Long
        Dim lSpriteSize As Integer
        Dim oMailbox As CylaTia.Mailbox
        Dim tblRow As New Web.UI.WebControls.TableRow
        Dim tblCell As New Web.UI.WebControls.TableCell
        Dim tblInner As New Table
        Dim tblInnerRow1 As New Web.UI.WebControls.TableRow
        Dim tblInnerCell1 As New Web.UI.WebControls.TableCell

        oMailbox = New CylaTia.Mailbox
        oMailbox.Postoffice = gPostoffice
        oMailbox.Mailbox = gUSerNAme

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        lSize = oMailbox.GetSize()
        lQuota = oMailbox.GetQuota

        ' Caches the root path the mailbox resolved, so the next GetQuota/GetSize calls skip that
        ' lookup.
        Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

        ' A quota of zero or less means unlimited: one centred row shows the used size in kb and
        ' the "Unlimited" token.
        If lQuota <= 0 Then
            tblCell.Text = "<center>" & CInt(lSize / 1024) & " kb / " & oLanguageTokens.GetTokenValue("[ME_TXT-Unlimited]") & "</center>"
            tblRow.Cells.Add(tblCell)
            tblShowUsage.Rows.Add(tblRow)
        Else
            tblInner.Attributes.Add("width", "100%")
            tblInner.Attributes.Add("border", "0")
            tblInner.Attributes.Add("cellpadding", "0")
            tblInner.Attributes.Add("cellspacing", "0")
            tblInner.Attributes.Add("style", "background-color:yellow; border:black 1px solid; padding:0px; padding-right: 0px; padding-left: 0px;")
            ' An empty mailbox draws a 0% bar directly and skips the percentage calculation.
            If lSize = 0 Then
                tblInnerCell1.Text &= "<div style='height:7px; width:0%; font-size:1px; background-color:blue'></div>"
            Else
                ' Size is in bytes and quota in kb. For example, 5,242,880 bytes is 5120 kb;
                ' against a 10240 kb quota that gives 50, so the bar is 50% wide and blue.
                lSpriteSize = CInt((lSize / 1024) / (lQuota) * 100)
                ' Usage over quota is clamped so the bar never exceeds the cell. A full or
                ' overfull mailbox is then drawn red.
                If lSpriteSize > 100 Then
                    lSpriteSize = 100
                End If
                tblInnerCell1.Text &= "<div style='height:7px; width:" & lSpriteSize & "%; font-size:1px; background-color:"
                If lSpriteSize = 100 Then
                    tblInnerCell1.Text &= "red"
                Else
                    tblInnerCell1.Text &= "blue"
                End If
                tblInnerCell1.Text &= "'></div>"
            End If

            tblInnerRow1.Cells.Add(tblInnerCell1)
            tblInner.Rows.Add(tblInnerRow1)

            ' A fresh cell is needed here because the declared tblCell only holds text in the
            ' unlimited branch; this one hosts the inner bar table.
            tblCell = New Web.UI.WebControls.TableCell
            tblCell.Controls.Add(tblInner)
            tblRow.Cells.Add(tblCell)
            tblShowUsage.Rows.Add(tblRow)

            ' A second row under the bar shows used and quota sizes in kb.
            tblRow = New Web.UI.WebControls.TableRow
            tblCell = New Web.UI.WebControls.TableCell
            tblCell.Text = "<center>" & CInt(lSize / 1024) & " kb / " & CInt(lQuota) & " kb <center>"
            tblRow.Cells.Add(tblCell)
            tblShowUsage.Rows.Add(tblRow)
        End If

    End Function
End Class
End Namespace

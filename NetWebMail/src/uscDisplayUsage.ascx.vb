' Shows the user's mailbox usage as a text line, adds a proportional bar above it when a quota
' exists, and hides itself when the Show Usage option is off. Page_Load checks the session, loads
' the language tokens, and copies the postoffice and credentials from session into fields.
' GetMailboxSize and GetStyleHeight use those fields to build their Mailbox objects.
' GetMailboxSize fills tblShowUsage with one row for unlimited mailboxes and two otherwise, and
' GetStyleHeight returns a height that matches that row count. Both read POSTOFFICE_ROOT_PATH from
' session, and GetMailboxSize writes the Mailbox's path back.
Option Strict Off                       'required for late binding

Public Class uscDisplayUsage
    Inherits System.Web.UI.UserControl

    Protected WithEvents UscCapImg As System.Web.UI.UserControl
    Protected WithEvents tblShowUsage As System.Web.UI.WebControls.Table
    Private gPassword As String
    Private gPostoffice As String
    Private gUSerNAme As String

    ''' <summary>
    ''' Loaded in Page_Load and read by GetMailboxSize for the Unlimited text, so GetMailboxSize
    ''' must not run before the tokens are loaded.
    ''' </summary>
    Dim oLanguageTokens As CylaTia.LanguageTokens

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim oRegistry As CylaTia.RegistryAccess
        Dim sLanguageFilename As String
        Dim oWebPath As CylaTia.WebPath
        Dim sRedirect As String

        If Len(Session("AUTH_USERNAME")) <= 0 Then

            oWebPath = New CylaTia.WebPath
            sRedirect = oWebPath.GetFormsWebPath(Request)

            If (Not IsNothing(sRedirect)) Then

                oWebPath = Nothing
                Response.Redirect(sRedirect & "Timeout.aspx")

            End If

        End If

        oRegistry = New CylaTia.RegistryAccess

        sLanguageFilename = oRegistry.GetRegistryString("SOFTWARE\CylaTia\CylaTia", "Application Directory") & "\Webmail-default.net-tokens-" & Session("lang") & ".map"
        oLanguageTokens = New CylaTia.LanguageTokens(sLanguageFilename)

        gPostoffice = Session("POSTOFFICE")
        gUSerNAme = Session("AUTH_USERNAME")
        gPassword = Session("AUTH_PASSWORD")

        ' When usage is off, both the caption control and the table are hidden, so nothing of this
        ' control appears.
        If (ShowUsage()) Then

            Call GetMailboxSize()
            tblShowUsage.Visible = True

        Else

            UscCapImg.Visible = False
            tblShowUsage.Visible = False


        End If

    End Sub

    ''' <summary>
    ''' 21px fits the single text row shown when the quota is zero or less; 35px leaves room for the
    ''' bar row plus the text row. It reads fields set in Page_Load, so it is only meaningful after
    ''' Load.
    ''' </summary>
    Public Function GetStyleHeight() As String
        Dim oMailbox As CylaTia.Mailbox
        oMailbox = New CylaTia.Mailbox
        oMailbox.Postoffice = gPostoffice
        oMailbox.Mailbox = gUSerNAme

        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then
            oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")
        End If

        If oMailbox.GetQuota <= 0 Then
            oMailbox = Nothing
            Return "HEIGHT: 21px"
        End If

        oMailbox = Nothing

        Return "HEIGHT: 35px"
    End Function

    Private Function ShowUsage() As Boolean
        Dim oOptions
        oOptions = New CylaTia.Options
        ' The option value goes through CBool, so it must be a value CBool can convert; the two
        ' empty arguments are passed as they stand.
        Return CBool(oOptions.GetOptionValue("Show Usage", "", ""))
    End Function

    Private Function GetMailboxSize() As Long
        Dim iWidthPercentage As Integer
        Dim oROW As System.Web.UI.WebControls.TableRow
        Dim oColumn As System.Web.UI.WebControls.TableCell
        Dim Row As System.Web.UI.WebControls.TableRow
        Dim Column As System.Web.UI.WebControls.TableCell

        Dim Table As System.Web.UI.WebControls.Table


        Dim lngMailBoxSize As Long
        Dim lngMailBoxQuota As Long
        Dim oMailbox As CylaTia.Mailbox

        Row = New System.Web.UI.WebControls.TableRow
        Column = New System.Web.UI.WebControls.TableCell

        Table = New System.Web.UI.WebControls.Table
        oROW = New System.Web.UI.WebControls.TableRow
        oColumn = New System.Web.UI.WebControls.TableCell


        oMailbox = New CylaTia.Mailbox
        oMailbox.Postoffice = gPostoffice
        oMailbox.Mailbox = gUSerNAme
        If Len(Session("POSTOFFICE_ROOT_PATH")) > 0 Then oMailbox.PostofficeRootPath = Session("POSTOFFICE_ROOT_PATH")

        ' The size is divided by 1024 for display while the quota is used as it is, so the code
        ' treats size as bytes and quota as kilobytes.
        lngMailBoxSize = oMailbox.GetSize
        lngMailBoxQuota = oMailbox.GetQuota

        ' Stores whatever root path the Mailbox holds after the queries, so later controls in the
        ' session pick it up.
        Session("POSTOFFICE_ROOT_PATH") = oMailbox.PostofficeRootPath

        ' Quota of 0 means unlimited diskspace
        If lngMailBoxQuota <= 0 Then

            ' Unlimited case: a single row showing kilobytes used and the localized Unlimited
            ' word, with no bar.
            Column.Text = "<center>" & CInt(lngMailBoxSize / 1024) & " kb / " & oLanguageTokens.GetTokenValue("[ME_TXT-Unlimited]") & "<center>"
            Row.Cells.Add(Column)
            tblShowUsage.Rows.Add(Row)

            Exit Function

        End If

        Table.Attributes.Add("width", "100%")
        Table.Attributes.Add("border", "0")
        Table.Attributes.Add("cellpadding", "0")
        Table.Attributes.Add("cellspacing", "0")
        Table.Attributes.Add("style", "background-color:yellow; border:black 1px solid; padding:0px; padding-right: 0px; padding-left: 0px;")

        ' An empty mailbox gets a zero-width bar, so the yellow outer frame still shows.
        If lngMailBoxSize = 0 Then
            oColumn.Text += "<div style='height:7px; width:0%; font-size:1px; background-color:blue'></div>"

        Else
            ' Example: 2,097,152 bytes is 2048 kb; with a 4096 kb quota that is 2048 / 4096 * 100
            ' = 50, a blue bar at half width. CInt rounds halves to even, and anything over 100 is
            ' clamped so the bar stays within its frame.
            iWidthPercentage = CInt((lngMailBoxSize / 1024) / lngMailBoxQuota * 100)
            If iWidthPercentage > 100 Then iWidthPercentage = 100
            oColumn.Text += "<div style='height:7px; width:" & iWidthPercentage & "%; font-size:1px; background-color:"
            ' Only a full or over-quota mailbox turns the bar red; 99% after rounding stays blue.
            If iWidthPercentage = 100 Then
                oColumn.Text += "red"
            Else
                oColumn.Text += "blue"
            End If
            oColumn.Text += "'></div>"

        End If

        oROW.Cells.Add(oColumn)
        Table.Rows.Add(oROW)
        ' A fresh cell holds the inner bar table; the Column created at the start is never added
        ' to the table in this path.
        Column = New System.Web.UI.WebControls.TableCell
        Column.Controls.Add(Table)
        Row.Cells.Add(Column)

        tblShowUsage.Rows.Add(Row)

        Row = New System.Web.UI.WebControls.TableRow
        Column = New System.Web.UI.WebControls.TableCell
        ' Second row: kilobytes used over the quota in kb, the quota passed through CInt.
        Column.Text = "<center>" & CInt(lngMailBoxSize / 1024) & " kb / " & CInt(lngMailBoxQuota) & " kb <center>"

        Row.Cells.Add(Column)
        tblShowUsage.Rows.Add(Row)


    End Function

End Class

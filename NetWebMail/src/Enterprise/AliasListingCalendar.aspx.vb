' A popup date picker: on load it sends sessions without a username to a timeout page, sets the
' thread culture from the session language, and preselects the calendar from a hyphenated
' year-month-day "Date" request value. Clicking update returns script that copies the chosen year,
' month and day into the opener's first form and closes the popup.
Imports System.Globalization
Imports System.Threading

Namespace Enterprise
Public Class AliasListingCalendar
    Inherits System.Web.UI.Page

    Dim gSourcePage As String

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Len of a missing session value is zero, so an absent username is treated as expired.
        If Len(Session("AUTH_USERNAME")) <= 0 Then
            Dim objURL As New CylaTia.WebPath
            Dim strError As String

            strError = objURL.GetFormsWebPath(Request)
            If Not IsNothing(strError) Then
                objURL = Nothing
                Response.Redirect(strError + "Timeout.aspx")
            End If
        End If

        'Put user code to initialize the page here
        Dim MultiCulture As CultureInfo
        ' Chinese gets "-CN" appended, so "zh" becomes "zh-CN"; other codes pass through
        ' unchanged.
        If (UCase(Session("lang")) = "ZH") Then
            MultiCulture = CultureInfo.CreateSpecificCulture(CStr(Session("lang")) + "-CN")
        Else
            MultiCulture = CultureInfo.CreateSpecificCulture(CStr(Session("lang")))
        End If
        Thread.CurrentThread.CurrentCulture = MultiCulture
        Thread.CurrentThread.CurrentUICulture = MultiCulture

        gSourcePage = Request("SourcePage")
        ' Only on first load, so postbacks keep the user's selection rather than resetting it.
        If Not Page.IsPostBack Then
            btnCancel.Attributes.Add("onclick", "self.close();")

            Dim sDate As String
            sDate = Request("Date")

            If Len(sDate) > 0 Then
                Dim Date1 As Date
                Date1 = GetDate(sDate)

                Calendar.SelectedDate = Date1
                ' Setting TodaysDate as well makes the calendar open on the requested month.
                Calendar.TodaysDate = Date1
            End If

        End If

    End Sub

    Private Function GetDate(ByVal sDate As String) As Date
        Dim sYear, sMonth, sDay As String
        ' Parts are read positionally as year, month and day, and the Date constructor converts
        ' them from strings.
        Dim arrDate As String() = Split(sDate, "-")
        If arrDate.Length > 0 Then
            sYear = arrDate(0)
            sMonth = arrDate(1)
            sDay = arrDate(2)
            Return New Date(sYear, sMonth, sDay)
        End If
    End Function

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim sDate As Date
        sDate = Calendar.SelectedDate

        Response.Write("<script language='javascript'>")
        Response.Write("{ ")
        ' The opener's dropdown values must match these unpadded numbers to be selected.
        Response.Write(" window.opener.document.forms[0].ddlYear.value=" & sDate.Year & ";")
        Response.Write(" window.opener.document.forms[0].ddlMonth.value=" & sDate.Month & ";")
        Response.Write(" window.opener.document.forms[0].ddlDay.value=" & sDate.Day & ";")

        Response.Write("self.close();")

        Response.Write(" }")
        Response.Write("</script>")

    End Sub


End Class
End Namespace

<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Appointments" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="Access" Src="~/enterprise/controls/uscAccess.ascx" %>
<%@ Register TagPrefix="qws" Namespace="Quickwebsoft.Web.UI.WebControls" Assembly="Quickwebsoft" %>
<html>
<head><title>Calendar</title><me:StyleHeader runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) {
  window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes');
}
</script>
</head>
<body class="ME_Messages">
<form id="Form1" runat="server">
<me:Access id="uscAccess" runat="server" />
<table width="100%" cellpadding="4" class="ME_StandardText"><tr>
<td valign="top">
<qws:NavCalendar id="NavCalendar" OnClick="NavCalendar_Click" OnDataBinding="RebindData" CssClass="ME_StandardText" runat="server" /><br>
<asp:Button id="btnAddNew" Text="New appointment" CssClass="ME_Button" runat="server" />
</td>
<td valign="top" width="100%">
<qws:EventCalendar id="EventCalendar" OnHourClick="HourClicked" OnNewLinkClick="NewLink_Click" Width="100%" CssClass="ME_StandardText" runat="server" />
</td>
</tr></table>
</form>
</body>
</html>

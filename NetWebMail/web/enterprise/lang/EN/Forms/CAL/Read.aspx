<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.readAppointment" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="Access" Src="~/enterprise/controls/uscAccess.ascx" %>
<html>
<head><title>Appointment</title><me:StyleHeader runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) {
  window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes');
}
function PickDate() {
  var f = document.forms[0];
  OpenNewWindow('AliasListingCalendar.aspx?SourcePage=Read.aspx&Date=' + f.ddlYear.value + '-' + f.ddlMonth.value + '-' + f.ddlDay.value, 300, 300);
}
</script>
</head>
<body class="ME_Messages">
<form id="Form1" runat="server">
<me:Access id="uscAccess" runat="server" />
<asp:Literal id="litMessage" runat="server" />
<table class="ME_StandardText" cellpadding="2">
<tr><td>Subject:</td><td><asp:TextBox id="txtDescription" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td>Location:</td><td><asp:TextBox id="txtLocation" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td>Date:</td><td><asp:DropDownList id="ddlDay" runat="server" /> <asp:DropDownList id="ddlMonth" AutoPostBack="true" runat="server" /> <asp:DropDownList id="ddlYear" AutoPostBack="true" runat="server" />
<a href="javascript:PickDate()">Choose</a></td></tr>
<tr><td>Time:</td><td><asp:DropDownList id="ddlStartTime" runat="server" /> - <asp:DropDownList id="ddlFinishTime" runat="server" /></td></tr>
<tr><td>Attendees:</td><td><asp:Label id="lblAttendees" runat="server" /></td></tr>
<tr><td>Status:</td><td><asp:Label id="lblStatus" runat="server" /></td></tr>
<tr><td valign="top">Notes:</td><td><asp:TextBox id="txtNotes" TextMode="MultiLine" Rows="8" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="btnUpdate" Text="Save" CssClass="ME_Button" runat="server" /> <asp:Button id="btnDelete" Text="Delete" CssClass="ME_Button" runat="server" /> <asp:Button id="btnClose" Text="Close" CssClass="ME_Button" runat="server" /></td></tr>
</table>
</form>
</body>
</html>

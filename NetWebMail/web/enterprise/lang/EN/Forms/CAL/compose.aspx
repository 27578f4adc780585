<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.composeAppointment" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title><%= gSubject %></title><me:StyleHeader runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) {
  window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes');
}
function PickDate() {
  var f = document.forms[0];
  OpenNewWindow('AliasListingCalendar.aspx?SourcePage=compose.aspx&Date=' + f.ddlYear.value + '-' + f.ddlMonth.value + '-' + f.ddlDay.value, 300, 300);
}
</script>
</head>
<body class="ME_Messages">
<form id="Form1" runat="server">
<asp:Literal id="litMessage" runat="server" />
<table class="ME_StandardText" cellpadding="2">
<tr><td>From:</td><td><asp:DropDownList id="ddlFrom" runat="server" /></td></tr>
<tr><td>Subject:</td><td><asp:TextBox id="txtDescription" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td>Location:</td><td><asp:TextBox id="txtLocation" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td>Date:</td><td><asp:DropDownList id="ddlDay" runat="server" /> <asp:DropDownList id="ddlMonth" AutoPostBack="true" runat="server" /> <asp:DropDownList id="ddlYear" AutoPostBack="true" runat="server" />
<a href="javascript:PickDate()">Choose</a></td></tr>
<tr><td>Time:</td><td><asp:DropDownList id="ddlStartTime" runat="server" /> - <asp:DropDownList id="ddlFinishTime" runat="server" /></td></tr>
<tr><td>Attendees:</td><td><asp:TextBox id="txtAttendees" Columns="50" CssClass="ME_Input" runat="server" /> <asp:CheckBox id="chkEmailAttendees" Text="E-mail attendees" runat="server" /></td></tr>
<tr><td valign="top">Notes:</td><td><asp:TextBox id="txtNotes" TextMode="MultiLine" Rows="8" Columns="50" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="btnSave" Text="Save" CssClass="ME_Button" runat="server" /> <asp:Button id="btnCancel" Text="Cancel" CssClass="ME_Button" runat="server" /></td></tr>
</table>
</form>
</body>
</html>

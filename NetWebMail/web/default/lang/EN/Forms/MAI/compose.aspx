<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.compose" EnableEventValidation="false" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="pin" Namespace="Solberix.Components.Web.pinEdit" Assembly="SolberixComponentsWebpinEdit" %>
<%@ Register TagPrefix="ftb" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<%@ Register TagPrefix="rs" Namespace="Com.Keyoti.RapidSpell" Assembly="RapidSpell" %>
<html>
<head><title><asp:Literal id="litWindowTitle" runat="server" /></title><me:StyleHeader runat="server" />
<script type="text/javascript">
function loader(src) { var i = new Image(); i.src = src; return i; }
function OpenAddressBook(target) {
  var f = document.getElementById(target);
  window.open('AddressBook.aspx?Target=' + target + '&Skin=<%= Server.UrlEncode((string)Session["skin"]) %>&CurrentAddresses=' + encodeURIComponent(f.value),
    'AddressBook', 'width=560,height=420,resizable=yes,scrollbars=yes');
}
</script>
</head>
<body class="ME_Messages">
<form id="frmCompose" runat="server">
<table class="ME_ButtonBG" width="100%" cellpadding="2"><tr>
<td align="center"><asp:LinkButton id="lbtSend" runat="server"><asp:Image id="imgSend" runat="server" /><br>Send</asp:LinkButton></td>
<td align="center"><asp:LinkButton id="lbtCancel" runat="server"><asp:Image id="imgCancel" runat="server" /><br>Cancel</asp:LinkButton></td>
<td align="center"><asp:LinkButton id="lbtSaveAsDraft" runat="server"><asp:Image id="imgSaveAsDraft" runat="server" /><br>Save as draft</asp:LinkButton></td>
<td align="center"><asp:LinkButton id="lbtAttachmentsTop" runat="server"><asp:Image id="imgAttachments" runat="server" /><br>Attachments</asp:LinkButton></td>
<td width="100%"></td>
</tr></table>
<table class="ME_StandardText" width="100%" cellpadding="2">
<tr><td>From:</td><td width="100%"><asp:DropDownList id="ddlMsgFrom" CssClass="ME_DropDownList" runat="server" />
Priority <asp:DropDownList id="ddlPriority" CssClass="ME_DropDownList" runat="server" />
<asp:CheckBox id="chkNotify" Text="Request a read receipt" runat="server" /></td></tr>
<tr><td><a href="javascript:OpenAddressBook('txtMsgTo')">To:</a></td><td><asp:TextBox id="txtMsgTo" CssClass="ME_Input" Width="100%" runat="server" /></td></tr>
<tr><td><a href="javascript:OpenAddressBook('txtMsgCc')">Cc:</a></td><td><asp:TextBox id="txtMsgCc" CssClass="ME_Input" Width="100%" runat="server" /></td></tr>
<tr><td><a href="javascript:OpenAddressBook('txtMsgBcc')">Bcc:</a></td><td><asp:TextBox id="txtMsgBcc" CssClass="ME_Input" Width="100%" runat="server" /></td></tr>
<tr><td>Subject:</td><td><asp:TextBox id="txtMsgSubject" CssClass="ME_Input" Width="100%" runat="server" /><asp:TextBox id="txtSubject" Visible="false" runat="server" /></td></tr>
<tr><td><asp:LinkButton id="lbtAttachmentsDetails" runat="server">Attachments:</asp:LinkButton></td><td><asp:DropDownList id="ddlAttachments" CssClass="ME_DropDownList" runat="server" /></td></tr>
</table>
<asp:TextBox id="txtMsgBody" TextMode="MultiLine" Rows="20" Width="100%" CssClass="ME_Input" runat="server" />
<rs:RapidSpellWebLauncher id="rapidSpellWebLauncher" TextControlID="txtMsgBody" runat="server" />
<ftb:FreeTextBox id="freeTextBox" Width="100%" runat="server" />
<rs:RapidSpellWebLauncher id="rapidSpellWebLauncherFTB" TextControlID="freeTextBox" runat="server" />
<pin:pinEdit id="pinEditor" Width="100%" Height="400px" runat="server" />
<input type="hidden" name="HTMLMsgBody">
<script type="text/javascript">
var f = document.getElementById('frmCompose'), submit = f.onsubmit;
f.onsubmit = function () {
  if (submit && submit() == false) return false;
  var e = document.getElementById('freeTextBox') || document.getElementById('__pinEditor_State');
  if (e) f.HTMLMsgBody.value = e.value;
};
</script>
</form>
</body>
</html>

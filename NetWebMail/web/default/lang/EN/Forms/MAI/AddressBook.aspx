<%@ Page Language="C#" Inherits="NetWebMail.AddressBook" EnableEventValidation="false" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Address book</title><me:StyleHeader runat="server" />
<script type="text/javascript">
function list(id) { return document.getElementById(id); }
function storeAddresses() {
  var r = list('lbCurrentRecipients'), a = [];
  for (var i = 0; i < r.options.length; i++) a.push(r.options[i].value);
  document.forms[0].elements['hdnAddresses'].value = a.join(';');
}
function addAddress() {
  var s = list('lbDirectoryEntries'), r = list('lbCurrentRecipients');
  for (var i = 0; i < s.options.length; i++)
    if (s.options[i].selected) r.options[r.options.length] = new Option(s.options[i].value, s.options[i].value);
}
function removeAddress() {
  var r = list('lbCurrentRecipients');
  for (var i = r.options.length - 1; i >= 0; i--) if (r.options[i].selected) r.remove(i);
}
function done() {
  storeAddresses();
  var t = window.opener && window.opener.document.getElementsByName('<%= HttpUtility.JavaScriptStringEncode(Request["Target"] ?? "") %>')[0];
  if (t) t.value = document.forms[0].elements['hdnAddresses'].value.split(';').join(', ');
  window.close();
}
</script>
</head>
<body class="ME_Messages">
<form id="frmAddressBook" runat="server">
<input type="hidden" name="hdnAddresses" value="">
<table class="ME_StandardText" cellpadding="2">
<tr><td colspan="3">Show <asp:DropDownList id="dlSource" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" /></td></tr>
<tr><td><asp:ListBox id="lbDirectoryEntries" SelectionMode="Multiple" Rows="12" Width="220" runat="server" /></td>
<td><input type="button" class="ME_Button" value="Add &gt;" onclick="addAddress()"><br><asp:Button id="btnRemove" Text="Remove" CssClass="ME_Button" OnClientClick="removeAddress(); return false;" runat="server" /></td>
<td><asp:ListBox id="lbCurrentRecipients" EnableViewState="false" SelectionMode="Multiple" Rows="12" Width="220" runat="server" /></td></tr>
</table>
<asp:Button id="btnTest" Text="OK" CssClass="ME_Button" OnClientClick="done(); return false;" runat="server" />
<input type="button" class="ME_Button" value="Cancel" onclick="window.close()">
</form>
</body>
</html>

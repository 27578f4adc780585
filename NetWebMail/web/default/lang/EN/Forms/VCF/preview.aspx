<%@ Page Language="C#" Inherits="NetWebMail.previewContact" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title><%= Server.HtmlEncode(FullName) %></title><me:StyleHeader runat="server" />
<script type="text/javascript">
function OpenNewWindow(url, w, h) { window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function DeleteContact() { var f = document.forms[0]; f.elements['Cmd'].value = 'Delete'; f.submit(); }
</script>
</head>
<body class="ME_Messages">
<form id="frmPreview" runat="server">
<input type="hidden" name="Cmd" value="">
<table class="ME_ButtonBG" width="100%" cellpadding="2"><tr><td>
<asp:Button id="btnEdit" Text="Edit" CssClass="ME_Button" runat="server" />
<input type="button" class="ME_Button" value="Delete" onclick="DeleteContact()">
</td></tr></table>
<table class="ME_StandardText" cellpadding="2">
<tr><td><b>Name:</b></td><td><%= Server.HtmlEncode(FullName) %></td></tr>
<tr><td><b>E-mail:</b></td><td><asp:HyperLink id="hlEmail" runat="server" /></td></tr>
<tr><td><b>Title:</b></td><td><%= Server.HtmlEncode(Title) %></td></tr>
<tr><td><b>First name:</b></td><td><%= Server.HtmlEncode(FirstName) %></td></tr>
<tr><td><b>Middle name:</b></td><td><%= Server.HtmlEncode(MiddleName) %></td></tr>
<tr><td><b>Last name:</b></td><td><%= Server.HtmlEncode(LastName) %></td></tr>
<tr><td><b>Nickname:</b></td><td><%= Server.HtmlEncode(NickName) %></td></tr>
<tr><td><b>Work phone:</b></td><td><%= Server.HtmlEncode(PhoneW) %></td></tr>
<tr><td><b>Home phone:</b></td><td><%= Server.HtmlEncode(PhoneH) %></td></tr>
<tr><td><b>Mobile phone:</b></td><td><%= Server.HtmlEncode(PhoneM) %></td></tr>
<tr><td><b>Company:</b></td><td><%= Server.HtmlEncode(Business) %></td></tr>
<tr><td><b>Department:</b></td><td><%= Server.HtmlEncode(Department) %></td></tr>
</table>
</form>
</body>
</html>

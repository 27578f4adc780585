<%@ Page Language="C#" Inherits="NetWebMail.composeContact" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title><%= WindowTitle %></title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmContact" runat="server">
<div class="ME_StandardText"><b><%= WindowTitle %></b><%= WindowMessage %></div>
<table class="ME_StandardText" cellpadding="2">
<tr><td>E-mail</td><td><input name="TXT_EMAIL" class="ME_Input" value="<%= Server.HtmlEncode(EMail) %>"></td></tr>
<tr><td>Full name</td><td><input name="TXT_FULLNAME" class="ME_Input" value="<%= Server.HtmlEncode(FullName) %>"></td></tr>
<tr><td>Title</td><td><input name="TXT_TITLE" class="ME_Input" value="<%= Server.HtmlEncode(Title) %>"></td></tr>
<tr><td>First name</td><td><input name="TXT_FIRSTNAME" class="ME_Input" value="<%= Server.HtmlEncode(FirstName) %>"></td></tr>
<tr><td>Middle name</td><td><input name="TXT_MIDDLENAME" class="ME_Input" value="<%= Server.HtmlEncode(MiddleName) %>"></td></tr>
<tr><td>Last name</td><td><input name="TXT_LASTNAME" class="ME_Input" value="<%= Server.HtmlEncode(LastName) %>"></td></tr>
<tr><td>Nickname</td><td><input name="TXT_NICKNAME" class="ME_Input" value="<%= Server.HtmlEncode(NickName) %>"></td></tr>
<tr><td>Work phone</td><td><input name="TXT_PHONEW" class="ME_Input" value="<%= Server.HtmlEncode(PhoneW) %>"></td></tr>
<tr><td>Home phone</td><td><input name="TXT_PHONEH" class="ME_Input" value="<%= Server.HtmlEncode(PhoneH) %>"></td></tr>
<tr><td>Mobile phone</td><td><input name="TXT_PHONEM" class="ME_Input" value="<%= Server.HtmlEncode(PhoneM) %>"></td></tr>
<tr><td>Company</td><td><input name="TXT_BUSINESS" class="ME_Input" value="<%= Server.HtmlEncode(Business) %>"></td></tr>
<tr><td>Department</td><td><input name="TXT_DEPARTMENT" class="ME_Input" value="<%= Server.HtmlEncode(Department) %>"></td></tr>
</table>
<asp:Button id="ButtonSave" Text="Save" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>

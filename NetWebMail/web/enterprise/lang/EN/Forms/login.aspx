<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.login" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/enterprise/controls/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Web Mail</title><me:StyleHeader runat="server" /></head>
<body>
<form id="subform" runat="server">
<input type="hidden" name="offset" id="offset">
<script>document.getElementById('offset').value = new Date().getTimezoneOffset();</script>
<table class="ME_StandardText" align="center">
<tr><td colspan="2"><me:LanguageToken id="ltBannerGraphics" TokenID="BANNERGRAPHIC" runat="server" /></td></tr>
<tr><td colspan="2"><me:LanguageToken TokenID="LOGINMESSAGE" runat="server" /></td></tr>
<tr><td><me:LanguageToken id="Usclanguagetoken1" TokenID="LOGINPROMPT" runat="server" /></td><td><asp:TextBox id="txtUsername" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td><me:LanguageToken id="Usclanguagetoken2" TokenID="PASSWORDPROMPT" runat="server" /></td><td><asp:TextBox id="txtPassword" TextMode="Password" CssClass="ME_Input" runat="server" /></td></tr>
<tr><td><me:LanguageToken id="Usclanguagetoken3" TokenID="SKIN" runat="server" /></td><td><asp:DropDownList id="ddlSkins" runat="server" /></td></tr>
<tr><td><me:LanguageToken id="Usclanguagetoken4" TokenID="LANGUAGE" runat="server" /></td><td><asp:DropDownList id="ddlLanguages" AutoPostBack="true" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox id="chkRemember" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="btnLogin" CssClass="ME_Button" runat="server" /></td></tr>
<tr><td colspan="2"><me:LanguageToken TokenID="COPYRIGHTMESSAGE" runat="server" /></td></tr>
</table>
</form>
</body>
</html>

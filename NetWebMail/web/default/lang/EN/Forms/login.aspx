<%@ Page Language="C#" Inherits="NetWebMail.login" %>
<%@ Register TagPrefix="me" TagName="LanguageToken" Src="~/default/controls/uscLanguageToken.ascx" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Web Mail</title><me:StyleHeader runat="server" /></head>
<body>
<form id="subform" runat="server">
<input type="hidden" name="offset" id="offset">
<script>document.getElementById('offset').value = new Date().getTimezoneOffset();</script>
<table class="ME_StandardText" align="center">
<tr><td colspan="2"><me:LanguageToken id="ltBannerGraphics" TokenID="BANNERGRAPHIC" runat="server" /></td></tr>
<tr><td colspan="2"><me:LanguageToken TokenID="LOGINMESSAGE" runat="server" /></td></tr>
<tr><td><me:LanguageToken TokenID="LOGINPROMPT" runat="server" /></td><td><input type="text" id="userID" class="ME_Input" runat="server"></td></tr>
<tr><td><me:LanguageToken TokenID="PASSWORDPROMPT" runat="server" /></td><td><input type="password" id="userPassword" class="ME_Input" runat="server"></td></tr>
<tr><td><asp:Label id="lblSkin" runat="server"><me:LanguageToken TokenID="SKIN" runat="server" /></asp:Label></td><td><asp:DropDownList id="ddlSkins" runat="server" /></td></tr>
<tr><td><asp:Label id="lblLanguage" runat="server"><me:LanguageToken TokenID="LANGUAGE" runat="server" /></asp:Label></td><td><asp:DropDownList id="ddlLanguages" runat="server" /></td></tr>
<tr><td></td><td><asp:CheckBox id="chkRemember" runat="server" /></td></tr>
<tr><td></td><td><asp:Button id="btnLogin" CssClass="ME_Button" runat="server" /></td></tr>
<tr><td colspan="2"><me:LanguageToken TokenID="COPYRIGHTMESSAGE" runat="server" /></td></tr>
</table>
</form>
</body>
</html>

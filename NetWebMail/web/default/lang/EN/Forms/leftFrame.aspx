<%@ Page Language="C#" Inherits="NetWebMail.leftFrame" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Web Mail</title><me:StyleHeader runat="server" /></head>
<body class="ME_FolderListBackground">
<asp:Image id="imgCorpLogo" ImageUrl="~/default/skins/default/corp_logo.gif" AlternateText="" runat="server" />
</body>
</html>

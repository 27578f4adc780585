<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.import" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Import contacts</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmImport" enctype="multipart/form-data" runat="server">
<div class="ME_StandardText">A CSV file whose first line names the columns (Name, E-mail Address, First Name, Last Name, Business Phone...):</div>
<input type="file" id="txtFile" class="ME_Input" runat="server">
<input type="submit" class="ME_Button" value="Import">
<a href="list.aspx" class="ME_StandardText">Cancel</a>
</form>
</body>
</html>

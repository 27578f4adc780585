<%@ Page Language="C#" Inherits="NetWebMail.FilterDetails" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/enterprise/controls/uscStyleHeader.ascx" %>
<%@ Register TagPrefix="me" TagName="TabBar" Src="~/enterprise/controls/uscTabBarOptions.ascx" %>
<html>
<head><title>Options</title><me:StyleHeader runat="server" /></head>
<body class="ME_Messages">
<form id="frmFilterDetails" runat="server">
<me:TabBar id="uscTabBar" runat="server" />
<b class="ME_StandardText"><asp:Literal id="litMode" runat="server" /></b>
<table class="ME_StandardText">
<tr><td>Description</td><td><asp:TextBox id="txtDescription" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgFromStatus" Text="From contains" runat="server" /></td><td><asp:TextBox id="txtMsgFrom" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgToStatus" Text="To contains" runat="server" /></td><td><asp:TextBox id="txtMsgTo" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgCcStatus" Text="Cc contains" runat="server" /></td><td><asp:TextBox id="txtMsgCc" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgToOrCcStatus" Text="To or Cc contains" runat="server" /></td><td><asp:TextBox id="txtMsgToOrCc" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgAttachmentsStatus" Text="Attachment name contains" runat="server" /></td><td><asp:TextBox id="txtMsgAttachments" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgSubjectStatus" Text="Subject contains" runat="server" /></td><td><asp:TextBox id="txtMsgSubject" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td><asp:CheckBox id="chkMsgContainsStatus" Text="Message contains" runat="server" /></td><td><asp:TextBox id="txtMsgContains" CssClass="ME_Input" Columns="40" runat="server" /></td></tr>
<tr><td>Action</td><td><asp:DropDownList id="ddlActions" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
<asp:Label id="lblData" Text="Folder" Visible="false" runat="server" /> <asp:DropDownList id="ddlFolder" Visible="false" CssClass="ME_DropDownList" runat="server" /></td></tr>
</table>
<asp:Button id="btnAction" CssClass="ME_Button" runat="server" />
<asp:Button id="btnCancel" Text="Cancel" CssClass="ME_Button" runat="server" />
</form>
</body>
</html>

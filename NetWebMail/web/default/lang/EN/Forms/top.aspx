<%@ Page Language="C#" Inherits="NetWebMail.top" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Web Mail</title><me:StyleHeader runat="server" />
<script type="text/javascript">
function loader(src) { var i = new Image(); i.src = src; return i; }
function OpenNewWindow(url, w, h) { window.open(url, '_blank', 'width=' + w + ',height=' + h + ',resizable=yes,scrollbars=yes'); }
function DeleteMarkedMessages() {
  var f = window.parent.Messages.document.forms[0];
  if (f && f.elements['Action']) { f.elements['Action'].value = 'Delete'; f.submit(); }
}
</script>
</head>
<body class="ME_ButtonBG">
<table class="ME_ButtonBG" cellpadding="4"><tr>
<td align="center"><asp:HyperLink id="hlCompose" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgCompose" name="imgCompose" runat="server" /><br><asp:Label id="lblCompose" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlCheckInbox" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgCheckInbox" name="imgCheckInbox" runat="server" /><br><asp:Label id="lblCheckInbox" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlDelete" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgDelete" name="imgDelete" runat="server" /><br><asp:Label id="lblDelete" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlOption" NavigateUrl="javascript:void(0)" runat="server"><asp:Image id="imgOption" name="imgOption" runat="server" /><br><asp:Label id="lblOptions" runat="server" /></asp:HyperLink></td>
<td align="center"><asp:HyperLink id="hlLogoff" Target="_top" runat="server"><asp:Image id="imgLogoff" name="imgLogOff" runat="server" /><br><asp:Label id="lblLogOff" runat="server" /></asp:HyperLink></td>
</tr></table>
</body>
</html>

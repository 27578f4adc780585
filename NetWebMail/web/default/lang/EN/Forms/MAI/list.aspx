<%@ Page Language="C#" Inherits="NetWebMail.List" EnableEventValidation="false" %>
<%@ Register TagPrefix="me" TagName="StyleHeader" Src="~/default/controls/uscStyleHeader.ascx" %>
<html>
<head><title>Messages</title><me:StyleHeader runat="server" />
<script type="text/javascript">
function PurgeAll(url) { if (confirm('Delete all the messages in this folder?')) window.location = url; }
function MarkAsUnread(c2, c4, c5, c6, c7, img) {
  var c = document.getElementById(c2), ids = [c4, c5, c6, c7];
  if (c && c.getElementsByTagName('img').length > 0) c.getElementsByTagName('img')[0].src = img;
  for (var i = 0; i < ids.length; i++) { c = document.getElementById(ids[i]); if (c) c.className = ''; }
}
</script>
</head>
<body class="ME_Messages">
<form id="frmList" runat="server">
<input type="hidden" name="Action" value="">
<input type="hidden" name="CurrentPageIndex" value="<%= GetCurrentPageIndex() %>">
<asp:Table id="tblSearch" Width="100%" CssClass="ME_ButtonBG" runat="server"><asp:TableRow><asp:TableCell CssClass="ME_StandardText">
Search <asp:TextBox id="txtSearchString" CssClass="ME_Input" runat="server" />
in <asp:DropDownList id="ddlSearchLocation" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnSearch" Text="Search" CssClass="ME_Button" runat="server" />
</asp:TableCell></asp:TableRow></asp:Table>
<table width="100%" class="ME_ButtonBG"><tr>
<td class="ME_StandardText"><b><asp:Literal id="litRelativeFolder" runat="server" /></b></td>
<td class="ME_StandardText">Move selected to <asp:DropDownList id="ddlTargetFolders" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnMove" Text="Move" CssClass="ME_Button" OnClick="MoveSelectedItems" runat="server" /></td>
<td class="ME_StandardText"><asp:LinkButton id="lnkPrev" OnClick="PrevButtonClicked" runat="server">&lt; Previous</asp:LinkButton>
Page <asp:DropDownList id="ddlPages" AutoPostBack="true" CssClass="ME_DropDownList" runat="server" />
<asp:Button id="btnGoTo" Text="Go" CssClass="ME_Button" runat="server" />
<asp:LinkButton id="lnkNext" OnClick="NextButtonClicked" runat="server">Next &gt;</asp:LinkButton></td>
<asp:Literal id="litDeleteAllButton" runat="server" />
</tr></table>
<asp:Literal id="litDiv" runat="server" />
<asp:Table id="tblMessages" Width="100%" CellPadding="0" CellSpacing="0" runat="server"><asp:TableRow><asp:TableCell>
<asp:DataGrid id="MessagesGrid" AutoGenerateColumns="false" AllowPaging="true" AllowSorting="true" Width="100%" CellPadding="2" GridLines="None" CssClass="ME_StandardText" runat="server">
<HeaderStyle CssClass="ME_ButtonBG" />
<ItemStyle CssClass="ME_List0" />
<AlternatingItemStyle CssClass="ME_List1" />
<PagerStyle Visible="false" />
<Columns>
<asp:TemplateColumn><ItemTemplate><asp:CheckBox id="SelectThis" runat="server" /></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="!" SortExpression="Importance"><ItemTemplate><%# Server.HtmlEncode(Eval("Importance", "{0}")) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Read" SortExpression="[Read Status]"><ItemTemplate><img src="<%# GetPreviewImageFilename(WebPrep_ReadStatus(Eval("Read Status", "{0}"), Eval("Read Status", "{0}"))) %>" alt=""></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn>
<HeaderTemplate><asp:ImageButton id="imgButAttachmentsHeader" CommandName="Attachments" OnClick="imgButton_Click" ImageUrl='<%# Session["skin"] + "PaperClip.gif" %>' AlternateText="Attachments" runat="server" /></HeaderTemplate>
<ItemTemplate><asp:Image ImageUrl='<%# Session["skin"] + "PaperClip.gif" %>' Visible='<%# Eval("Attachments") %>' AlternateText="Attachment" runat="server" /></ItemTemplate>
</asp:TemplateColumn>
<asp:TemplateColumn HeaderText="From" SortExpression="From"><ItemTemplate><%# WebPrep_AddressAlias(Eval(GetSenderSortExpressionText(), "{0}")) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Subject" SortExpression="Subject"><ItemTemplate>
<a href="read.aspx?Mode=Read&amp;ID=<%# Server.UrlEncode(Eval("MessageID", "{0}")) %>&amp;Folder=<%# Server.UrlEncode(RelativeFolderPath) %>&amp;URI=<%# Server.UrlEncode(Request["URI"]) %>&amp;Page=<%# GetCurrentPageIndex() %>&amp;SortMode=<%# Server.UrlEncode(DV.Sort) %>" onclick="window.open(this.href, '_blank', 'width=720,height=600,resizable=yes,scrollbars=yes'); return false;"><img src="<%# Session["skin"] %>icon_readlaunch.gif" alt="Open in a new window"></a>
<a href="preview.aspx?ID=<%# Server.UrlEncode(Eval("MessageID", "{0}")) %>&amp;Folder=<%# Server.UrlEncode(RelativeFolderPath) %>&amp;URI=<%# Server.UrlEncode(Request["URI"]) %>&amp;Page=<%# GetCurrentPageIndex() %>" target="PreviewPane"><%# WebPrep_Subject(Eval("Subject", "{0}")) %></a>
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Received" SortExpression="Received"><ItemTemplate><%# WebPrep_ReceivedDate(Eval("Received", "{0}")) %></ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="Size" SortExpression="Size"><ItemTemplate><%# WebPrep_Size(Eval("Size", "{0}")) %></ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
</asp:TableCell></asp:TableRow></asp:Table>
<table width="100%"><asp:Literal id="litMessage" runat="server" /></table>
</div>
<asp:DataGrid id="grd" Visible="false" runat="server" />
<audio id="BGSOUND_ID" autoplay></audio>
</form>
</body>
</html>

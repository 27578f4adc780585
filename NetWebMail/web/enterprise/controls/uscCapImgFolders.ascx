<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscCapImgFolders" %>
<table class="ME_Menucap" width="100%" cellpadding="2" cellspacing="0">
<tr><td><asp:Literal id="liCap" runat="server" /><% if (ToggleElement != "") { %><a href="#" class="ME_Nolink" onclick="var d=document.getElementById('<%= ToggleElement %>');if(d)d.style.display=d.style.display=='none'?'':'none';return false;"><b><%= oLanguageTokens.GetTokenValue(Text) %></b></a><% } else { %><b><%= oLanguageTokens.GetTokenValue(Text) %></b><% } %></td></tr>
</table>

<%@ Control Language="C#" Inherits="NetWebMail.uscDisplayUsage" %>
<%@ Register TagPrefix="me" TagName="CapImg" Src="~/default/controls/uscCapImg.ascx" %>
<me:CapImg id="UscCapImg" Text="Mailbox usage" runat="server" />
<asp:Table id="tblShowUsage" Width="100%" CssClass="ME_StandardText" runat="server" />

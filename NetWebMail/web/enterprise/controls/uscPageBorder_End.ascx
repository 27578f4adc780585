<%@ Control Language="C#" Inherits="NetWebMail.Enterprise.uscPageBorder_End" %>
</td></tr></table>

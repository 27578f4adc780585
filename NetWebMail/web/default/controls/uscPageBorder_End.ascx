<%@ Control Language="C#" Inherits="NetWebMail.uscPageBorder_End" %>
</td></tr></table>

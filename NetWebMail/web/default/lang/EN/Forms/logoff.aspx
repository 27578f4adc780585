<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.logoff" %>

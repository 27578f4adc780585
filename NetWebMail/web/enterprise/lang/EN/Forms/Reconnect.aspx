<%@ Page Language="C#" Inherits="NetWebMail.Enterprise.Reconnect" %>

<%@ Page Language="C#" Inherits="NetWebMail._default1" %>

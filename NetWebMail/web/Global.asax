<%@ Application Language="C#" Inherits="NetWebMail.Global" %>

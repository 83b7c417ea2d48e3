<%@ Application Language="C#" Inherits="CustomAuthenticationDemo2003.Global" %>

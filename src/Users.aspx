<%@ Page Language="C#" AutoEventWireup="false" Inherits="CustomAuthenticationDemo2003.Users" %>
<html>
<body>
  <form runat="server">
    <asp:Button id="btnLogin" runat="server" Text="Login" />
  </form>
</body>
</html>

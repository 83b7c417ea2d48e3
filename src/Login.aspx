<%@ Page Language="C#" AutoEventWireup="false" Inherits="CustomAuthenticationDemo2003.Login" %>
<html>
<body>
  <form runat="server">
    <asp:Label id="Label2" runat="server" Text="Username (DOMAIN\name)" AssociatedControlID="txtUsername" />
    <asp:TextBox id="txtUsername" runat="server" /><br />
    <asp:Label id="Label1" runat="server" Text="Password" AssociatedControlID="txtPassword" />
    <asp:TextBox id="txtPassword" runat="server" TextMode="Password" /><br />
    <asp:Button id="btnLogin" runat="server" Text="Login" />
    <asp:Label id="lblFailed" runat="server" Text="Sign-in failed: check your domain, name and password." />
  </form>
</body>
</html>

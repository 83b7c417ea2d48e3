<%@ Page Language="C#" AutoEventWireup="false" Inherits="CustomAuthenticationDemo2003.Main" %>
<html>
<body>
  <form runat="server">
    <asp:Button id="btnUsers" runat="server" Text="Users" />
  </form>
</body>
</html>

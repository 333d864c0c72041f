<%@ Page Language="C#" AutoEventWireup="false" Inherits="Example.Login" %>
<html>
<body>
  <form id="frmLogin" runat="server">
    User name <asp:TextBox ID="txtUserName" runat="server" />
    Password <asp:TextBox ID="txtPassword" runat="server" TextMode="Password" />
    <asp:Button ID="btnLogin" runat="server" Text="Login" OnClick="btnLogin_Click" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>

<%@ Page AutoEventWireup="false" Inherits="Symera.Login" %>
<html>
<head><title>Log in</title></head>
<body>
    <form id="LoginForm" runat="server">
        <p>User name <asp:TextBox id="txtUsername" runat="server" /></p>
        <p>Password <asp:TextBox id="txtPassword" TextMode="Password" runat="server" /></p>
        <p><asp:Button id="LoginButton" Text="Log in" runat="server" /> <asp:Label id="lblMessage" runat="server" /></p>
    </form>
</body>
</html>

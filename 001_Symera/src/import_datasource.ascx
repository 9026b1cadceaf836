<%@ Control AutoEventWireup="false" Inherits="Symera.admin_ImportDatasource" %>
<h2><asp:Label id="lblTitle" Text="Import links" runat="server" /></h2>
<p>Source <asp:DropDownList id="ddlType" runat="server">
    <asp:ListItem Value="file">A file</asp:ListItem>
    <asp:ListItem Value="server">A database server</asp:ListItem>
</asp:DropDownList></p>
<asp:Panel id="pnlDatasource" runat="server"><p>File <input type="file" id="dsUpload" runat="server" /></p></asp:Panel>
<asp:Panel id="pnlServer" runat="server"><p>Server <asp:TextBox id="txtServer" runat="server" /></p></asp:Panel>
<asp:Panel id="pnlUsername" runat="server"><p>User name <asp:TextBox id="txtUsername" runat="server" /></p></asp:Panel>
<asp:Panel id="pnlPassword" runat="server"><p>Password <asp:TextBox id="txtPassword" TextMode="Password" runat="server" /></p></asp:Panel>
<asp:Panel id="pnlTable" runat="server"><p>Table <asp:TextBox id="txtTable" runat="server" /></p></asp:Panel>
<p><asp:Button id="SaveChanges" Text="Import" runat="server" /></p>

<%@ Control AutoEventWireup="false" Inherits="Symera.admin_EditUser" %>
<h2>Edit user</h2>
<p><asp:Button id="StatusButton" runat="server" /></p>
<p>User name <asp:TextBox id="txtUsername" runat="server" /></p>
<p>Real name <asp:TextBox id="txtRealName" runat="server" /></p>
<p>E-mail <asp:TextBox id="txtEmail" runat="server" /></p>
<p>New password <asp:TextBox id="txtPassword" TextMode="Password" runat="server" /> (leave empty to keep it)</p>
<p><asp:Button id="SaveChanges" Text="Save" runat="server" /></p>
<h3>Roles</h3>
<p><asp:ListBox id="lstRoles" runat="server" /> <asp:Button id="DeleteRole" Text="Remove role" runat="server" /></p>
<p><asp:DropDownList id="ddlRoles" runat="server" /> <asp:Button id="AddRole" Text="Add role" runat="server" /></p>

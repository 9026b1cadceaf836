<%@ Control AutoEventWireup="false" Inherits="Symera.ModerateAlerter" %>
<p><asp:Label id="lblModerateAlert" runat="server" /></p>

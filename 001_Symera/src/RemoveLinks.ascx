<%@ Control AutoEventWireup="false" Inherits="Symera.admin_RemoveLinks" %>
<h2>Remove link-backs</h2>
<p>Activation key
    <asp:TextBox id="txt1" Columns="5" MaxLength="5" runat="server" /> -
    <asp:TextBox id="txt2" Columns="5" MaxLength="5" runat="server" /> -
    <asp:TextBox id="txt3" Columns="5" MaxLength="5" runat="server" /> -
    <asp:TextBox id="txt4" Columns="5" MaxLength="5" runat="server" /> -
    <asp:TextBox id="txt5" Columns="5" MaxLength="5" runat="server" />
    <asp:Button id="VerifyButton" Text="Verify" runat="server" /></p>
<asp:Panel id="pnlResults" Visible="false" runat="server">
    <p>Registrant: <asp:Label id="lblRegistrant" runat="server" /></p>
    <p>Directory: <asp:Label id="lblDirectory" runat="server" /></p>
    <p><asp:CheckBox id="chkConfirm" Enabled="false" Text="This is me and my link directory" runat="server" /></p>
</asp:Panel>
<p><asp:Button id="RemoveLinks" Text="Remove link-backs" Enabled="false" runat="server" /></p>

<%@ Control AutoEventWireup="false" Inherits="Symera.Menu" %>
<%@ Register TagPrefix="st" Namespace="SimpleTabStrip" Assembly="SimpleTabStrip" %>
<st:TabStrip id="MainMenu" Visible="false" runat="server" />
<asp:Repeater id="repTabs" runat="server">
    <HeaderTemplate><table class="TabStrip" cellpadding="3" cellspacing="0"><tr></HeaderTemplate>
    <ItemTemplate><td class='<%# GetClass(Convert.ToInt32(Eval("TabId"))) %>'><a class="MenuLink" href='<%# GetLink(Convert.ToString(Eval("link"))) %>'><%# Eval("text") %></a></td></ItemTemplate>
    <FooterTemplate><td class="Tab" width="100%"></td></tr></table></FooterTemplate>
</asp:Repeater>

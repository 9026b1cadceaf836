<%@ Control AutoEventWireup="false" Inherits="Symera.Moderate" %>
<h2>Links waiting for moderation</h2>
<asp:DataGrid id="dgLinks" DataKeyField="LinkId" AutoGenerateColumns="false" runat="server">
    <Columns>
        <asp:TemplateColumn><ItemTemplate><asp:CheckBox id="chkAccept" runat="server" /></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="LinkName" HeaderText="Name" />
        <asp:BoundColumn DataField="ShortDescription" HeaderText="Description" />
        <asp:TemplateColumn HeaderText="Address"><ItemTemplate><%# System.Web.HttpUtility.HtmlEncode(Eval("Location")) %></ItemTemplate></asp:TemplateColumn>
        <asp:BoundColumn DataField="UserName" HeaderText="Posted by" />
        <asp:ButtonColumn CommandName="Open" Text="Edit" />
    </Columns>
</asp:DataGrid>
<p><asp:Button id="SelectAll" Text="Select all" runat="server" />
    <asp:Button id="DeselectAll" Text="Deselect all" runat="server" />
    <asp:Button id="ApproveButton" Text="Approve" runat="server" />
    <asp:Button id="DeleteButton" Text="Delete" runat="server" /></p>

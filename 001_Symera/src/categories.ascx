<%@ Control AutoEventWireup="false" Inherits="Symera.admin_categories" %>
<h2>Categories</h2>
<h3>Add a category</h3>
<p>Name <asp:TextBox id="txtAddCatName" runat="server" />
    under <asp:DropDownList id="ddlAddCategories" DataTextField="CatName" DataValueField="CatId" runat="server" />
    <asp:Button id="AddButton" Text="Add" runat="server" /></p>
<h3>Delete a category</h3>
<p><asp:DropDownList id="ddlDeleteCategories" DataTextField="CatName" DataValueField="CatId" runat="server" />
    <asp:Button id="DeleteButton" Text="Delete" runat="server" /></p>
<h3>Rename or move a category</h3>
<p><asp:DropDownList id="ddlEditCategory" DataTextField="CatName" DataValueField="CatId" runat="server" />
    new name <asp:TextBox id="txtNewCatName" runat="server" />
    under <asp:DropDownList id="ddlNewSubCat" DataTextField="CatName" DataValueField="CatId" runat="server" />
    <asp:Button id="UpdateButton" Text="Save" runat="server" /></p>

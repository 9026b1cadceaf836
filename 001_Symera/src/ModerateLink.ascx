<%@ Control AutoEventWireup="false" Inherits="Symera.ModerateLink" %>
<%@ Register TagPrefix="ftb" Namespace="FreeTextBoxControls" Assembly="FreeTextBox" %>
<h2>Edit link</h2>
<p>Name <asp:TextBox id="txtLinkName" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="txtLinkName" ErrorMessage="A name is required." runat="server" /></p>
<p>Short description <asp:TextBox id="txtSDesc" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="txtSDesc" ErrorMessage="A short description is required." runat="server" /></p>
<p>Address <asp:TextBox id="txtUrl" runat="server" /> <asp:HyperLink id="VisitLink" Text="Visit" Target="_blank" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" ControlToValidate="txtUrl" ErrorMessage="An address is required." runat="server" />
    <asp:RegularExpressionValidator id="RegularExpressionValidator1" ControlToValidate="txtUrl" ValidationExpression="https?://.+" ErrorMessage="The address must start with http:// or https://." runat="server" /></p>
<p>Description<br /><ftb:FreeTextBox id="txtLDesc" Rows="6" Columns="60" runat="server" /></p>
<h3>Categories</h3>
<p><asp:ListBox id="lstCategories" DataTextField="CatName" DataValueField="CatId" runat="server" />
    <asp:Button id="DeleteSelected" Text="Remove" CausesValidation="false" runat="server" /></p>
<p><asp:DropDownList id="ddlCategories" DataTextField="CatName" DataValueField="CatId" runat="server" />
    <asp:Button id="AddSelected" Text="Add" CausesValidation="false" runat="server" /></p>
<p><asp:LinkButton id="Accept" Text="Save" runat="server" /> <asp:HyperLink id="Cancel" Text="Cancel" runat="server" /></p>

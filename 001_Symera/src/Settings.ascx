<%@ Control AutoEventWireup="false" Inherits="Symera.admin_Settings" %>
<h2>Settings</h2>
<h3>Directory</h3>
<p>Directory name <asp:TextBox id="txtDirectoryName" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator5" ControlToValidate="txtDirectoryName" ErrorMessage="*" runat="server" /></p>
<p>Link prefix <asp:TextBox id="txtLinkPrefix" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator6" ControlToValidate="txtLinkPrefix" ErrorMessage="*" runat="server" /></p>
<p>Language <asp:DropDownList id="ddlLanguages" runat="server" /></p>
<p>Latest links shown <asp:TextBox id="txtLatestLinks" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator1" ControlToValidate="txtLatestLinks" ErrorMessage="*" runat="server" /></p>
<p>Links per page <asp:TextBox id="txtLinkPageSize" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator2" ControlToValidate="txtLinkPageSize" ErrorMessage="*" runat="server" /></p>
<p>Hot links shown <asp:TextBox id="txtHotLimit" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator3" ControlToValidate="txtHotLimit" ErrorMessage="*" runat="server" /></p>
<p>A link is new for <asp:TextBox id="txtLinkOld" runat="server" /> days
    <asp:RequiredFieldValidator id="RequiredFieldValidator13" ControlToValidate="txtLinkOld" ErrorMessage="*" runat="server" /></p>
<p>Open links in <asp:DropDownList id="ddlOpenLinksIn" runat="server">
    <asp:ListItem Value="0">the same window</asp:ListItem>
    <asp:ListItem Value="1">a new window</asp:ListItem>
</asp:DropDownList></p>
<p><asp:CheckBox id="chkShowClicks" Text="Show clicks" runat="server" /></p>
<p><asp:CheckBox id="BrowserStats" Text="Record browsers" runat="server" /></p>
<h3>Mail</h3>
<p><asp:CheckBox id="chkEmailNotify" Text="Notify posters by e-mail" AutoPostBack="true" runat="server" /></p>
<p>SMTP server <asp:TextBox id="txtSmtpServer" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator7" ControlToValidate="txtSmtpServer" ErrorMessage="*" runat="server" /></p>
<p>SMTP port <asp:TextBox id="txtSmtpPort" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator8" ControlToValidate="txtSmtpPort" ErrorMessage="*" runat="server" /></p>
<p>SMTP user name <asp:TextBox id="txtSmtpUsername" runat="server" /></p>
<p>SMTP password <asp:TextBox id="txtSmtpPassword" runat="server" /></p>
<p>Mail from <asp:TextBox id="txtMailFrom" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator11" ControlToValidate="txtMailFrom" ErrorMessage="*" runat="server" /></p>
<h3>Uploads</h3>
<p><asp:CheckBox id="chkEnableUpload" Text="Allow file uploads" AutoPostBack="true" runat="server" /></p>
<p>Keep files <asp:DropDownList id="ddlUploadMode" AutoPostBack="true" runat="server">
    <asp:ListItem Value="0">on disk</asp:ListItem>
    <asp:ListItem Value="1">in the database</asp:ListItem>
</asp:DropDownList></p>
<p>Upload folder <asp:TextBox id="txtUploadPath" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator12" ControlToValidate="txtUploadPath" ErrorMessage="*" runat="server" /></p>
<p>Largest file (KB) <asp:TextBox id="txtMaxFileSize" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator9" ControlToValidate="txtMaxFileSize" ErrorMessage="*" runat="server" /></p>
<p>Files per link <asp:TextBox id="txtMaxLink" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator10" ControlToValidate="txtMaxLink" ErrorMessage="*" runat="server" /></p>
<p>Banned extensions <asp:TextBox id="txtBannedExtensions" runat="server" />
    <asp:RequiredFieldValidator id="RequiredFieldValidator14" ControlToValidate="txtBannedExtensions" ErrorMessage="*" runat="server" /></p>
<p><asp:Button id="SaveSettings" Text="Save" runat="server" /></p>

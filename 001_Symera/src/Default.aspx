<%@ Page AutoEventWireup="false" Inherits="Symera._Default" %>
<html>
<head>
    <title>Link directory</title>
    <style type="text/css">
        .TabStrip { width: 100%; border-bottom: 1px solid #888; }
        .Tab { background: #eee; }
        .SelectedTab { background: #fff; font-weight: bold; border: 1px solid #888; border-bottom: none; }
    </style>
</head>
<body>
    <form id="MainForm" enctype="multipart/form-data" runat="server">
        <asp:PlaceHolder id="Top" runat="server" />
        <p><a href="Login.aspx">Log in</a></p>
        <asp:PlaceHolder id="Main" runat="server" />
    </form>
</body>
</html>

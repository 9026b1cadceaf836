<%@ Control AutoEventWireup="false" Inherits="Symera.admin_index" %>
<h2>Administration</h2>
<ul>
    <li><a href='<%# GetLink("categories") %>'>Categories</a></li>
    <li><a href='<%# GetLink("settings") %>'>Settings</a></li>
    <li><a href='<%# GetLink("removelinks") %>'>Remove link-backs</a></li>
    <li><a href='<%# GetLink("import") %>'>Import</a></li>
</ul>

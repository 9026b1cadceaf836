<%@ Application Inherits="Symera.GlobalApplication" %>

<%@ Application Inherits="WebSuite.Global_asax" %>

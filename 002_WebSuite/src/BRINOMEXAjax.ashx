<%@ WebHandler Class="WebSuite.BRINOMEXAjax" %>

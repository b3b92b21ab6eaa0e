<%@ WebHandler Class="WebSuite.GetItems" %>

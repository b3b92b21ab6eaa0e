<%@ Page AutoEventWireup="false" CodeBehind="Filter.aspx.vb" Inherits="WebSuite.Filter" %>
<!DOCTYPE html>
<html>
<head>
    <title>Filters</title>
</head>
<body>
    <form id="frmFilter" runat="server">
        <asp:Label ID="lblTitle" runat="server" Font-Bold="true" />
        <br />
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" />
        <asp:CheckBoxList ID="cblIDs" runat="server" />
        <asp:Button ID="btnSave" runat="server" Text="Save" />
    </form>
</body>
</html>

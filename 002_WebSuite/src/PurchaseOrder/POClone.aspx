<%@ Page AutoEventWireup="false" CodeBehind="POClone.aspx.vb" Inherits="WebSuite.PurchaseOrder_POClone" %>
<!DOCTYPE html>
<html>
<head>
    <title>Clone Purchase Order</title>
</head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="lblClone" runat="server" /></p>
        <asp:Label ID="lblNewPONumber" runat="server" AssociatedControlID="txtNewPONumber" Text="New Number:" />
        <asp:TextBox ID="txtNewPONumber" runat="server" MaxLength="50" />
        <br />
        <asp:Button ID="cmdClone" runat="server" Text="Clone" />
        <input type="button" id="cmdCancel" value="Cancel" onclick="window.close();" />
    </form>
</body>
</html>

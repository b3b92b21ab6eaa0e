<%@ Page AutoEventWireup="false" CodeBehind="POTransHistory.aspx.vb" Inherits="WebSuite.PurchaseOrder_POTransHistory" %>
<!DOCTYPE html>
<html>
<head>
    <title>Received Items</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:DataGrid ID="gridReceived" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:BoundColumn DataField="ItemID" HeaderText="Item" />
                <asp:BoundColumn DataField="Description" HeaderText="Description" />
                <asp:BoundColumn DataField="Units" HeaderText="Units" />
                <asp:BoundColumn DataField="Rate" HeaderText="Rate" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>

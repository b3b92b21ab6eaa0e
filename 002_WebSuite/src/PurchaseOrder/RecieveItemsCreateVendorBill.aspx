<%@ Page AutoEventWireup="false" CodeBehind="RecieveItemsCreateVendorBill.aspx.vb" Inherits="WebSuite.PurchaseOrder_RecieveItemsCreateVendorBill" %>
<!DOCTYPE html>
<html>
<head>
    <title>Receive Items</title>
</head>
<body>
    <form id="form1" runat="server">
        <p><asp:Label ID="lblPONumber" runat="server" /></p>
        <asp:DataGrid ID="gridLines" runat="server" AutoGenerateColumns="False" DataKeyField="PODetailID">
            <Columns>
                <asp:TemplateColumn HeaderText="Received">
                    <ItemTemplate>
                        <asp:CheckBox ID="chkReceived" runat="server" />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="ItemID" HeaderText="Item" />
                <asp:BoundColumn DataField="Description" HeaderText="Description" />
                <asp:BoundColumn DataField="Units" HeaderText="Units" />
                <asp:BoundColumn DataField="Rate" HeaderText="Rate" />
            </Columns>
        </asp:DataGrid>
        <asp:Button ID="cmdReceive" runat="server" Text="Receive" />
        <asp:Button ID="cmdCancel" runat="server" Text="Cancel" />
    </form>
</body>
</html>

<%@ Page AutoEventWireup="false" CodeBehind="Default.aspx.vb" Inherits="WebSuite._Default" %>
<!DOCTYPE html>
<html>
<head>
    <title>Web Suite - Log in</title>
</head>
<body>
    <form id="frmLogin" runat="server">
        <asp:Panel ID="pnlLogin" runat="server" DefaultButton="btnLogin">
            <h2>Web Suite</h2>
            <table>
                <tr>
                    <td><asp:Label ID="lblUserID" runat="server" AssociatedControlID="txtUserID" Text="User ID" /></td>
                    <td><asp:TextBox ID="txtUserID" runat="server" MaxLength="50" /></td>
                </tr>
                <tr>
                    <td><asp:Label ID="lblPassword" runat="server" AssociatedControlID="txtPassword" Text="Password" /></td>
                    <td><asp:TextBox ID="txtPassword" runat="server" TextMode="Password" MaxLength="255" /></td>
                </tr>
                <tr>
                    <td></td>
                    <td><asp:Button ID="btnLogin" runat="server" Text="Log in" /></td>
                </tr>
            </table>
        </asp:Panel>
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" EnableViewState="false" />
        <asp:Panel ID="pnlLinks" runat="server" Visible="false">
            <h2>Web Suite</h2>
            <p><asp:Label ID="lblWelcome" runat="server" /></p>
            <ul>
                <li><asp:HyperLink ID="lnkPurchaseOrder" runat="server" NavigateUrl="~/PurchaseOrder/PurchaseOrder.aspx" /></li>
                <li><asp:HyperLink ID="lnkAllocate" runat="server" NavigateUrl="~/AllocateHrsUnits/Project_AllocateHrsUnits.aspx" Text="Allocate Hours &amp; Units" /></li>
                <li><asp:HyperLink ID="lnkCopyTo" runat="server" NavigateUrl="~/Security/CopyTo.aspx" Text="Copy Security" /></li>
            </ul>
        </asp:Panel>
    </form>
</body>
</html>

<%@ Page AutoEventWireup="false" CodeBehind="frmNotificationSubscribers.aspx.vb" Inherits="WebSuite.AllocateHrsUnits.frmNotificationSubscribers" %>
<!DOCTYPE html>
<html>
<head>
    <title>Notification Subscribers</title>
</head>
<body>
    <form id="form1" runat="server">
        <h3>Notification Subscribers</h3>
        <asp:Label ID="lblMessage" runat="server" EnableViewState="false" />
        <asp:DataGrid ID="gridMembers" runat="server" AutoGenerateColumns="False" DataKeyField="MemberKey">
            <Columns>
                <asp:BoundColumn DataField="EmployeeID" HeaderText="Employee / Group" />
                <asp:BoundColumn DataField="Kind" HeaderText="Type" />
                <asp:BoundColumn DataField="Method" HeaderText="Notify By" />
                <asp:BoundColumn DataField="Upon" HeaderText="Notify Upon" />
                <asp:ButtonColumn CommandName="Remove" Text="Remove" />
            </Columns>
        </asp:DataGrid>
        <asp:Panel ID="pnlAdd" runat="server">
            <asp:DropDownList ID="ddMember" runat="server" />
            <asp:DropDownList ID="ddMethod" runat="server">
                <asp:ListItem Value="0" Text="Message" />
                <asp:ListItem Value="1" Text="E-mail" />
                <asp:ListItem Value="2" Text="Message and E-mail" />
            </asp:DropDownList>
            <asp:DropDownList ID="ddNotifyUpon" runat="server">
                <asp:ListItem Value="1" Text="On Update" />
                <asp:ListItem Value="2" Text="On Completion" />
            </asp:DropDownList>
            <asp:Button ID="btnAdd" runat="server" Text="Add" />
        </asp:Panel>
        <input type="button" value="Close" onclick="window.close();" />
    </form>
</body>
</html>

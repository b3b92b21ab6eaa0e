<%@ Page AutoEventWireup="false" CodeBehind="frmWorkflow.aspx.vb" Inherits="WebSuite.frmWorkflow" %>
<!DOCTYPE html>
<html>
<head>
    <title>Workflow</title>
</head>
<body>
    <form id="form1" runat="server">
        <asp:DataGrid ID="dgWorkflow" runat="server" AutoGenerateColumns="False">
            <Columns>
                <asp:BoundColumn DataField="LastUpdated" HeaderText="Date" DataFormatString="{0:g}" />
                <asp:BoundColumn DataField="EmployeeID" HeaderText="Employee" />
                <asp:BoundColumn DataField="StatusLabel" HeaderText="Status" />
            </Columns>
        </asp:DataGrid>
    </form>
</body>
</html>

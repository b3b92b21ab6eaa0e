<%@ Page AutoEventWireup="false" CodeBehind="SubmitForm.aspx.vb" Inherits="WebSuite.SubmitForm" %>
<!DOCTYPE html>
<html>
<head>
    <title>Submit</title>
</head>
<body>
    <form id="form1" runat="server">
        <table>
            <tr>
                <td>PO Number:</td>
                <td><asp:Label ID="lblPONumber" runat="server" /></td>
            </tr>
            <tr>
                <td>Vendor:</td>
                <td><asp:Label ID="lblVendor" runat="server" /></td>
            </tr>
            <tr>
                <td>Status:</td>
                <td><asp:Label ID="lblStatus" runat="server" /></td>
            </tr>
        </table>
        <asp:Button ID="btnSubmit" runat="server" Text="Submit" />
        <asp:Button ID="btnApprove" runat="server" Text="Approve" />
        <asp:Button ID="btnReject" runat="server" Text="Reject" />
        <asp:Button ID="btnCancel" runat="server" Text="Cancel" />
    </form>
</body>
</html>

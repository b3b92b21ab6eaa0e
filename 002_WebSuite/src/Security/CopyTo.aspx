<%@ Page AutoEventWireup="false" CodeBehind="../CopyTo.aspx.vb" Inherits="WebSuite.CopyTo" %>
<!DOCTYPE html>
<html>
<head>
    <title>Copy Security</title>
    <script type="text/javascript" src="../Scripts/WebSuite.js"></script>
</head>
<body>
    <form id="Form1" runat="server">
        <asp:Panel ID="Panel1" runat="server">
            <asp:Label ID="Label3" runat="server" Text="Copy security settings from one user to another"></asp:Label>
            <br />
            <asp:Label ID="Label1" runat="server" Text="Copy From:"></asp:Label>
            <asp:TextBox ID="txtCopyFrom" runat="server"></asp:TextBox>
            <asp:Image ID="imgList1" runat="server" ImageUrl="../images/Buttons/List.gif" AlternateText="List" />
            <br />
            <asp:Label ID="Label2" runat="server" Text="Copy To:"></asp:Label>
            <asp:TextBox ID="txtCopyTo" runat="server"></asp:TextBox>
            <asp:Image ID="imgLst2" runat="server" ImageUrl="../images/Buttons/List.gif" AlternateText="List" />
            <select id="lstMatch" size="8" style="position:absolute; display:none;"></select>
        </asp:Panel>
        <asp:Panel ID="pnlBottom" runat="server">
            <asp:ImageButton ID="cmbSave" runat="server" ImageUrl="../images/Buttons/Save.gif" AlternateText="Save" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Save"></asp:LinkButton>
            <asp:ImageButton ID="cmbCancel" runat="server" ImageUrl="../images/Buttons/Cancel.gif" AlternateText="Cancel" />
            <asp:LinkButton ID="lnkCancel" runat="server" Text="Cancel"></asp:LinkButton>
        </asp:Panel>
    </form>
</body>
</html>

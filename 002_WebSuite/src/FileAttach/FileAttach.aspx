<%@ Page AutoEventWireup="false" CodeBehind="FileAttach.aspx.vb" Inherits="WebSuite.FileAttach" %>
<!DOCTYPE html>
<html>
<head>
    <title>Attach Files</title>
</head>
<body>
    <form id="form1" runat="server" enctype="multipart/form-data">
        <p>Files linked to <asp:Label ID="lblID" runat="server" /></p>
        <asp:ListBox ID="lstFiles" runat="server" DataTextField="Description" DataValueField="LinkedFileID" Rows="8" Width="400" />
        <br />
        <asp:Button ID="btnRemove" runat="server" Text="Remove" />
        <br />
        <asp:FileUpload ID="fuFile" runat="server" />
        <asp:Button ID="btnUpload" runat="server" Text="Upload" />
        <br />
        <input type="button" value="Close" onclick="window.close()" />
    </form>
</body>
</html>

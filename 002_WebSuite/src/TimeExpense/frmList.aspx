<%@ Page AutoEventWireup="false" CodeBehind="frmList.aspx.vb" Inherits="WebSuite.frmList" %>
<!DOCTYPE html>
<html>
<head>
    <title>List</title>
    <script type="text/javascript">
        // Puts the picked ID into the opener's box (an item's kind into its Service box), posts the opener back for
        // that box when bPostBack, and closes this window.
        function fp_Pick(box, id, kind, bPostBack) {
            var w = window.opener;
            if (w && !w.closed) {
                var txt = w.document.getElementById(box);
                if (txt) txt.value = id;
                var chk = w.document.getElementById('chkdServiceOrExp');
                if (chk && (kind == 'Service' || kind == 'Expense')) chk.checked = (kind == 'Service');
                if (bPostBack && w.__doPostBack) w.__doPostBack(box, '');
            }
            window.close();
            return false;
        }
    </script>
</head>
<body>
    <form id="frmList" runat="server">
        <asp:Label ID="lblMessage" runat="server" ForeColor="Red" />
        <asp:Table ID="tblList" runat="server" CellPadding="2" EnableViewState="false" />
    </form>
</body>
</html>

<%-- Stand-in for the report viewer: the report renderer is not part of this repository. The page shows what it was
     handed (stubs/ReportViewer/Report_View.aspx.vb): the report's name, its record selection formula and its parameters. --%>
<%@ Page AutoEventWireup="false" CodeBehind="../../../stubs/ReportViewer/Report_View.aspx.vb" Inherits="WebSuite.Report_View" %>
<!DOCTYPE html>
<html>
<head>
    <title>Report</title>
</head>
<body>
    <form id="form1" runat="server">
        <p>Report viewer stand-in: the report is not rendered here.</p>
        <table>
            <tr><td>Report</td><td><asp:Label ID="lblReport" runat="server" /></td></tr>
            <tr><td>Selection formula</td><td><asp:Label ID="lblSelFormula" runat="server" /></td></tr>
            <tr><td>Formula</td><td><asp:Label ID="lblFormula" runat="server" /></td></tr>
        </table>
        <asp:DataGrid ID="gridParameters" runat="server" AutoGenerateColumns="True" />
    </form>
</body>
</html>

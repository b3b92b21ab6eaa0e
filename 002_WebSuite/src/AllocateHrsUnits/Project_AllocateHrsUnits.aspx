<%@ Page AutoEventWireup="false" CodeBehind="Project_AllocateHrsUnits.aspx.vb" Inherits="WebSuite.AllocateHrsUnits.Project_AllocateHrsUnits" %>
<!DOCTYPE html>
<html>
<head>
    <title>Allocate Hours &amp; Units</title>
    <script type="text/javascript" src="../Scripts/WebSuite.js"></script>
</head>
<body>
    <form id="form1" runat="server">
        <asp:Panel ID="pannelTB" runat="server">
            <asp:ImageButton ID="btnHelp" runat="server" ImageUrl="../images/Buttons/Help.gif" AlternateText="Help" />
            <asp:LinkButton ID="lnkHelp" runat="server" Text="Help"></asp:LinkButton>
            <asp:ImageButton ID="btnPrint" runat="server" ImageUrl="../images/Buttons/Print.gif" AlternateText="Print" OnClientClick="return AllocateTogglePrint('spnPrintAllocation');" />
            <asp:LinkButton ID="lnkPrint" runat="server" Text="Print" OnClientClick="return AllocateTogglePrint('spnPrintAllocation');"></asp:LinkButton>
            <asp:ImageButton ID="btnNew" runat="server" ImageUrl="../images/Buttons/New.gif" AlternateText="New" />
            <asp:LinkButton ID="lnkNew" runat="server" Text="New"></asp:LinkButton>
            <asp:ImageButton ID="cmddelete" runat="server" ImageUrl="../images/Buttons/Delete.gif" AlternateText="Delete" Enabled="False" />
            <asp:LinkButton ID="lnkDelete" runat="server" Text="Delete" Enabled="False"></asp:LinkButton>
            <asp:ImageButton ID="btnSave" runat="server" ImageUrl="../images/Buttons/Save.gif" AlternateText="Allocate" />
            <asp:LinkButton ID="lnkSave" runat="server" Text="Allocate"></asp:LinkButton>
            <asp:ImageButton ID="cmdUpdate" runat="server" ImageUrl="../images/Buttons/Update.gif" AlternateText="Update" Visible="False" Enabled="False" />
            <asp:LinkButton ID="lnkUpdate" runat="server" Text="Update" Visible="False" Enabled="False"></asp:LinkButton>
            <asp:Label ID="lblProjectGroup" runat="server" Text="Allocate Hours &amp; Units"></asp:Label>
            <asp:ImageButton ID="btnRefresh" runat="server" ImageUrl="../images/Buttons/Refresh.gif" AlternateText="Refresh" />
            <asp:LinkButton ID="lnkRefresh" runat="server" Text="Refresh"></asp:LinkButton>
            <asp:ImageButton ID="btnClose" runat="server" ImageUrl="../images/Buttons/Close.gif" AlternateText="Close" />
            <asp:LinkButton ID="lnkClose" runat="server" Text="Close"></asp:LinkButton>
            <span id="spnPrintAllocation" style="display:none;">
                <asp:LinkButton ID="lnkPrintAllocation1" runat="server" Text="Allocation Units Summary"></asp:LinkButton>
                <asp:LinkButton ID="lnkPrintAllocation2" runat="server" Text="Allocation Calendar"></asp:LinkButton>
                <asp:LinkButton ID="lnkPrintAllocation3" runat="server" Text="Allocation Calendar Summarized"></asp:LinkButton>
            </span>
        </asp:Panel>
        <asp:Panel ID="pnlAllocationView" runat="server" CssClass="BQTabElementInsideSelected">
            <asp:LinkButton ID="lnkAllocationView" runat="server" Text="Allocation View"></asp:LinkButton>
        </asp:Panel>
        <asp:Panel ID="pnlCalView" runat="server" CssClass="BQTabElementInside">
            <asp:LinkButton ID="lnkCalView" runat="server" Text="Calendar View"></asp:LinkButton>
        </asp:Panel>
        <div id="DivAllocationView" runat="server">
            <asp:Panel ID="panelmain" runat="server">
                <asp:Label ID="lblProjectID" runat="server" Text="Project ID:"></asp:Label>
                <asp:TextBox ID="txtProject" runat="server" AutoPostBack="True" autocomplete="off" onkeyup="AllocateGetItems(this,event,'ProjCtrl2Proj',null)"></asp:TextBox>
                <asp:Image ID="imgList" runat="server" ImageUrl="../images/Buttons/List.gif" AlternateText="List" onclick="AllocateGetItems(document.getElementById('txtProject'),null,'ProjCtrl2Proj',null)" />
                <asp:Label ID="lblViewBy" runat="server" Text="View By:"></asp:Label>
                <asp:DropDownList ID="ddViewBy" runat="server" AutoPostBack="True"></asp:DropDownList>
                <asp:CheckBox ID="chk_Vendor" runat="server" AutoPostBack="True" Text="Show Vendors" />
                <asp:CheckBox ID="chk_Conflict" runat="server" AutoPostBack="True" Text="Warn about conflicts" />
            </asp:Panel>
            <asp:Panel ID="panelmain2" runat="server">
                <asp:Label ID="lblActivity" runat="server" Text="Activity / Expense:"></asp:Label>
                <asp:TextBox ID="txtActivity" runat="server" autocomplete="off" onkeyup="AllocateGetItems(this,event,'ProjCtrl2Act','hdnActivity')"></asp:TextBox>
                <asp:Image ID="imgLstAct" runat="server" ImageUrl="../images/Buttons/List.gif" AlternateText="List" onclick="AllocateGetItems(document.getElementById('txtActivity'),null,'ProjCtrl2Act','hdnActivity')" />
                <asp:Label ID="lblControlUnits" runat="server" Text="Hours / Units:"></asp:Label>
                <asp:TextBox ID="txtControlUnits" runat="server" onkeypress="return NumericOnly(event)"></asp:TextBox>
                <asp:Label ID="Label1" runat="server" Text="Start Date:"></asp:Label>
                <asp:TextBox ID="txtStartDate" runat="server"></asp:TextBox>
                <asp:Label ID="Label2" runat="server" Text="End Date:"></asp:Label>
                <asp:TextBox ID="txtEndDate" runat="server"></asp:TextBox>
                <asp:Label ID="lblDelay" runat="server" Text="Delay (Days):"></asp:Label>
                <asp:TextBox ID="txtDelay" runat="server" Text="0" onkeypress="return NumericOnly(event)"></asp:TextBox>
                <asp:Label ID="lblPercentComplete" runat="server" Text="% Complete:"></asp:Label>
                <asp:TextBox ID="txtPercentComplete" runat="server" Text="0" onkeypress="return NumericOnly(event)"></asp:TextBox>
                <asp:Label ID="lblPriority" runat="server" Text="Priority:"></asp:Label>
                <asp:DropDownList ID="ddPriority" runat="server"></asp:DropDownList>
                <asp:Label ID="lblPredecessorTask" runat="server" Text="Predecessor Task:"></asp:Label>
                <asp:DropDownList ID="ddPredecessorTask" runat="server"></asp:DropDownList>
                <asp:ImageButton ID="ImgNotifications" runat="server" ImageUrl="../images/Buttons/Notifications.gif" AlternateText="Notifications" Visible="False" />
                <asp:Label ID="lblEmployeeID" runat="server" Text="Employee ID:"></asp:Label>
                <asp:TextBox ID="txtEmployee" runat="server" AutoPostBack="True" autocomplete="off" onkeyup="AllocateGetItems(this,event,'ProjCtrl2EV','hdnEmployee')"></asp:TextBox>
                <asp:Image ID="imglstEmp" runat="server" ImageUrl="../images/Buttons/List.gif" AlternateText="List" onclick="AllocateGetItems(document.getElementById('txtEmployee'),null,'ProjCtrl2EV','hdnEmployee')" />
                <select id="lstMatch" size="8" style="position:absolute; display:none;"></select>
            </asp:Panel>
            <%-- Outside the panel: Mono indents a text area's content inside one, and the tab would become part of the memo. --%>
            <asp:Label ID="lblMemo" runat="server" Text="Memo:"></asp:Label>
            <img id="memoTimeStamp" runat="server" src="../images/Buttons/TimeStamp.gif" alt="Time stamp" />
            <asp:TextBox ID="txtAllocateMemo" runat="server" TextMode="MultiLine" Rows="4" Columns="60"></asp:TextBox>
            <asp:DataGrid ID="gridEmpControlData" runat="server" AutoGenerateColumns="False" AllowSorting="True" CellPadding="2">
                <SelectedItemStyle CssClass="BQGridSelectedRow" />
                <Columns>
                    <asp:ButtonColumn CommandName="Select" Text="Select"></asp:ButtonColumn>
                    <asp:BoundColumn DataField="LineID" HeaderText="LineID" Visible="False"></asp:BoundColumn>
                    <asp:BoundColumn DataField="EmployeeID" HeaderText="Employee ID" SortExpression="EmployeeID"></asp:BoundColumn>
                    <asp:BoundColumn DataField="ProjectID" HeaderText="Project ID" SortExpression="ProjectID"></asp:BoundColumn>
                    <asp:BoundColumn DataField="ID" HeaderText="ID" SortExpression="ID"></asp:BoundColumn>
                    <asp:BoundColumn DataField="Units" HeaderText="Units" SortExpression="Units"></asp:BoundColumn>
                    <asp:TemplateColumn HeaderText=" Expense">
                        <ItemTemplate>
                            <asp:CheckBox ID="chkIsExpense" runat="server" Enabled="False" Checked='<%# Eval("Expense") %>' />
                        </ItemTemplate>
                    </asp:TemplateColumn>
                    <asp:BoundColumn DataField="StartDate" HeaderText="Start Date" SortExpression="StartDate" DataFormatString="{0:d}"></asp:BoundColumn>
                    <asp:BoundColumn DataField="EndDate" HeaderText="End Date" SortExpression="EndDate" DataFormatString="{0:d}"></asp:BoundColumn>
                    <asp:BoundColumn DataField="Delay" HeaderText="Delay(Days)" SortExpression="Delay"></asp:BoundColumn>
                    <asp:BoundColumn DataField="PercentComplete" HeaderText="% Complete" SortExpression="PercentComplete"></asp:BoundColumn>
                    <asp:BoundColumn DataField="Priority" HeaderText="Priority" SortExpression="Priority"></asp:BoundColumn>
                    <asp:BoundColumn DataField="PredecessorTask" HeaderText="Predecessor Task" Visible="False"></asp:BoundColumn>
                    <asp:BoundColumn DataField="TextMemo" HeaderText="TextMemo" Visible="False"></asp:BoundColumn>
                    <asp:BoundColumn DataField="IsEmployeeGroup" HeaderText="Group" SortExpression="IsEmployeeGroup"></asp:BoundColumn>
                </Columns>
            </asp:DataGrid>
        </div>
        <div id="DivCalendarView" runat="server" visible="false">
            <asp:Label ID="lblViewbyCalView" runat="server" Text="View By:"></asp:Label>
            <asp:DropDownList ID="ddViewByCalView" runat="server" AutoPostBack="True"></asp:DropDownList>
            <asp:Label ID="lblInterval" runat="server" Text="Interval:"></asp:Label>
            <asp:DropDownList ID="ddInterval" runat="server" AutoPostBack="True">
                <asp:ListItem Text="Week" Value="Week"></asp:ListItem>
                <asp:ListItem Text="Month" Value="Month"></asp:ListItem>
            </asp:DropDownList>
            <asp:Label ID="lblPeriodIncluding" runat="server" Text="Period Including:"></asp:Label>
            <asp:TextBox ID="txtPeriodIncluding" runat="server"></asp:TextBox>
            <asp:ImageButton ID="cmdPrevious7Weeks" runat="server" ImageUrl="../images/Buttons/Previous.gif" AlternateText="Previous 7 Weeks" />
            <asp:LinkButton ID="lnkPrevious7Weeks" runat="server" Text="Previous 7 Weeks"></asp:LinkButton>
            <asp:ImageButton ID="cmdNext7Weeks" runat="server" ImageUrl="../images/Buttons/Next.gif" AlternateText="Next 7 Weeks" />
            <asp:LinkButton ID="lnkNext7Weeks" runat="server" Text="Next 7 Weeks"></asp:LinkButton>
            <asp:GridView ID="gridCalview" runat="server" AutoGenerateColumns="False" ShowFooter="True" CellPadding="2" EmptyDataText="No allocations in this period.">
                <Columns>
                    <asp:BoundField DataField="ID" HeaderText="ID"></asp:BoundField>
                    <asp:BoundField DataField="EmpTitle" HeaderText="Title"></asp:BoundField>
                    <asp:BoundField DataField="EmpName" HeaderText="Name"></asp:BoundField>
                    <asp:BoundField DataField="StandardHours" HeaderText="Standard Hours"></asp:BoundField>
                    <asp:BoundField DataField="Actual Hours" HeaderText="Actual Hours"></asp:BoundField>
                    <asp:BoundField DataField="SchHours" HeaderText="Scheduled"></asp:BoundField>
                    <asp:BoundField DataField="WEEK1" HeaderText="WEEK1"></asp:BoundField>
                    <asp:BoundField DataField="WEEK2" HeaderText="WEEK2"></asp:BoundField>
                    <asp:BoundField DataField="WEEK3" HeaderText="WEEK3"></asp:BoundField>
                    <asp:BoundField DataField="WEEK4" HeaderText="WEEK4"></asp:BoundField>
                    <asp:BoundField DataField="WEEK5" HeaderText="WEEK5"></asp:BoundField>
                    <asp:TemplateField HeaderText="Details">
                        <ItemTemplate>
                            <asp:GridView ID="gridCalviewChild" runat="server" AutoGenerateColumns="False" ShowHeader="False">
                                <Columns>
                                    <asp:BoundField DataField="Name"></asp:BoundField>
                                    <asp:BoundField DataField="ID"></asp:BoundField>
                                    <asp:BoundField DataField="EmployeeTitle"></asp:BoundField>
                                    <asp:BoundField DataField="Actual Hours"></asp:BoundField>
                                    <asp:BoundField DataField="SchHours"></asp:BoundField>
                                    <asp:BoundField DataField="WEEK1"></asp:BoundField>
                                    <asp:BoundField DataField="WEEK2"></asp:BoundField>
                                    <asp:BoundField DataField="WEEK3"></asp:BoundField>
                                    <asp:BoundField DataField="WEEK4"></asp:BoundField>
                                    <asp:BoundField DataField="WEEK5"></asp:BoundField>
                                </Columns>
                            </asp:GridView>
                        </ItemTemplate>
                    </asp:TemplateField>
                </Columns>
            </asp:GridView>
        </div>
        <asp:HiddenField ID="lineid" runat="server" />
        <asp:HiddenField ID="hdnViewBY" runat="server" />
        <asp:HiddenField ID="hdnMore" runat="server" />
        <asp:HiddenField ID="hdnAllocateGrid" runat="server" />
        <asp:HiddenField ID="postback" runat="server" />
        <asp:HiddenField ID="hdnEmployee" runat="server" />
        <asp:HiddenField ID="hdnActivity" runat="server" />
        <asp:HiddenField ID="hdnExpense" runat="server" />
        <asp:HiddenField ID="currentDateCulture" runat="server" />
        <asp:HiddenField ID="hdnEndDate" runat="server" />
        <asp:HiddenField ID="hdnDelay" runat="server" />
        <asp:HiddenField ID="hdnPercentComplete" runat="server" />
        <input type="hidden" id="hid_UpdateDependentTasks" name="hid_UpdateDependentTasks" value="" />
    </form>
</body>
</html>

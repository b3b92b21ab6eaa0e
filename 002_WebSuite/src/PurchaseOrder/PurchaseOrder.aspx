<%@ Page AutoEventWireup="false" Inherits="WebSuite.PurchaseOrder_PurchaseOrder" MaintainScrollPositionOnPostback="true" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>Purchase Order</title>
    <script type="text/javascript" src="../Scripts/WebSuite.js"></script>
    <style type="text/css">
        body { font-family: Verdana, Arial, sans-serif; font-size: 11px; }
        .BQTabElementInsidePO { }
        .POHidden { display: none; }
        #lstMatch { position: absolute; display: none; z-index: 100; }
    </style>
</head>
<body>
<form id="form1" runat="server">
    <%-- Plain inputs read from Request.Form or by client script; they start at 0 on every render. --%>
    <input type="hidden" id="HiddnDoPostBkPONO" name="HiddnDoPostBkPONO" value="0" />
    <input type="hidden" id="Hidden2" name="Hidden2" value="0" />
    <input type="hidden" id="Hidden3" name="Hidden3" value="0" />
    <input type="hidden" id="HiddencDoPostBackActivity" name="HiddencDoPostBackActivity" value="0" />
    <input type="hidden" id="HiddencDoPostBackProject" name="HiddencDoPostBackProject" value="0" />
    <input type="hidden" id="HiddenInActivePO" name="HiddenInActivePO" value="0" />
    <input type="hidden" id="hid_f" name="hid_f" value="0" />
    <select id="lstMatch" size="8"></select>

    <table cellpadding="0" cellspacing="0">
        <tr>
            <td>
                <asp:Panel ID="PanelViewGeneralPOTab" runat="server" BackImageUrl="../Images/skins/VbNormalHoverGenTab.gif">
                    <asp:LinkButton ID="lnkViewGeneralPOTab" runat="server" CausesValidation="False">General</asp:LinkButton>
                </asp:Panel>
            </td>
            <td>
                <asp:Panel ID="PanelViewPreviousPOTab" runat="server" BackImageUrl="../Images/skins/VbSelectedPrevTab.gif" CssClass="BQTabElementInsidePO">
                    <asp:LinkButton ID="lnkViewPreviousPOTab" runat="server" CausesValidation="False">Previous POs</asp:LinkButton>
                </asp:Panel>
            </td>
        </tr>
    </table>

    <asp:Panel ID="CommandPanel" runat="server">
        <asp:ImageButton ID="cmdNew" runat="server" ImageUrl="~/imagescss/icons_Small/add.png" AlternateText="New" ToolTip="New" CausesValidation="False" />
        <asp:LinkButton ID="LnkNewRecord" runat="server" CausesValidation="False">New</asp:LinkButton>
        <asp:ImageButton ID="cmdSave" runat="server" ImageUrl="~/imagescss/icons_Small/disk.png" AlternateText="Save" ToolTip="Save" CausesValidation="False" />
        <asp:LinkButton ID="LnkSave" runat="server" CausesValidation="False">Save</asp:LinkButton>
        <asp:ImageButton ID="cmdUpdate" runat="server" ImageUrl="~/imagescss/icons_Small/disk_multiple.png" AlternateText="Update" ToolTip="Update" CausesValidation="False" />
        <asp:LinkButton ID="lnkUpdate" runat="server" CausesValidation="False">Update</asp:LinkButton>
        <asp:ImageButton ID="cmdCancel" runat="server" ImageUrl="~/imagescss/icons_Small/arrow_rotate.png" AlternateText="Cancel" ToolTip="Cancel" CausesValidation="False" />
        <asp:LinkButton ID="lnkCancel" runat="server" CausesValidation="False">Cancel</asp:LinkButton>
        <asp:ImageButton ID="cmdDelete" runat="server" ImageUrl="~/imagescss/icons_Small/delete.png" AlternateText="Delete" ToolTip="Delete" CausesValidation="False" />
        <asp:LinkButton ID="lnkDelete" runat="server" CausesValidation="False">Delete</asp:LinkButton>
        <asp:ImageButton ID="CmdClone" runat="server" ImageUrl="~/imagescss/icons_Small/page_copy.png" AlternateText="Clone" ToolTip="Clone" CausesValidation="False" />
        <asp:LinkButton ID="LnkClone" runat="server" CausesValidation="False">Clone</asp:LinkButton>
        <asp:ImageButton ID="cmdSubmit" runat="server" ImageUrl="~/imagescss/icons_Small/email_go.png" AlternateText="Submit" ToolTip="Submit" CausesValidation="False" />
        <asp:LinkButton ID="lnkSubmit" runat="server" CausesValidation="False">Submit</asp:LinkButton>
        <asp:ImageButton ID="cmdRI" runat="server" ImageUrl="~/imagescss/icons_Small/package.png" AlternateText="Receive Items" ToolTip="Receive Items" CausesValidation="False" />
        <asp:LinkButton ID="LinkBtnRI" runat="server" CausesValidation="False">Receive Items</asp:LinkButton>
        <asp:ImageButton ID="cmdWorkFlow" runat="server" ImageUrl="~/imagescss/icons_Small/chart_organisation.png" AlternateText="Workflow" ToolTip="Workflow" CausesValidation="False" />
        <asp:LinkButton ID="lnkWorkFlow" runat="server" CausesValidation="False">Workflow</asp:LinkButton>
        <asp:ImageButton ID="cmdPrint" runat="server" ImageUrl="~/imagescss/icons_Small/printer.png" AlternateText="Print" ToolTip="Print" CausesValidation="False" />
        <asp:LinkButton ID="lnkPrint" runat="server" CausesValidation="False">Print</asp:LinkButton>
        <asp:ImageButton ID="cmdHelp" runat="server" ImageUrl="~/imagescss/icons_Small/help.png" AlternateText="Help" ToolTip="Help" CausesValidation="False" />
        <asp:LinkButton ID="lnkHelp" runat="server" CausesValidation="False">Help</asp:LinkButton>
        <asp:ImageButton ID="cmdClose" runat="server" ImageUrl="~/imagescss/icons_Small/cancel.png" AlternateText="Close" ToolTip="Close" CausesValidation="False" />
        <asp:LinkButton ID="LnlClose" runat="server" CausesValidation="False">Close</asp:LinkButton>
    </asp:Panel>

    <asp:Panel ID="pnlSchedule" runat="server">
        <table>
            <tr>
                <td><asp:Label ID="lblVendorID" runat="server" Text="Vendor ID:"></asp:Label></td>
                <td>
                    <asp:TextBox ID="TxtAjxVendor" runat="server" AutoPostBack="True" Width="150px"></asp:TextBox>
                    <asp:Image ID="imgListVendorID" runat="server" ImageUrl="~/images/Buttons/List.gif" AlternateText="List" ToolTip="List" />
                    <asp:LinkButton ID="FilterEmpVen" runat="server" CausesValidation="False">Filters</asp:LinkButton>
                    <asp:Label ID="LblEmp" runat="server"></asp:Label>
                </td>
                <td><asp:Label ID="Label5" runat="server" Text="PO Number:"></asp:Label></td>
                <td>
                    <asp:TextBox ID="TxtPONOAjx" runat="server" Width="120px"></asp:TextBox>
                    <asp:TextBox ID="TxtBxAjxListPON" runat="server" AutoPostBack="True" Width="120px" Visible="False"></asp:TextBox>
                    <asp:Image ID="ImgListPONOS" runat="server" ImageUrl="~/images/Buttons/List.gif" AlternateText="List" ToolTip="List" />
                    <asp:DropDownList ID="DDPONo" runat="server" CssClass="POHidden"></asp:DropDownList>
                    <asp:LinkButton ID="LnkBtnViewPO" runat="server" CausesValidation="False">View Previous POs</asp:LinkButton>
                    <asp:LinkButton ID="LnkBttnPOhistory" runat="server" CausesValidation="False" Visible="False">History</asp:LinkButton>
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="Label1" runat="server" Text="Ship To:"></asp:Label></td>
                <td>
                    <asp:DropDownList ID="cmbShipTo" runat="server" AutoPostBack="True" DataTextField="ShipTo" DataValueField="Val"></asp:DropDownList>
                </td>
                <td><asp:Label ID="Label2" runat="server" Text="Date:"></asp:Label></td>
                <td>
                    <asp:DropDownList ID="cmbMonth" runat="server"></asp:DropDownList>
                    <asp:DropDownList ID="cmbDay" runat="server"></asp:DropDownList>
                    <asp:DropDownList ID="cmbYear" runat="server"></asp:DropDownList>
                    <img id="Img1" runat="server" src="../images/Buttons/Calendar.gif" alt="Date" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lblShipTo" runat="server"></asp:Label></td>
                <td>
                    <asp:TextBox ID="txtShipToAjx" runat="server" AutoPostBack="True" Width="150px"></asp:TextBox>
                    <asp:Image ID="ImgListShipToAddress" runat="server" ImageUrl="~/images/Buttons/List.gif" AlternateText="List" ToolTip="List" />
                    <asp:Image ID="Image1" runat="server" ImageUrl="~/images/Buttons/Filter.gif" AlternateText="" />
                    <asp:LinkButton ID="FilterClient" runat="server" CausesValidation="False">Filters</asp:LinkButton>
                    <asp:LinkButton ID="FilterProjAddrs" runat="server" CausesValidation="False" Visible="False">Filters</asp:LinkButton>
                </td>
                <td><asp:Label ID="lblScheduleStatus" runat="server" Text="Terms:"></asp:Label></td>
                <td>
                    <asp:DropDownList ID="cmbPaymenterm" runat="server"></asp:DropDownList>
                    <asp:CheckBox ID="ChkIsActive" runat="server" Text="Active" Checked="True" />
                    <asp:CheckBox ID="chkFilters" runat="server" Text="Filters On" AutoPostBack="True" />
                    <asp:Image ID="imgSubmit" runat="server" Visible="False" />
                </td>
            </tr>
            <tr>
                <td><asp:Label ID="lblMemo" runat="server" Text="Address:"></asp:Label></td>
                <td><asp:TextBox ID="txtShipAddress" runat="server" TextMode="MultiLine" Rows="3" Width="250px"></asp:TextBox></td>
                <td><asp:Label ID="LblCreatedBy" runat="server"></asp:Label></td>
                <td>
                    <asp:TextBox ID="TxtMemmo" runat="server" TextMode="MultiLine" Rows="3" Width="250px"></asp:TextBox>
                    <asp:ListBox ID="lstReporttypes" runat="server" Rows="6" Visible="False"></asp:ListBox>
                </td>
            </tr>
        </table>
        <asp:HiddenField ID="txtDecPlaces" runat="server" />
        <asp:HiddenField ID="HiddenFieldPOID" runat="server" Value="3" />

        <asp:Label ID="LblDetails" runat="server" Text="Details"></asp:Label>
        <hr id="hrDetails" runat="server" />
        <asp:Panel ID="PanelEditPOdetail" runat="server">
            <table>
                <tr>
                    <td><asp:Label ID="lblProjID" runat="server" Text="Project ID:"></asp:Label></td>
                    <td>
                        <asp:TextBox ID="txtProjectIDajxForPoDet" runat="server" AutoPostBack="True" Width="150px"></asp:TextBox>
                        <asp:Image ID="ImgListprojectForPoDet" runat="server" ImageUrl="~/images/Buttons/List.gif" AlternateText="List" ToolTip="List" />
                        <asp:LinkButton ID="FilterProject" runat="server" CausesValidation="False">Filters</asp:LinkButton>
                    </td>
                    <td><asp:Label ID="lblOTMul" runat="server" Text="Units:"></asp:Label></td>
                    <td><asp:TextBox ID="txtUnits" runat="server" Width="80px"></asp:TextBox></td>
                </tr>
                <tr>
                    <td><asp:Label ID="LBLItemID" runat="server" Text="Item ID:"></asp:Label></td>
                    <td>
                        <asp:TextBox ID="txtItemIDajxForPoDet" runat="server" AutoPostBack="True" Width="150px"></asp:TextBox>
                        <asp:Image ID="ImgListItemForPoDet" runat="server" ImageUrl="~/images/Buttons/List.gif" AlternateText="List" ToolTip="List" />
                        <asp:LinkButton ID="FilterAct" runat="server" CausesValidation="False">Filters (Activity)/</asp:LinkButton>
                        <asp:LinkButton ID="FilterExp" runat="server" CausesValidation="False">(Expense)</asp:LinkButton>
                        <asp:Label ID="Label4" runat="server" Text="Service"></asp:Label>
                        <asp:CheckBox ID="chkdServiceOrExp" runat="server" />
                    </td>
                    <td><asp:Label ID="lblMinHrs" runat="server" Text="Rate:"></asp:Label></td>
                    <td><asp:TextBox ID="txtrate" runat="server" Width="80px"></asp:TextBox></td>
                </tr>
                <tr>
                    <td><asp:Label ID="Label8" runat="server" Text="Description:"></asp:Label></td>
                    <td><asp:TextBox ID="TxtDescription" runat="server" Width="250px"></asp:TextBox></td>
                    <td><asp:Label ID="Label3" runat="server" Text="Amount:"></asp:Label></td>
                    <td><asp:TextBox ID="txtAmount" runat="server" Width="80px"></asp:TextBox></td>
                </tr>
                <tr>
                    <td>Memo:</td>
                    <td><asp:TextBox ID="TxtLineItemMemo" runat="server" TextMode="MultiLine" Rows="3" Width="250px"></asp:TextBox></td>
                    <td colspan="2">
                        <asp:ImageButton ID="cmdLinkFile" runat="server" ImageUrl="~/imagescss/icons_Small/attach.png" AlternateText="Attach files" CausesValidation="False" OnClick="lnkAttachFiles_Click" />
                        <asp:LinkButton ID="lnkAttachFiles" runat="server" CausesValidation="False">Attach Files</asp:LinkButton>
                    </td>
                </tr>
            </table>
        </asp:Panel>

        <%-- Columns are read by position in the code: 1 PODetailID, 4 ProjectID, 8 Units, 9 Rate, 10 Amount,
             12 the pencil (view/edit), 13 the delete icon. --%>
        <asp:DataGrid ID="GridPODetail" runat="server" AutoGenerateColumns="False" AllowPaging="True"
            AllowCustomPaging="True" PageSize="10" AllowSorting="True" CellPadding="3">
            <PagerStyle Mode="NumericPages" />
            <HeaderStyle Font-Bold="True" />
            <Columns>
                <asp:BoundColumn DataField="POID" Visible="False"></asp:BoundColumn>
                <asp:BoundColumn DataField="PODetailID" Visible="False"></asp:BoundColumn>
                <asp:BoundColumn DataField="CreatedOn" Visible="False"></asp:BoundColumn>
                <asp:BoundColumn DataField="LastUpdated" Visible="False"></asp:BoundColumn>
                <asp:BoundColumn DataField="ProjectID" HeaderText="Project ID" SortExpression="ProjectID"></asp:BoundColumn>
                <asp:BoundColumn DataField="ClientID" HeaderText="Client ID" SortExpression="ClientID"></asp:BoundColumn>
                <asp:BoundColumn DataField="ItemID" HeaderText="Item ID" SortExpression="ItemID"></asp:BoundColumn>
                <asp:BoundColumn DataField="Description" HeaderText="Description" SortExpression="Description"></asp:BoundColumn>
                <asp:BoundColumn DataField="Units" HeaderText="Units" SortExpression="Units"></asp:BoundColumn>
                <asp:BoundColumn DataField="Rate" HeaderText="Rate" SortExpression="Rate"></asp:BoundColumn>
                <asp:BoundColumn DataField="Amount" HeaderText="Amount" SortExpression="Amount"></asp:BoundColumn>
                <asp:BoundColumn DataField="ItemType" HeaderText="Service" SortExpression="ItemType"></asp:BoundColumn>
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="imgEditButton" runat="server" CommandName="Select" CommandArgument="SelectRow"
                            ImageUrl="~/imagescss/icons_Small/pencil.png" AlternateText="Edit" CausesValidation="False" />
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:TemplateColumn>
                    <ItemTemplate>
                        <asp:ImageButton ID="imgDeleteButton" runat="server" CommandName="Select" CommandArgument="DeleteRow"
                            ImageUrl="~/imagescss/icons_Small/cross.png" AlternateText="Delete" CausesValidation="False" />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
        <asp:Label ID="lblTotAmt" runat="server"></asp:Label>
    </asp:Panel>

    <asp:Panel ID="pnlGridPreviousPOs" runat="server" style="display:none">
        <%-- A row's number link writes its POID into HiddenFieldPOID and returns to the General tab. --%>
        <asp:DataGrid ID="gridPreviousPO" runat="server" AutoGenerateColumns="False" AllowPaging="True"
            PageSize="10" AllowSorting="True" CellPadding="3">
            <PagerStyle Mode="NumericPages" />
            <HeaderStyle Font-Bold="True" />
            <Columns>
                <asp:TemplateColumn HeaderText="PO Number" SortExpression="PONumber">
                    <ItemTemplate>
                        <a href="javascript:document.getElementById('HiddenFieldPOID').value='<%# Eval("POID") %>';__doPostBack('lnkViewGeneralPOTab','');"><%# Eval("PONumber") %></a>
                    </ItemTemplate>
                </asp:TemplateColumn>
                <asp:BoundColumn DataField="PODate" HeaderText="Date" SortExpression="PODate" DataFormatString="{0:d}"></asp:BoundColumn>
                <asp:BoundColumn DataField="POAmount" HeaderText="Amount" SortExpression="POAmount"></asp:BoundColumn>
                <asp:BoundColumn DataField="VendorID" HeaderText="Vendor ID" SortExpression="VendorID"></asp:BoundColumn>
                <asp:BoundColumn DataField="ShipToAddress" HeaderText="Ship To" SortExpression="ShipToAddress"></asp:BoundColumn>
                <asp:TemplateColumn HeaderText="Status" SortExpression="ApprovalStatus">
                    <ItemTemplate>
                        <asp:Image ID="imgSubmit" runat="server" ImageUrl="~/images/Buttons/0.png" />
                        <asp:HiddenField ID="HdnApprovalSatusValue" runat="server" Value='<%# Eval("ApprovalStatus") %>' />
                    </ItemTemplate>
                </asp:TemplateColumn>
            </Columns>
        </asp:DataGrid>
    </asp:Panel>

    <asp:Panel ID="PanelAlert" runat="server" Visible="False">
        <asp:Label ID="lblTextDesc" runat="server"></asp:Label>
        <asp:Button ID="cmdPnlOk" runat="server" Text="OK" CausesValidation="False" />
        <asp:Button ID="cmdAlertCancel" runat="server" Text="Cancel" CausesValidation="False" />
    </asp:Panel>
</form>
</body>
</html>

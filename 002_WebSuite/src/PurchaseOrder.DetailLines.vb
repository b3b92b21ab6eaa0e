' Handles the detail lines of a purchase order on this page: it checks that the key fields are
' filled, inserts new lines through an OleDb adapter, loads a chosen grid line back into the edit
' controls and works out rate and amount from the rate lookups. The grid's ItemCommand stores the
' user's choice, Select or Delete, in ViewState("action"), and SelectedIndexChanged later reads it
' to decide between showing the delete prompt and hiding the grid to view the line. Session values
' carry the connection, permissions, custom labels and the detail mode ("NEW" or "EDIT") across
' postbacks.
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' Returns False if any of the four values is blank after trimming. It then shows one alert
    ''' that names all four fields and focuses the first blank one, in the order vendor, ship-to,
    ''' project, item. A parameter the caller leaves out defaults to "", so it counts as blank.
    ''' </summary>
    Private Function ff_RequiredFieldsExists(Optional ByVal pVendorID As String = "", Optional ByVal pShipToID As String = "", Optional ByVal pProjectID As String = "", Optional ByVal pItemID As String = "") As Boolean
        'Purpose  : Ensures all Required Fields entry done

        Dim sVendor As String = ""
        Dim sProject As String = ""

        If Trim(pVendorID) = "" Or Trim(pShipToID) = "" Or Trim(pProjectID) = "" Or Trim(pItemID) = "" Then

            ' Appending "" turns a missing session value into an empty string, so the test does
            ' not fail when the custom label was never set.
            If Session("VNDRCustonLabel") & "" <> "" Then
                sVendor = Session("VNDRCustonLabel")
            Else
                sVendor = "Vendor ID"
            End If

            If Session("gs_Project_CusLabels_0") & "" <> "" Then
                sProject = Session("gs_Project_CusLabels_0")
            Else
                sProject = "Project ID"
            End If

            ' The ship-to name comes from the label's own text with colons removed, so "Ship To:"
            ' becomes "Ship To" in the message.
            ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & sVendor & " , " & lblShipTo.Text.Trim().Replace(":", "") & " ," & sProject & " and ItemID are required fields and cannot be left blank.'); </script>")
            ' Only one control gets focus, so the checks run in the same order as the fields
            ' appear in the alert.
            If Trim(pVendorID) = "" Then
                Me.TxtAjxVendor.Focus()
            ElseIf Trim(pShipToID) = "" Then
                Me.txtShipToAjx.Focus()
            ElseIf Trim(pProjectID) = "" Then
                Me.txtProjectIDajxForPoDet.Focus()
            ElseIf Trim(pItemID) = "" Then
                Me.txtItemIDajxForPoDet.Focus()
            End If
            Return False
        Else
            Return True
        End If

    End Function
    ''' <summary>
    ''' Inserts exactly one PurchaseOrderDetail row for the given POID, with a fresh GUID as its
    ''' PODetailID. Values come straight from the detail controls, and any conversion or database
    ''' error goes back to the caller because nothing here catches it.
    ''' </summary>
    Public Sub SavePODeatils(ByVal POID As Object)
        Dim objODAPDetails As OleDbDataAdapter
        Dim objODCBPDetails As OleDbCommandBuilder
        Dim objPurchaseOrderDetail As DataTable
        Dim NewRow As DataRow
        objPurchaseOrderDetail = New DataTable
        ' The WHERE 1=2 filter matches no rows, so Fill loads only the table's column layout into
        ' an empty DataTable for NewRow to use.
        objODAPDetails = New OleDbDataAdapter("select * from PurchaseOrderDetail where 1=2", Session("cnGlobal"))
        ' The command builder derives the INSERT command from the select. It must be attached
        ' before Update runs, or the adapter has no command for the added row.
        objODCBPDetails = New OleDbCommandBuilder(objODAPDetails)
        objODAPDetails.Fill(objPurchaseOrderDetail)
        NewRow = objPurchaseOrderDetail.NewRow
        Dim gPODetailID As Guid = Guid.NewGuid()
        NewRow("POID") = POID
        NewRow("PODetailID") = gPODetailID
        NewRow("ItemID") = txtItemIDajxForPoDet.Text
        ' A ticked checkbox is stored as ItemType 1 and an unticked one as 0.
        ' fp_ProcessSessionVariables reads this value back into the checkbox.
        NewRow("ItemType") = IIf(chkdServiceOrExp.Checked = True, 1, 0)
        NewRow("Description") = TxtDescription.Text.Trim()
        NewRow("ProjectID") = txtProjectIDajxForPoDet.Text
        ' The client is not entered by the user. It is looked up from the Project row of the
        ' chosen project, with single quotes doubled so the literal stays valid.
        NewRow("ClientID") = gf_ExecuteQueryScalar("SELECT clientid FROM Project where projectid='" & txtProjectIDajxForPoDet.Text.Replace("'", "''") & "'", Session("cnGlobal"))
        ' CDbl throws on blank or non-numeric units or rate text, which stops the insert before
        ' any row is added.
        NewRow("Units") = CDbl(txtUnits.Text)
        NewRow("Rate") = CDbl(txtrate.Text)
        NewRow("PODMemo") = gf_CleanString(TxtLineItemMemo.Text.Trim())
        NewRow("CreatedOn") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
        NewRow("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)


        objPurchaseOrderDetail.Rows.Add(NewRow)
        ' The table holds only the newly added row, so Update sends a single INSERT.
        objODAPDetails.Update(objPurchaseOrderDetail)
    End Sub
    ''' <summary>
    ''' Resets the detail controls for a new line. The defaults of 1 unit at rate 0 agree with the
    ''' amount of 0 (1 × 0 = 0). Clone is allowed only when the session grants add-new permission.
    ''' </summary>
    Public Sub fp_PODetailsNewMode()
        Session("PODETAILMODE") = "NEW"
        txtProjectIDajxForPoDet.Text = ""
        txtrate.Text = "0"
        txtUnits.Text = "1"
        txtItemIDajxForPoDet.Text = ""
        TxtDescription.Text = ""
        txtAmount.Text = "0"
        TxtLineItemMemo.Text = ""
        chkdServiceOrExp.Checked = False
        txtProjectIDajxForPoDet.Focus()
        TxtPONOAjx.Enabled = False
        ChkIsActive.Enabled = False
        CmdClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
        LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
    End Sub
    Protected Sub txtItemIDajxForPoDet_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtItemIDajxForPoDet.TextChanged
        ' Rates can be looked up only once both the project and the item are known; otherwise the
        ' user is sent on to the units box.
        If txtProjectIDajxForPoDet.Text.Trim <> "" And txtItemIDajxForPoDet.Text.Trim <> "" Then
            fp_HandleSFS_EFSRates()
            TxtDescription.Focus()
        Else
            txtUnits.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Fills the rate box from the SFS lookup when the checkbox is ticked and from the EFS lookup
    ''' when it is not, then recomputes the amount.
    ''' </summary>
    Private Sub fp_HandleSFS_EFSRates()
        Dim bIsItemIDExists As Boolean = False
        Dim bIsItemIDExistsInEFS As Boolean = False
        Dim dblBillRate As Double, dblCostRate As Double
        'EFS 
        Dim dblMarkup As Double, dblTax1 As Double, dblTax2 As Double, dblTax3 As Double
        Dim intReimbursable As Integer

        ' Ticked uses the SFS lookup, unticked the EFS lookup. In both cases the rate box shows
        ' dblCostRate.
        If chkdServiceOrExp.Checked Then
            ''---- if IsServiceOrExpense Checked then SFS ----''

            bIsItemIDExists = fp_getRatesfromSFS(txtProjectIDajxForPoDet.Text, TxtAjxVendor.Text, txtItemIDajxForPoDet.Text, dblBillRate, dblCostRate)
            If bIsItemIDExists = True Then
                txtrate.Text = (dblCostRate)
            Else
                txtrate.Text = (dblCostRate)

            End If


        Else        ''---- if IsServiceOrExpense unchecked then EFS ----''
            bIsItemIDExistsInEFS = fp_getRatesfromEFS(txtProjectIDajxForPoDet.Text, TxtAjxVendor.Text, txtItemIDajxForPoDet.Text, dblBillRate, dblCostRate, dblMarkup, dblTax1, dblTax2, dblTax3, intReimbursable)
            If bIsItemIDExistsInEFS = True Then
                txtrate.Text = (dblCostRate)

            Else
                txtrate.Text = (dblCostRate)

            End If
        End If
        ' Amount is units times rate, for example 3 units at 12.5 gives 37.5. CDbl throws here if
        ' the units box is blank or not numeric.
        txtAmount.Text = (CDbl(txtUnits.Text) * CDbl(txtrate.Text))
    End Sub
    Private Sub GridPODetail_Init(ByVal sender As Object, ByVal e As EventArgs) Handles GridPODetail.Init
        ' Columns 8, 9 and 10 are the Units, Rate and Amount columns, matching the header tooltips
        ' set in ItemCreated. Moving grid columns means changing both places.
        gf_ApplyDecimalFormatterToGridColumn(New Object() {GridPODetail.Columns(8), _
                                                              GridPODetail.Columns(9), _
                                                              GridPODetail.Columns(10)}, _
                                             New Object() {"Unit", "Rate", "Amount"}, _
                                             False)
    End Sub
    Protected Sub GridPODetail_ItemCommand(ByVal source As Object, ByVal e As DataGridCommandEventArgs) Handles GridPODetail.ItemCommand
        ' Any argument other than SelectRow or DeleteRow leaves the earlier ViewState action
        ' unchanged.
        Dim action As String = e.CommandArgument.ToString()
        If action = "SelectRow" Then
            Me.ViewState("action") = "Select"

        ElseIf action = "DeleteRow" Then
            Me.ViewState("action") = "Delete"
        End If
    End Sub
    Private Sub GridPODetail_ItemCreated(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles GridPODetail.ItemCreated
        ' Tooltips are tied to fixed cell positions, so they must follow the grid's column order.
        If e.Item.ItemType = ListItemType.Header Then
            ' Set tooltips for the headers.
            e.Item.Cells(4).ToolTip = "Project ID"
            e.Item.Cells(5).ToolTip = "Client ID"
            e.Item.Cells(6).ToolTip = "Item ID (Service or Expense) "
            e.Item.Cells(7).ToolTip = "Item Description"
            e.Item.Cells(8).ToolTip = "Units In Hand"
            e.Item.Cells(9).ToolTip = "Item Rate"
            e.Item.Cells(10).ToolTip = "Total Amount"
            e.Item.Cells(11).ToolTip = "Is item Service or Expense"
            e.Item.Cells(12).ToolTip = "Click the pencil image to edit"
            e.Item.Cells(13).ToolTip = "Click the red round icon to delete line item"


        End If
    End Sub
    Protected Sub GridPODetail_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles GridPODetail.ItemDataBound
        Try
            ' Cell 10 is the Amount column. It is formatted as currency with the number of
            ' decimals held in Session("No_Decimals").
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Then
                If IsNumeric(e.Item.Cells(10).Text.Trim) Then
                    ' A blank or non-numeric amount cell is left as it is, so the delete-button
                    ' rules below still apply to that row.
                    e.Item.Cells(10).Text = FormatCurrency(e.Item.Cells(10).Text.Trim, Session("No_Decimals"))
                End If
            End If
            If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.EditItem Or e.Item.ItemType = ListItemType.AlternatingItem Then
                ' A blank ID cell renders as &nbsp;, so that is stripped first. A row without an
                ' ID gets no delete button.
                If e.Item.Cells(1).Text.Replace("&nbsp;", "").Trim() = "" Then
                    CType(e.Item.FindControl("imgDeleteButton"), ImageButton).Enabled = False
                End If
                ' Delete is locked when the PO has approval status "2" and editing approved POs is
                ' not allowed, or else when the user lacks update permission. The ElseIf means the
                ' update check runs only when the approval rule did not apply.
                If Session("giPurchaseOrder_AllowEditApprovedPO") = False And ViewState("ApprovalStatus") = "2" Then
                    CType(e.Item.FindControl("imgDeleteButton"), ImageButton).Enabled = False
                    CType(e.Item.FindControl("imgDeleteButton"), ImageButton).ToolTip = "Delete disabled due to security reason"
                ElseIf Not Session("giPurchaseOrder_AllowUpdate") Then
                    CType(e.Item.FindControl("imgDeleteButton"), ImageButton).Enabled = False
                    CType(e.Item.FindControl("imgDeleteButton"), ImageButton).ToolTip = "Delete disabled due to security reason"
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    Protected Sub GridPODetail_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles GridPODetail.PageIndexChanged
        ' The DataGrid shows the new page only after it is bound again, so the index is set first
        ' and then fp_BindGrid reloads the rows.
        GridPODetail.CurrentPageIndex = e.NewPageIndex
        fp_BindGrid(GridPODetail.CurrentPageIndex)
    End Sub
    ''' <summary>
    ''' Loads the selected line into the controls in EDIT mode and locks them if the PO is approved
    ''' and may not be edited. It then builds the delete prompt, and acts on the action that
    ''' ItemCommand stored just before: Delete shows the alert panel and disables everything else,
    ''' while Select hides the grid for viewing.
    ''' </summary>
    Protected Sub GridPODetail_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles GridPODetail.SelectedIndexChanged
        cmdCancel.Enabled = True
        lnkCancel.Enabled = True
        ChkIsActive.Enabled = True
        fp_ProcessSessionVariables()
        Session("PODETAILMODE") = "EDIT"
        FP_SET_DETAILSPANEL()
        If Session("giPurchaseOrder_AllowEditApprovedPO") = False And ViewState("ApprovalStatus") = "2" Then
            fp_AllowApprovedEdit(False)
        Else
            fp_AllowApprovedEdit(True)
        End If
        Try
            If GridPODetail.Items.Count > 0 And GridPODetail.Visible = True Then
                If GridPODetail.SelectedIndex <> -1 Then

                    ' Cell 1 holds the line's PODetailID, the same key fp_ProcessSessionVariables
                    ' uses to load the line.
                    If (fp_chkIfItemsReceived(GridPODetail.SelectedItem.Cells(1).Text) > 0) Then

                        If Session("PurchaseOrder_CustomLabel") & "" <> "" Then
                            msg = "The " & Session("PurchaseOrder_CustomLabel") & " you are trying to delete "
                        Else
                            msg = "The Purchase Order you are trying to delete "
                        End If
                        msg = msg & "has items received against it. Are you sure "
                        msg += "you want to delete this " & Session("PurchaseOrder_CustomLabel") & " and "
                        msg = msg & "the history of items received against it?"
                        ' Puts the received-items warning into the label. The panels are locked
                        ' only when the action is Delete.
                        fp_AttachMsgOnDelete(False)
                        If Me.ViewState("action") = "Select" Then
                            HideControls("Hide Grid")
                            Me.LnlClose.Text = "Return"
                            Me.cmdClose.ImageUrl = "~/imagescss/icons_Small/arrow_undo.png"
                        End If
                        ' Exiting here skips the action handling and the link-file count below, so
                        ' the Select case has to be handled just above.
                        Exit Sub

                    ElseIf GridPODetail.SelectedIndex <> -1 Then
                        Dim tmpSQLstmt As String = ""
                        Dim strPOID As String
                        ' The PO number is read from the list box while the link reads "Create New
                        ' PO", and from the PO number box otherwise.
                        strPOID = gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber='" & CStr(IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)).Replace("'", "''") & "'", Session("cnGlobal"))
                        ' Jet needs a {guid {...}} literal to compare GUIDs, while other providers
                        ' compare against the braced GUID as a quoted string.
                        If UCase(Session("gs_DataProvider")) = "JET" Then
                            tmpSQLstmt = "SELECT COUNT(*) FROM PurchaseorderDetail where POID={guid {" & strPOID & "}};"
                        Else
                            tmpSQLstmt = "SELECT COUNT(*) FROM PurchaseorderDetail where POID='{" & strPOID & "}';"
                        End If
                        Dim intPOcount As Integer = CDbl(gf_ExecuteQueryScalar(tmpSQLstmt, Session("cnGlobal"), "Double"))

                        ' If this is the PO's only line (count 1), deleting it is worded as
                        ' deleting the whole purchase order; with 2 or more lines it is worded as
                        ' deleting one item.
                        If intPOcount = 1 Then
                            lblTextDesc.Text = "Are you sure to delete this " & Session("PurchaseOrder_CustomLabel") & "?"
                        Else
                            lblTextDesc.Text = "Are you sure you want to delete this Item?"
                        End If
                    End If

                End If
            End If
        Catch ex As Exception
        End Try
        ' Applies the same locked state that fp_AttachMsgOnDelete applies, for the path that did
        ' not exit early.
        If (Me.ViewState("action") = "Delete") Then
            cmdUpdate.Enabled = False
            lnkUpdate.Enabled = False
            Me.PanelAlert.Visible = True
            Me.PanelEditPOdetail.Enabled = False
            Me.pnlSchedule.Enabled = False
            GridPODetail.Enabled = False
            Me.CommandPanel.Enabled = False
        End If

        ' ************************* for viewing PO Detail ********************** '
        If (Me.ViewState("action") = "Select") Then
            Me.HideControls("Hide Grid")
            Me.LnlClose.Text = "Return"
            Me.cmdClose.ImageUrl = "~/imagescss/icons_Small/arrow_undo.png"
        End If
        ' Runs for both Select and Delete, and also when neither action is set.
        fp_GetLinkFilesCount()
    End Sub
    ''' <summary>
    ''' Shows the class-level msg, which the caller must set first. Passing True locks the page
    ''' whatever the stored action is.
    ''' </summary>
    Private Sub fp_AttachMsgOnDelete(Optional ByVal pDletePO As Boolean = False)
        Me.lblTextDesc.Text = msg
        If Me.ViewState("action") = "Delete" Or pDletePO = True Then
            cmdUpdate.Enabled = False
            lnkUpdate.Enabled = False
            Me.PanelAlert.Visible = True
            Me.PanelEditPOdetail.Enabled = False
            Me.pnlSchedule.Enabled = False
            GridPODetail.Enabled = False
            Me.CommandPanel.Enabled = False
        End If
    End Sub

#Region "Details Panel "
    ''' <summary>
    ''' Clears the detail controls, sets the buttons from the session permissions and then fills the
    ''' controls from the PurchaseOrderDetail row of the selected grid line. Save stays disabled
    ''' because an existing line is being edited. Any error is swallowed, leaving the controls
    ''' cleared.
    ''' </summary>
    Public Sub fp_ProcessSessionVariables()
        txtItemIDajxForPoDet.Text = ""
        chkdServiceOrExp.Checked = False
        TxtDescription.Text = ""
        txtItemIDajxForPoDet.Text = ""
        txtUnits.Text = ""
        txtrate.Text = ""
        TxtLineItemMemo.Text = ""
        cmdSave.Enabled = False
        LnkSave.Enabled = False
        cmdUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
        lnkUpdate.Enabled = Session("giPurchaseOrder_AllowUpdate")
        cmdDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
        lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
        TxtPONOAjx.Enabled = False
        Dim drPODetailGrid As IDataReader = Nothing
        Dim tmpSQLstmt As String = String.Empty
        Dim dblUnits As Double = 0
        Dim dblRate As Double = 0
        Try
            tmpSQLstmt = "SELECT * FROM PurchaseOrderDetail WHERE PODetailID = '" & GridPODetail.SelectedItem.Cells(1).Text.Trim.Replace("'", "''") & "';"
            drPODetailGrid = gf_ExecuteReader(tmpSQLstmt, Session("cnGlobal"))
            If drPODetailGrid.Read Then
                Session("ClientMode22") = "Edit"
                txtItemIDajxForPoDet.Text = drPODetailGrid("ItemID")
                ' The stored 1 or 0 ItemType converts to the checkbox's True or False.
                chkdServiceOrExp.Checked = drPODetailGrid("ItemType")
                TxtDescription.Text = drPODetailGrid("Description")
                txtProjectIDajxForPoDet.Text = drPODetailGrid("ProjectID")
                txtUnits.Text = FormatNumber(drPODetailGrid("Units"), gs_DecimalPlacesForUnits)
                txtrate.Text = FormatCurrency(drPODetailGrid("Rate"), gs_DecimalPlacesForRates)
                If Not txtUnits.Text = "" Then
                    ' The formatted text is turned back into a number through the two helper
                    ' functions before multiplying. For example, units "2.00" and rate "$10.00"
                    ' give an amount of 20, which is then formatted as currency.
                    dblUnits = CDec(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(txtUnits.Text)))
                End If
                If Not txtrate.Text = "" Then
                    dblRate = CDec(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(txtrate.Text)))
                End If
                txtAmount.Text = dblUnits * dblRate
                ' Appending "" turns a null memo into empty text before CRTF2Text reads it.
                TxtLineItemMemo.Text = CRTF2Text(drPODetailGrid("PODMemo") & "")
                txtAmount.Text = FormatCurrency(txtAmount.Text, gs_DecimalPlacesForAmounts)
            End If
            gp_CloseReader(drPODetailGrid)
        Catch ex As Exception
        Finally
            gp_CloseReader(drPODetailGrid)
            tmpSQLstmt = Nothing
        End Try
    End Sub
#End Region

#Region "Command Panel"


    ''' <summary>
    ''' Prepares a new purchase order. The PO number box becomes editable and visible in place of
    ''' the list box, fp_NewMode sets up the rest, and Cancel and Clone stay disabled.
    ''' </summary>
    Protected Sub cmdNew_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles cmdNew.Click
        CmdClone.Enabled = False
        LnkClone.Enabled = False
        TxtPONOAjx.Enabled = True
        TxtPONOAjx.Visible = True
        TxtBxAjxListPON.Visible = False
        fp_NewMode()
        cmdCancel.Enabled = False
        lnkCancel.Enabled = False
        Session("OprsnMode") = "new"
    End Sub
    Protected Sub LnkNewRecord_Click(ByVal sender As Object, ByVal e As EventArgs) Handles LnkNewRecord.Click
        ' cmdNew_Click does not use its arguments, so passing Nothing is enough to reuse it.
        cmdNew_Click(Nothing, Nothing)
    End Sub
    Protected Sub cmdUpdate_Click(ByVal sender As Object, ByVal e As ImageClickEventArgs) Handles cmdUpdate.Click
        ' The image button and the link both go to fp_Update, so update behaviour lives in one
        ' place.
        fp_Update()
    End Sub
    Protected Sub lnkUpdate_Click(ByVal sender As Object, ByVal e As EventArgs) Handles lnkUpdate.Click
        fp_Update()
    End Sub
#End Region

End Class

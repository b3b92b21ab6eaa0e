' Handles the purchase-order page's postbacks for cancelling, closing, sorting and filtering,
' reloading a PO by number, locking the form, deleting detail lines with their received rows, and
' pricing a detail line. Most handlers read the connection from Session("cnGlobal") and branch on
' Session("gs_DataProvider"), writing GUIDs as JET literals or as quoted braced text otherwise.
' Line rates come first from the project's fee schedule for activities or expenses and fall back
' to the activity's or expense's own values. The link buttons forward to their image-button twins
' with Nothing arguments, so those twins must not read sender or e.
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Security.AccessControl
Imports Microsoft.Win32

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a single-quoted SQL literal; for
    ''' example a'b becomes a''b. Every value spliced into SQL in this class passes through here,
    ''' except the GUID-checked detail ID in the JET branch.
    ''' </summary>
    Private Function fp_SqlQuote(ByVal sValue As String) As String
        Return Replace(sValue, "'", "''")
    End Function

    ''' <summary>
    ''' Deletes every detail line of a PO only when pDeleteWholePO is set, the provider is SQL and
    ''' pPOID is not empty, then returns. In every other case it deletes the single line selected in
    ''' GridPODetail.
    ''' </summary>
    Private Sub fp_DeletePoDetail(Optional ByVal pPOID As String = "", Optional ByVal pDeleteWholePO As Boolean = False)
        Dim sSQL As String
        Dim sSQLAr As String = ""
        Try
            If pDeleteWholePO = True Then
                ' String.Concat with an empty string turns a Nothing POID into an empty one, so
                ' both count as no PO. With a JET provider, a whole-PO request is ignored and
                ' control drops to the single-row delete below.
                If UCase(Session("gs_DataProvider")) = "SQL" AndAlso Not String.Concat(pPOID, "") = "" Then
                    Dim dt As DataTable

                    ' The detail IDs are fetched first so that each line's received rows can be
                    ' removed before the line itself.
                    dt = gf_GetDataTable2(CType(Session("cnGlobal"), OleDbConnection), "SELECT PurchaseOrderDetail.PODetailID FROM PurchaseOrderDetail WHERE POID='{" & fp_SqlQuote(pPOID) & "}';", True)
                    For Each row In dt.Rows
                        ' Received rows refer to their detail by PODetailID, so they are deleted
                        ' before the detail row; doing it the other way round would leave received
                        ' rows whose PODetailID matches no detail.
                        sSQLAr = "DELETE FROM PurchaseOrderReceived WHERE PODetailID='{" & fp_SqlQuote(row(0).ToString) & "}';"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLAr)

                        sSQLAr = "DELETE FROM PurchaseOrderDetail WHERE PODetailID='{" & fp_SqlQuote(row(0).ToString) & "}';"
                        gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQLAr)
                    Next
                    dt.Dispose()
                    dt = Nothing
                    Exit Sub
                End If
            End If
            ' Cell 1 of the selected grid row holds the PODetailID. Text that is not a GUID, such
            ' as an empty cell, ends the call with nothing deleted.
            Dim sPODetailID As String = GridPODetail.SelectedItem.Cells(1).Text
            Dim gPODetailID As Guid
            If Not Guid.TryParse(sPODetailID, gPODetailID) Then
                Exit Sub
            End If
            sSQL = "Delete from PurchaseOrderReceived  "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' JET takes a GUID literal written as {guid {...}}. The ID is not quoted here
                ' because TryParse has already accepted it as a GUID.
                sSQL = sSQL & "WHERE PODetailID={guid {" & sPODetailID & "}};"
            Else
                sSQL = sSQL & "WHERE PODetailID='{" & fp_SqlQuote(sPODetailID) & "}';"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)

            sSQL = "Delete from PurchaseOrderDetail "
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL = sSQL & "WHERE PODetailID={guid {" & sPODetailID & "}};"
            Else
                sSQL = sSQL & "WHERE PODetailID='{" & fp_SqlQuote(sPODetailID) & "}';"
            End If
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), sSQL)
            ' Records the removed detail in the ID history, with the same grid text given as both
            ' the old and the new ID.
            gp_ChangeIDHistoryAddRecord(1, "PurchaseOrderDetail", GridPODetail.SelectedItem.Cells(1).Text, GridPODetail.SelectedItem.Cells(1).Text, Session("gs_UserID").ToString())

        Catch ex As Exception
            ' The caller must not go on as if the lines were deleted.
            gp_ExceptionHandler(ex, False)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Leaves edit mode. Save follows the update permission held in Session, update stays off, the
    ''' detail entry area is put back into new mode and the grid is hidden.
    ''' </summary>
    Protected Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdCancel.Click
        Session("OprsnMode") = ""
        ' Stores the POID whose PONumber matches the list box in Session for later postbacks.
        Session("POIDFromAjxList") = gf_ExecuteQueryScalar("select POID from PurchaseOrder where PONumber='" & fp_SqlQuote(TxtBxAjxListPON.Text) & "'", Session("cnGlobal")).ToString
        cmdSave.Enabled = Session("giPurchaseOrder_AllowUpdate")
        LnkSave.Enabled = Session("giPurchaseOrder_AllowUpdate")
        cmdUpdate.Enabled = False
        lnkUpdate.Enabled = False
        fp_PODetailsNewMode()
        HideControls("Hide Grid")
    End Sub

    Protected Sub lnkCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkCancel.Click
        ' Passes Nothing for both arguments; cmdCancel_Click reads neither of them.
        cmdCancel_Click(Nothing, Nothing)
    End Sub

    Protected Sub TxtBxAjxPON_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtBxAjxListPON.TextChanged
        Try
            ' A blank number shows a browser alert and stops before any lookup.
            If Trim(TxtBxAjxListPON.Text) = "" Then
                Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('PONumber cannot be left blank.'); </" & "script>")
                Exit Sub
            End If
            ' A number typed or picked in the box is looked up by number; Page_Load passes no sender after it
            ' has set Session("POID") from HiddenFieldPOID.
            fp_FillPurchaseOrder(TxtBxAjxListPON.Text.Trim(), sender IsNot Nothing)
            fp_isAddNewMode("D")
            cmdUpdate.Enabled = False
            lnkUpdate.Enabled = False
            ChkIsActive.Enabled = False
            ' With the first ship-to option, the box text itself is the key for the project list.
            ' With the second, the text is a CliConID, and the clientid of that contact is used
            ' instead. An empty box skips the refill.
            If cmbShipTo.SelectedIndex = 0 And Not txtShipToAjx.Text.Trim() = "" Then
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim())
            ElseIf cmbShipTo.SelectedIndex = 1 And Not txtShipToAjx.Text.Trim() = "" Then
                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & fp_SqlQuote(txtShipToAjx.Text.Trim()) & "'", Session("cnGlobal")))
            End If
            ' Rebinds the detail grid starting from its first page.
            fp_BindGrid(0)
            HideControls("Hide Edit Panel")

            cmbShipTo.Focus()
        Catch ex As Exception
            gp_ExceptionHandler(ex, True)
        End Try
    End Sub

    ''' <summary>
    ''' Locks (False) or unlocks (True) the header, detail-line and attachment controls together.
    ''' Unlocking never re-enables save or update. It re-enables cancel only while LnkBtnViewPO
    ''' reads "Create New PO", so otherwise those buttons stay as other code last set them.
    ''' </summary>
    Private Sub fp_AllowApprovedEdit(ByVal Allow As Boolean)
        If Allow = False Then
            TxtAjxVendor.Enabled = False
            imgListVendorID.Visible = False
            cmbDay.Enabled = False
            cmbMonth.Enabled = False
            cmbYear.Enabled = False
            ' Img1 is switched through Disabled rather than Enabled, so its value is the opposite
            ' of the lines around it.
            Img1.Disabled = True
            txtShipAddress.Enabled = False
            txtShipToAjx.Enabled = False
            cmbShipTo.Enabled = False
            TxtMemmo.Enabled = False
            cmbPaymenterm.Enabled = False
            ChkIsActive.Enabled = False
            Image1.Visible = False
            ImgListShipToAddress.Visible = False
            FilterEmpVen.Enabled = False
            FilterProjAddrs.Enabled = False
            FilterClient.Enabled = False
            txtProjectIDajxForPoDet.Enabled = False
            txtItemIDajxForPoDet.Enabled = False
            TxtDescription.Enabled = False
            txtUnits.Enabled = False
            txtrate.Enabled = False
            txtAmount.Enabled = False
            chkdServiceOrExp.Enabled = False
            lnkAttachFiles.Enabled = False
            cmdLinkFile.Enabled = False
            LnkBttnPOhistory.Visible = False
            ImgListprojectForPoDet.Visible = False
            ImgListItemForPoDet.Visible = False
            FilterProject.Visible = False
            FilterAct.Enabled = False
            FilterExp.Enabled = False
            cmdCancel.Enabled = False
            lnkCancel.Enabled = False
            cmdUpdate.Enabled = False
            lnkUpdate.Enabled = False
            cmdSave.Enabled = False
            LnkSave.Enabled = False
        ElseIf Allow = True Then
            TxtAjxVendor.Enabled = True
            imgListVendorID.Visible = True
            cmbDay.Enabled = True
            cmbMonth.Enabled = True
            cmbYear.Enabled = True
            Img1.Disabled = False
            txtShipAddress.Enabled = True
            txtShipToAjx.Enabled = True
            cmbShipTo.Enabled = True
            TxtMemmo.Enabled = True
            cmbPaymenterm.Enabled = True
            ChkIsActive.Enabled = True
            Image1.Visible = True
            ImgListShipToAddress.Visible = True
            FilterEmpVen.Enabled = True
            FilterProjAddrs.Enabled = True
            FilterClient.Enabled = True
            txtProjectIDajxForPoDet.Enabled = True
            txtItemIDajxForPoDet.Enabled = True
            TxtDescription.Enabled = True
            txtUnits.Enabled = True
            txtrate.Enabled = True
            txtAmount.Enabled = True
            chkdServiceOrExp.Enabled = True
            lnkAttachFiles.Enabled = True
            cmdLinkFile.Enabled = True
            LnkBttnPOhistory.Visible = True
            ImgListprojectForPoDet.Visible = True
            ImgListItemForPoDet.Visible = True
            FilterProject.Visible = True
            FilterAct.Enabled = True
            FilterExp.Enabled = True
            If LnkBtnViewPO.Text = "Create New PO" Then
                cmdCancel.Enabled = True
                lnkCancel.Enabled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves the sort expression in Session so that later binds reuse it, and flips toggle on every
    ''' header click, including a second click on the same column. The grid is rebound on its
    ''' current page only when it holds rows, and any error is ignored.
    ''' </summary>
    Protected Sub GridPODetail_SortCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.DataGridSortCommandEventArgs) Handles GridPODetail.SortCommand
        Try
            sortfield = e.SortExpression
            Session("sortfield_PODetail") = sortfield
            toggle = Not toggle
            If GridPODetail.Items.Count > 0 Then
                fp_BindGrid(GridPODetail.CurrentPageIndex)
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns 1 if any received rows exist, 0 if none, and -1 on any failure, so callers must
    ''' handle -1 apart from 0. Both branches wrap the ID in braces.
    ''' </summary>
    Private Function fp_chkIfItemsReceived(ByVal PODetailID As String) As Integer
        Dim sSQL As String
        Dim iCount As Integer
        Try
            If UCase(Session("gs_DataProvider")) = "JET" Then
                sSQL = "Select Count(*) from PurchaseOrderReceived where PODetailID='{" & fp_SqlQuote(PODetailID) & "}'"
            Else
                sSQL = "Select Count(*) from PurchaseOrderReceived where PODetailID='{" & fp_SqlQuote(PODetailID) & "}'"
            End If
            ' A count that CInt cannot convert raises an exception and lands in the Catch, which
            ' gives -1.
            iCount = CInt(gf_ExecuteQueryScalar(sSQL, Session("cnGlobal")))
            If iCount > 0 Then
                Return 1
            Else
                Return 0
            End If

        Catch ex As Exception
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Refills the lookup controls, the activity and expense items and the project list after the
    ''' filter checkbox changes. The Session flag is set first so that fp_FillAjaxControls sees it.
    ''' </summary>
    Protected Sub chkFilters_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkFilters.CheckedChanged
        Session("SetShipToAddrs_AjxAttribs") = True
        fp_FillAjaxControls()
        fp_FillActExpItems()
        If cmbShipTo.SelectedIndex = 0 And Not txtShipToAjx.Text.Trim() = "" Then
            fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim())
        ElseIf cmbShipTo.SelectedIndex = 1 And Not txtShipToAjx.Text.Trim() = "" Then
            fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & fp_SqlQuote(txtShipToAjx.Text.Trim()) & "'", Session("cnGlobal")))
        Else
            ' When the box is empty, or another ship-to option is chosen, a single space is passed
            ' instead of the box text.
            fp_FillProjectsForPoDetails(" ")
        End If
    End Sub

    ''' <summary>
    ''' Rates are looked up only once both the project and the item are filled. In every case focus
    ''' ends on the item box, because of the unconditional Focus call at the end.
    ''' </summary>
    Protected Sub txtProjectIDajxForPoDet_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtProjectIDajxForPoDet.TextChanged
        If Not txtItemIDajxForPoDet.Text.Trim() = "" And Not txtProjectIDajxForPoDet.Text.Trim() = "" Then
            fp_HandleSFS_EFSRates()
            txtItemIDajxForPoDet.Focus()
        ElseIf Not txtProjectIDajxForPoDet.Text.Trim() = "" Then
            txtItemIDajxForPoDet.Focus()
        End If
        txtItemIDajxForPoDet.Focus()
    End Sub

    Protected Sub CmdClone_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles CmdClone.Click

    End Sub

    ''' <summary>
    ''' On Error Resume Next makes any failing line below be skipped instead of raising.
    ''' </summary>
    Protected Sub cmdClose_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdClose.Click
        On Error Resume Next

        ' The label reads Return while the edit panel is open. A click in that state only closes
        ' the panel and restores the Close label and icon.
        If LnlClose.Text = "Return" Then
            HideControls("Hide Edit Panel")
            LnlClose.Text = "Close"
            cmdClose.ImageUrl = "~/imagescss/icons_Small/cancel.png"
            Exit Sub
        End If
        MaintainScrollPositionOnPostBack = False
        ' A page opened with query-string parameters calls LogoutNavigator with true, unless
        ' FromSubmit is "true". Every other case passes false.
        If Not Request.QueryString Is Nothing AndAlso Request.QueryString.Count > 0 AndAlso Not Request.Params("FromSubmit") = "true" Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> LogoutNavigator(true); </" & "script>")
        Else
            Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> LogoutNavigator(false); </" & "script>")
        End If
    End Sub

    Protected Sub LnlClose_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnlClose.Click
        ' Forwards with Nothing arguments; cmdClose_Click reads neither of them.
        cmdClose_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Finds the bill and cost rates for an activity on a project. If the project's fee schedule is
    ''' not InActive, a row matches on the activity directly or through its activity group, and on
    ''' the employee directly or through an employee group. The lowest PriorityNumber wins: with
    ''' matches of priority 1 and 3, the priority 1 row's rates are used, and True is returned.
    ''' Otherwise the Activity row supplies the rates, with NULL read as 0, and False is returned.
    ''' The line memo is set on both paths. An exception is logged and returns False, the Boolean
    ''' default.
    ''' </summary>
    Private Function fp_getRatesfromSFS(ByVal sProjectID As String, ByVal sEmployeeID As String, ByVal ActivityId As String, ByRef billRate As Double, ByRef CostRate As Double) As Boolean
        Dim rsRates As IDataReader = Nothing
        Dim oFSID As Object
        Dim sSQL As String = " SELECT Project.FSID FROM Project INNER JOIN FeeSchedule "
        sSQL &= " ON (Project.FSID = FeeSchedule.FSID and FeeSchedule.status <> 'InActive' "
        sSQL &= " and Project.ProjectID='" & fp_SqlQuote(sProjectID) & "') "
        Try
            'Check FSID is valid or not
            oFSID = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            If oFSID <> "" Then
                'Query the FS Detail Table
                sSQL = " SELECT fsd.FSID, fsd.ActivityID, fsd.FSBillRate , fsd.FSCostRate, fsd.FSOTMulti, "
                sSQL &= "fsd.EmployeeID, fsd.FSDirectMulti, fsd.EGID, fsd.AGID, fsd.FSBRMarkup, fsd.FSMinHours, fsd.FSMemo,"
                sSQL &= "ActivityGroupDetail.ActivityID , EmployeeGroupDetail.EmployeeID, "
                sSQL &= "Employee.EmpBillRate, Employee.EmpCostRate*Employee.OverheadFactor AS EmpCostRate,  "
                sSQL &= "Employee.EmpOTBillRate, Employee_1.EmpBillRate, Employee_1.EmpOTCostRate*Employee_1.OverheadFactor AS EmpOTCostRate "
                sSQL &= " FROM Employee RIGHT JOIN (((FeeScheduleDetail AS fsd LEFT JOIN ActivityGroupDetail "
                sSQL &= "ON fsd.AGID = ActivityGroupDetail.AGID) LEFT JOIN EmployeeGroupDetail ON "
                sSQL &= "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
                sSQL &= "fsd.EmployeeID = Employee_1.EmployeeID) ON "
                sSQL &= "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                sSQL &= " WHERE ((FSID = '" & fp_SqlQuote(oFSID.ToString) & "') "
                sSQL &= " AND ((fsd.ActivityID = '" & fp_SqlQuote(Trim(ActivityId)) & "' OR "
                sSQL &= "ActivityGroupDetail.ActivityID = '" & fp_SqlQuote(Trim(ActivityId)) & "') AND "
                sSQL &= "(fsd.EmployeeID = '" & fp_SqlQuote(Trim(sEmployeeID)) & "' OR "
                sSQL &= "EmployeeGroupDetail.EmployeeID = '" & fp_SqlQuote(Trim(sEmployeeID)) & "'))) ORDER BY PriorityNumber ASC;"

                rsRates = gf_ExecuteReader(sSQL, Session("cnGlobal"))

                ' Only the first row is read. The Finally block still closes the reader after this
                ' Return.
                If rsRates.Read Then
                    billRate = rsRates("FSBillRate")
                    CostRate = rsRates("FSCostRate")
                    TxtLineItemMemo.Text = CRTF2Text(IIf(IsDBNull(rsRates("FSMemo")), "", rsRates("FSMemo")))
                    Return True
                End If
                gp_CloseReader(rsRates)
            End If

            ' Reached when the project has no usable fee schedule or when no detail row matched.
            sSQL = "SELECT AC_CostRate, AC_BillRate,AC_Memo FROM Activity WHERE ActivityID='" & fp_SqlQuote(ActivityId) & "'"
            rsRates = gf_ExecuteReader(sSQL, Session("cnGlobal"))
            If rsRates.Read Then
                billRate = IIf(IsDBNull(rsRates("AC_BillRate")), 0, rsRates("AC_BillRate"))
                CostRate = IIf(IsDBNull(rsRates("AC_CostRate")), 0, rsRates("AC_CostRate"))
                TxtLineItemMemo.Text = CRTF2Text(IIf(IsDBNull(rsRates("AC_Memo")), "", rsRates("AC_Memo")))
            End If
            gp_CloseReader(rsRates)
            Return False
        Catch ex As Exception
            gp_ExceptionHandler(ex, False)
        Finally
            gp_CloseReader(rsRates)
        End Try
    End Function

    ''' <summary>
    ''' Works like fp_getRatesfromSFS, but for an expense against the project's expense fee
    ''' schedule. The match with the lowest PriorityNumber supplies Amount as the bill rate, plus
    ''' the cost, markup, three tax rates and reimbursable flag, and True is returned. Otherwise
    ''' cost, markup, taxes and memo come from the Expense row and False is returned. On that path
    ''' billRate and Reimbur keep whatever the caller passed in. An exception is logged and returns
    ''' False.
    ''' </summary>
    Private Function fp_getRatesfromEFS(ByVal sProjectID As String, ByVal sEmployeeID As String, ByVal ExpenseId As String, ByRef billRate As Double, ByRef CostRate As Double, ByRef MU As Double, ByRef TAx1 As Double, ByRef tax2 As Double, ByRef tax3 As Double, ByRef Reimbur As Integer) As Boolean
        Dim rsRates As IDataReader
        Dim oFSExpID As Object
        Dim sSQL As String = " SELECT Project.FSExpID FROM Project INNER JOIN FeeScheduleExp "
        sSQL &= " ON (Project.FSExpID = FeeScheduleExp.FSExpID and FeeScheduleExp.status<>'InActive' "
        sSQL &= " and Project.ProjectID='" & fp_SqlQuote(sProjectID) & "') "
        rsRates = Nothing
        Try
            'Check FSID is valid or not
            oFSExpID = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal"))
            If oFSExpID <> "" Then
                'Query the FS Detail Table
                sSQL = "SELECT fsd.FSExpID, fsd.ExpID, fsd.ExpCost, fsd.Amount, fsd.FSExpMarkup, fsd.Reimbursable, "
                sSQL &= "fsd.EmployeeID, fsd.Tax1_Rate, fsd.Tax2_Rate, fsd.Tax3_Rate, fsd.EGID, fsd.XGID, "
                sSQL &= "ExpenseGroupDetail.ExpID , EmployeeGroupDetail.EmployeeID "
                sSQL &= " FROM Employee RIGHT JOIN (((FeeScheduleDetailExp AS fsd LEFT JOIN ExpenseGroupDetail "
                sSQL &= "ON fsd.XGID = ExpenseGroupDetail.XGID) LEFT JOIN EmployeeGroupDetail ON "
                sSQL &= "fsd.EGID = EmployeeGroupDetail.EGID) LEFT JOIN Employee AS Employee_1 ON "
                sSQL &= "fsd.EmployeeID = Employee_1.EmployeeID) ON "
                sSQL &= "Employee.EmployeeID = EmployeeGroupDetail.EmployeeID "
                sSQL &= " WHERE ((FSExpID = '" & fp_SqlQuote(oFSExpID.ToString) & "') "
                sSQL &= " AND ((fsd.ExpID = '" & fp_SqlQuote(Trim(ExpenseId)) & "' OR "
                sSQL &= "ExpenseGroupDetail.ExpID = '" & fp_SqlQuote(Trim(ExpenseId)) & "') AND "
                sSQL &= "(fsd.EmployeeID = '" & fp_SqlQuote(Trim(sEmployeeID)) & "' OR "
                sSQL &= "EmployeeGroupDetail.EmployeeID = '" & fp_SqlQuote(Trim(sEmployeeID)) & "'))) ORDER BY PriorityNumber ASC;"

                rsRates = gf_ExecuteReader(sSQL, Session("cnGlobal"))

                If rsRates.Read Then
                    ' The Amount column, not a bill-rate column, is what becomes billRate here.
                    billRate = rsRates("Amount")
                    CostRate = rsRates("ExpCost")
                    MU = rsRates("FSExpMarkup")
                    TAx1 = rsRates("Tax1_Rate")
                    tax2 = rsRates("Tax2_Rate")
                    tax3 = rsRates("Tax3_Rate")
                    Reimbur = rsRates("Reimbursable")
                    Return True
                End If
                gp_CloseReader(rsRates)
            End If

            sSQL = "Select ExpCost, ExpMarkup, Tax1_Rate, Tax2_Rate, Tax3_Rate, Exp_Memo from Expense where ExpID='" & fp_SqlQuote(ExpenseId) & "'"
            rsRates = gf_ExecuteReader(sSQL, Session("cnGlobal"))
            If rsRates.Read Then
                CostRate = IIf(IsDBNull(rsRates("ExpCost")), 0, rsRates("ExpCost"))
                MU = rsRates("ExpMarkup")
                TAx1 = rsRates("Tax1_Rate")
                tax2 = rsRates("Tax2_Rate")
                tax3 = rsRates("Tax3_Rate")
                ' Appending an empty string turns a Nothing result into an empty memo.
                TxtLineItemMemo.Text = CRTF2Text(rsRates("Exp_Memo")) & ""
            End If
            gp_CloseReader(rsRates)
            Return False
        Catch ex As Exception
            gp_ExceptionHandler(ex, False)
        Finally
            gp_CloseReader(rsRates)
        End Try
    End Function

    ''' <summary>
    ''' After the vendor changes, FP_SET_DETAILSPANEL runs and focus moves to whichever PO number
    ''' box is currently visible.
    ''' </summary>
    Protected Sub TxtAjxVendor_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TxtAjxVendor.TextChanged
        FP_SET_DETAILSPANEL()
        If TxtBxAjxListPON.Visible = True Then
            TxtBxAjxListPON.Focus()
        Else
            TxtPONOAjx.Focus()
        End If
    End Sub

End Class

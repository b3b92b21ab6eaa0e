' Code-behind for the purchase order page that builds lookup data and resets the form. It builds
' the "ID |. description |. type |. rate" lookup strings for activities, expenses and
' subcontractor employees, and keeps them in Session for the type-ahead boxes. It also fills the
' ship-to and payment-term drop-downs and wires client-side scripts onto the line-item inputs. It
' resets the controls for a new PO (fp_NewMode calls fp_isAddNewMode("E")) and finds the next
' unused PO number from the LASTPONUM setting.
Imports System.Math
Imports System.Data.OleDb
Imports System.Web.UI
Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

#Region " Web Form Designer Generated Code "

#End Region

    'FIll Activities and Expenses 
    Private Sub fp_FillActExpItems()
        Dim lsSQL As String
        Dim lsquery As String
        Dim ActivityDT As New DataTable


        lsSQL = ""
        ' Only "JET" gets Access syntax (& and iif); every other provider gets SQL Server syntax
        ' (+, ISNULL, CONVERT), so a null cost rate shows as 0, e.g. "A100 |. Install |. Service
        ' |. 0".
        If UCase(Session("gs_DataProvider")) = "JET" Then
            lsSQL = "SELECT Activity.ActivityID & ' |. ' & Activity.ActivityDescription & ' |. ' & 'Service'  & ' |. ' & iif(isnull(Activity.AC_CostRate),'0',Activity.AC_CostRate) as ID FROM Activity "
        Else
            lsSQL = "SELECT Activity.ActivityID + ' |. ' + Activity.ActivityDescription + ' |. ' + 'Service' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Activity.AC_CostRate,0)) as ID FROM Activity  "
        End If


        ' With security on and a user other than SUPERVISOR, only activities linked to the user in
        ' EmployeeControl with ControlType 2 are listed; both branches end with a WHERE clause so
        ' the optional filter can be appended with AND.
        If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            lsSQL = lsSQL & " INNER JOIN EmployeeControl ON Activity.ActivityID= EmployeeControl.ControlID "
            lsSQL = lsSQL + " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "') " & _
                 "AND (EmployeeControl.ControlType=2) "
            lsSQL = lsSQL & "AND (Activity.IsInActive<>-1)"
        Else
            lsSQL = lsSQL & "WHERE (Activity.IsInActive<>-1) "
        End If

        ' The per-user ACTIVITY_FILTERS setting is inserted as-is between the IN parentheses, so
        ' it must already be a comma-separated list of quoted IDs; an empty setting or unchecked
        ' chkFilters skips it.
        lsquery = gf_GetSettings(Session("cnGlobal"), "ACTIVITY_FILTERS", "", True, UCase(Session("gs_UserID")))
        If chkFilters.Checked = True And lsquery <> "" Then
            lsSQL = lsSQL & " AND Activity.ActivityID IN (" & lsquery & ") "
        End If
        ' UNION merges the two lists into one ID column and drops duplicate strings, and the
        ' expense half must produce the same single-column shape.
        lsSQL = lsSQL & " UNION "

        If UCase(Session("gs_DataProvider")) = "JET" Then
            lsSQL = lsSQL & "SELECT Expense.ExpID & ' |. ' & Expense.ExpDescription & ' |. ' & 'Expense' & ' |. ' & iif(isnull(Expense.ExpCost),'0',Expense.ExpCost) AS ID  FROM Expense "
        Else
            lsSQL = lsSQL & "SELECT Expense.ExpID + ' |. ' + Expense.ExpDescription + ' |. ' + 'Expense' + ' |. ' + CONVERT(VARCHAR(40),ISNULL(Expense.ExpCost,0)) AS ID  FROM Expense "
        End If


        ' Same rule as for activities, but expense rights use EmployeeControl ControlType 3.
        If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
            lsSQL = lsSQL & " INNER JOIN EmployeeControl ON Expense.ExpID= EmployeeControl.ControlID "
            lsSQL = lsSQL + " WHERE (EmployeeControl.EmployeeID='" & Replace(Session("gs_UserID"), "'", "''") & "') " & _
                 "AND (EmployeeControl.ControlType=3) "
            lsSQL = lsSQL & "AND  (Expense.IsInActive<>-1) "
        Else
            lsSQL = lsSQL & "WHERE (Expense.IsInActive<>-1)"
        End If

        lsquery = gf_GetSettings(Session("cnGlobal"), "EXPENSE_FILTERS", "", True, UCase(Session("gs_UserID")))
        If chkFilters.Checked = True And lsquery <> "" Then
            lsSQL = lsSQL & " AND Expense.ExpID IN (" & lsquery & ") "
        End If

        'fetching All Activities and Expenses
        ActivityDT = gf_GetDataTable(Session("CnGlobal"), lsSQL, 1, 50, 1000, True)
        ' The type-ahead extender reads the combined list from this Session key, so it must be
        ' refilled whenever chkFilters or the user changes.
        Session("ActivityExpenseTableAjx") = ActivityDT
    End Sub

    'coded for new sub, Will call when the submitted PO No is a already existed one.
    Sub fp_NewMode()

        ' Runs the reset in a fixed order: clear the detail mode, blank the form through
        ' fp_isAddNewMode("E"), then put the next PO number into TxtPONOAjx.
        ChkIsActive.Attributes.Remove("onclick")
        Session("PODETAILMODE") = ""
        Call fp_isAddNewMode("E")
        fp_ToggleShipToLabelText()

        TxtPONOAjx.Text = ff_getLastPONum(False)

        Call FP_SET_DETAILSPANEL()
        Call fp_AllowApprovedEdit(True)
        ViewState("action") = ""
        HideControls("Hide Grid")
        LnlClose.Text = "Close"
        cmdClose.ImageUrl = "~/imagescss/icons_Small/cancel.png"
    End Sub

    'Purpose		  : Butoon Management 
    Private Sub fp_isAddNewMode(ByVal sAction As String)

        ' "E" blanks the header and line-item inputs for a new PO and disables every action that
        ' needs a saved PO; "D" switches to viewing an existing PO by showing the PO list box in
        ' place of the number box. Any other value changes nothing.
        Select Case sAction
            Case "E"
                chkValidation = 0
                TxtAjxVendor.Focus()
                LnkBtnViewPO.Text = "View Previous POs"
                lnkAttachFiles.Visible = False
                cmdLinkFile.Visible = False
                LnkBttnPOhistory.Visible = False
                TxtAjxVendor.ReadOnly = False
                TxtAjxVendor.Text = ""
                txtShipToAjx.Text = ""
                txtShipAddress.Text = ""
                ' Index 0 is the blank item that funFillTerms inserts, and for cmbShipTo it is the
                ' Val 0 row from fp_fillCombos.
                cmbPaymenterm.SelectedIndex = 0
                cmbShipTo.SelectedIndex = 0
                ' Each date part must already exist as a list value, otherwise setting
                ' SelectedValue throws.
                cmbDay.SelectedValue = Today.Day
                cmbMonth.SelectedValue = Today.Month
                cmbYear.SelectedValue = Today.Year
                TxtMemmo.Text = ""
                ChkIsActive.Checked = True
                imgSubmit.Visible = False
                CmdClone.Enabled = False
                LnkClone.Enabled = False
                cmdSubmit.Enabled = False
                lnkSubmit.Enabled = False
                cmdRI.Enabled = False
                LinkBtnRI.Enabled = False
                GridPODetail.DataSource = ""
                GridPODetail.DataBind()
                TxtPONOAjx.Visible = True
                txtProjectIDajxForPoDet.Text = ""
                txtItemIDajxForPoDet.Text = ""
                chkdServiceOrExp.Checked = False
                TxtDescription.Text = ""
                TxtLineItemMemo.Text = ""
                txtItemIDajxForPoDet.Text = ""
                ' Units default to 1 and rate to 0, so a new line starts with an amount of 0 until
                ' the client-side calcAmount runs.
                txtUnits.Text = "1"
                txtrate.Text = "0"
                txtAmount.Text = ""
                ChkIsActive.Enabled = True
                ' Save and Print follow the user's purchase order permission flags held in
                ' Session; all edit actions on an existing PO stay off.
                cmdSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                LnkSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                cmdUpdate.Enabled = False
                lnkUpdate.Enabled = False
                cmdCancel.Enabled = False
                lnkCancel.Enabled = False
                cmdDelete.Enabled = False
                lnkDelete.Enabled = False
                cmdPrint.Enabled = Session("giPurchaseOrder_AllowPrint")
                lnkPrint.Enabled = Session("giPurchaseOrder_AllowPrint")
            Case "D"
                LnkBtnViewPO.Text = "Create New PO"
                lnkAttachFiles.Visible = True
                cmdLinkFile.Visible = True
                LnkBttnPOhistory.Visible = True
                TxtPONOAjx.Visible = False
                TxtBxAjxListPON.Visible = True
                txtProjectIDajxForPoDet.Text = ""
                txtItemIDajxForPoDet.Text = ""
                chkdServiceOrExp.Checked = False
                TxtDescription.Text = ""
                TxtLineItemMemo.Text = ""
                txtItemIDajxForPoDet.Text = ""
                txtUnits.Text = "1"
                txtrate.Text = "0"
        End Select
    End Sub

    'new  sub Purpose		  : FindOut the Maximum PO No.
    Private Function ff_getPONum() As String
        Dim llCount As Object
        Dim lsSQL As String

        ' A blank LASTPONUM seeds the setting with 1000 and starts at 1001; otherwise the stored
        ' number plus one is used, e.g. "1500" gives 1501.
        OldPNum = gf_GetSettings(Session("cnGlobal"), "LASTPONUM", " ", False, "")

        If Trim(OldPNum) = "" Then
            OldPNum = 1000
            gf_WriteSettings(Session("cnGlobal"), "LASTPONUM", OldPNum, False, "")
            OldPNum = OldPNum + 1
        Else
            OldPNum = CInt(OldPNum) + 1
        End If

        ' Each taken number moves the candidate up by one until none is found, e.g. if 1501 and
        ' 1502 exist the result is 1503. The setting itself is only written when it was blank.
        Do
            lsSQL = "Select Count(*) from PurchaseOrder where PONumber='" & OldPNum.ToString & "'"
            llCount = gf_ExecuteQueryScalar(lsSQL, Session("cnGlobal"))
            ' A count other than empty or "0" means a PurchaseOrder row already uses this number.
            If llCount.ToString <> "" And llCount.ToString <> "0" Then
                OldPNum = CInt(OldPNum) + 1
            Else
                Exit Do
            End If
        Loop

        ff_getPONum = OldPNum

    End Function

    'Purpose		  : Reading from Employee table into the Combobox .
    Private Sub fp_fillCombos()
        Dim ldtrShipTo As DataRow
        Dim ldtShipToAddress As New DataTable
        ' The Val numbers 0 to 3 identify the ship-to source, and the labels take the custom names
        ' stored in Session.
        ldtShipToAddress.Columns.Add("ShipTo", Type.GetType("System.String"))
        ldtShipToAddress.Columns.Add("Val", Type.GetType("System.Int16"))

        ldtrShipTo = ldtShipToAddress.NewRow
        ldtrShipTo("Val") = 0
        ldtrShipTo("ShipTo") = Session("Client_CustomLabel") & " Address"
        ldtShipToAddress.Rows.Add(ldtrShipTo)


        ldtrShipTo = ldtShipToAddress.NewRow
        ldtrShipTo("Val") = 1
        ldtrShipTo("ShipTo") = Session("ClientCon_CustomLabel") & " Address"
        ldtShipToAddress.Rows.Add(ldtrShipTo)

        ldtrShipTo = ldtShipToAddress.NewRow
        ldtrShipTo("Val") = 2
        ldtrShipTo("ShipTo") = Session("gs_Project_CusLabels_0") & " Address"

        ldtShipToAddress.Rows.Add(ldtrShipTo)


        ldtrShipTo = ldtShipToAddress.NewRow
        ldtrShipTo("Val") = 3
        ldtrShipTo("ShipTo") = "Custom Address"

        ldtShipToAddress.Rows.Add(ldtrShipTo)

        cmbShipTo.DataValueField = "Val"
        cmbShipTo.DataSource = ldtShipToAddress
        cmbShipTo.DataBind()

    End Sub

    'Purpose		  : Pass some Events to the aspx controls.
    Sub fp_attribs()
        ' NumericOnly limits keys in units, rate and amount; on blur CheckOverFlow runs before
        ' calcAmount, which is told which box changed.
        txtUnits.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        txtrate.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtUnits.Attributes.Add("onblur", "javascript:CheckOverFlow(this);calcAmount();")
        txtrate.Attributes.Add("onblur", "javascript:CheckOverFlow(this);calcAmount('txtrate');")
        txtrate.Attributes.Add("onkeydown", "javascript:catchTab(event)")
        txtAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event);")
        ' AttributeCollection.Add with an existing key replaces the value, so the second
        ' onkeypress and onblur for txtAmount are the ones rendered.
        txtAmount.Attributes.Add("onkeypress", "javascript:return NumericOnly(event)")
        txtAmount.Attributes.Add("onblur", "javascript:calcAmount();")
        txtAmount.Attributes.Add("onblur", "javascript:calcAmount('txtAmount');")
        ' Opens the list window aimed at TxtBxAjxListPON and sets HiddnDoPostBkPONO to 1 before
        ' the choice comes back.
        ImgListPONOS.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=20&ReqObj=0&reqtextbxName=TxtBxAjxListPON&flts=false','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddnDoPostBkPONO').value=1;")
        ' A single click posts back only for the "Close List" entry; a double click posts back
        ' with whatever value is selected.
        lstReporttypes.Attributes.Add("onClick", "if (document.getElementById('lstReporttypes').value=='Close List'){__doPostBack('lstReporttypes',this.value);}")
        lstReporttypes.Attributes.Add("ondblclick", "__doPostBack('lstReporttypes',this.value);")
    End Sub

    'Purpose		  : Reading from PaymentTerms table into the Combobox this combobox is not visible though.
    Public Function funFillTerms() As Boolean
        Dim lsSQL As String
        Dim ldar As OleDbDataAdapter
        Dim lobjdr As DataRow
        Dim lobjdt As New DataTable
        Dim oerror As Exception
        Dim lbexecute As Boolean

        lbexecute = True
        ' Any failure while loading terms makes the function return False instead of throwing, and
        ' the Finally block disposes the adapter in both cases.
        Try
            lsSQL = "SELECT TermID, Name, GraceDays FROM TermsTable;"
            ldar = New OleDbDataAdapter(lsSQL, Session("cnGlobal"))
            If Not (lobjdt Is Nothing) Then
                lobjdt.Rows.Clear()
            End If
            ldar.Fill(lobjdt)

            lobjdr = lobjdt.NewRow()
            lobjdr("TermID") = System.Guid.NewGuid
            With cmbPaymenterm
                .DataTextField = "Name"
                .DataValueField = "TermID"
                .DataSource = Nothing
                .DataSource = lobjdt
                .DataBind()
                .Enabled = True
            End With
            ' The blank first entry lets the form show no payment term, which is what
            ' SelectedIndex 0 picks in new mode.
            cmbPaymenterm.Items.Insert(0, "")

        Catch oerror
            lbexecute = False
        Finally
            If ldar IsNot Nothing Then ldar.Dispose()
        End Try
        Return lbexecute
    End Function

    'Purpose		  : Fill some Data into the Employee Ajax control.
    '           : Used to do the Type ahead seearch on the VendorID or VendorName
    Private Sub fp_FillAjaxControls()
        Dim lsSQL As String
        Dim lsquery As String
        Dim APvendorsDT As New DataTable


        Try

            ' The check is the reverse of the activity query: only "SQL" gets coalesce, and every
            ' other provider uses Access & concatenation, which treats null names as empty.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsSQL = "SELECT EmployeeID + ' |. ' + coalesce(EmpFName,'') + ' |. '  + coalesce(EmpLName,'') as ID"
            Else
                lsSQL = "SELECT EmployeeID & "" |. "" & EmpFName & "" |. ""  & EmpLName as ID"
            End If
            ' Lists only employees with IsSub = -1 whose Status is null or 'Active', sorted by
            ' EmployeeID for the type-ahead.
            lsSQL = lsSQL + " FROM Employee WHERE ( IsSub = -1 AND (Status IS NULL OR Status='Active')) "

            ' EMP_FILTERS is applied like the activity filter: only when chkFilters is checked and
            ' the setting holds a non-empty ID list.
            lsquery = gf_GetSettings(Session("cnGlobal"), "EMP_FILTERS", "", True, UCase(Session("gs_UserID")))
            If chkFilters.Checked = True And lsquery <> "" Then
                lsSQL = lsSQL & " AND EmployeeID IN (" & lsquery & ") "
            End If
            lsSQL = lsSQL & " ORDER BY EmployeeID;"

            APvendorsDT = gf_GetDataTable(Session("CnGlobal"), lsSQL, 1, 10, 1000, True)
            ' If the query fails, the exception is swallowed and this Session entry keeps its
            ' earlier table, or stays unset.
            Session("VendorIDsTableAjax") = APvendorsDT

        Catch Ex As Exception

        Finally
        End Try
    End Sub

End Class

' Loads one purchase order into the edit form, fills the PO number dropdown, and saves either a
' new PO header or a detail line. fp_FillPurchaseOrder reads the row whose id is in
' Session("POID"), copies its columns into controls and keeps approval and ship-to values in
' ViewState. It then sets Session("POMODE") to EDIT and Session("PODETAILMODE") to NEW and rebinds
' the detail grid. Both save handlers call FP_SavePOWithDetails, which checks the closing date and
' the PO number, then inserts a header when Session("OprsnMode") is "new", or otherwise saves a
' detail line when PODETAILMODE is "NEW". ff_PODate builds the date from the day/month/year combos
' and is used both for the closing-date test and for the stored PODate.
Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports System.IO
Imports System.Web.UI
Imports System.DBNull
Imports CrystalDecisions
Imports CrystalDecisions.CrystalReports
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.CrystalReports.Engine.ReportDocument
Imports System.Web.Mail
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic.FileIO
Imports System.Reflection
Imports System.Text.RegularExpressions

Partial Public Class PurchaseOrder_PurchaseOrder : Inherits BasePage

    '------------------------------------------------------------------------------
    'Purpose : This sub fill the purchase order login data 
    '          from database to lable control 
    'Parameters: 
    ' Input    : (Optional ) oPONumber Purchase Order Number 
    '            (Optional ) showSubmittedPO capture if the PO need to be open from 
    '                        1)Instant Notification mail
    '                        2)latest submitted res sidemenu
    'Output   : None
    'Tables   : PurchaseOrder 
    'Calls    : None
    '------------------------------------------------------------------------------
    Public Sub fp_FillPurchaseOrder(Optional ByVal oPONumber As String = "", Optional ByVal showSubmittedPO As Boolean = False)
        ' Clearing first means that if no row is read, or the id check below fails, the form stays
        ' blank instead of still showing the previous PO.
        Call fp_ClearPurchaseOrder()
        Dim lirs_FillPurchaseOrder As IDataReader = Nothing
        Dim ls_SQL As String = ""
        Dim ls_Temp As String
        Dim ldt_PODate As Date
        'Re-Load Edit Status
        ls_SQL = String.Empty
        Dim ls_POMemo As String = ""
        Try
            'Create a Select SQL
            If showSubmittedPO = True Then
                ' In this mode the id is looked up by oPONumber and put in Session before the common
                ' load path runs.
                Dim ls_POID As String = gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber = '" & Replace(oPONumber, "'", "''") & "';", Session("cnGlobal"))
                ' Whatever the lookup returns, including no match, is written to Session and then
                ' goes through the same id check as a normal load.
                Session("POID") = ls_POID
            End If

            ' Loading only proceeds when gf_IsGuidMalformed returns a non-empty string for the
            ' session id.
            ls_Temp = gf_IsGuidMalformed(Session("POID"))
            If ls_Temp <> "" Then
                ' A null or empty session id is normalised to "" so that Session and ViewState
                ' hold the same value.
                If Not String.IsNullOrEmpty(Session("POID")) Then
                    Me.ViewState("guidPOID") = Session("POID")
                Else
                    Session("POID") = ""
                    Me.ViewState("guidPOID") = Session("POID")
                End If


                ' The GUID literal differs by provider: the SQL branch compares against a quoted
                ' braced string, while the other branch uses a {guid {...}} escape literal.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    ls_SQL = "SELECT * FROM PurchaseOrder WHERE POID = '{" & Session("POID") & "}';"
                Else
                    ls_SQL = "SELECT * FROM PurchaseOrder WHERE POID = {guid {" & Session("POID") & "}};"
                End If
                'Create Database connection and Command objects and DataReader
                lirs_FillPurchaseOrder = gf_ExecuteReader(ls_SQL, Session("cnGlobal"))
                'Fill the data in to Text Box controlas per given Customer ID
                If lirs_FillPurchaseOrder.Read Then
                    txtAjxVendor.Text = lirs_FillPurchaseOrder("VendorID")
                    txtAjxVendor.ReadOnly = True
                    ' ShipToType is stored as the combo index, so the item order of cmbShipTo must
                    ' match the values 0 to 4 tested below and written by the save path.
                    cmbShipTo.SelectedIndex = lirs_FillPurchaseOrder("ShipToType")
                    txtShipAddress.Text = lirs_FillPurchaseOrder("ShipToAddress") & ""
                    ' Appending "" turns a DBNull memo into an empty string, so a null memo skips
                    ' the RTF-to-text conversion.
                    ls_POMemo = lirs_FillPurchaseOrder("POMemo") & ""
                    If ls_POMemo <> "" Then
                        ls_POMemo = mdlGProc.CRTF2Text(ls_POMemo)
                    End If
                    TxtMemmo.Text = ls_POMemo
                    If Not IsDBNull(lirs_FillPurchaseOrder("PODate")) Then
                        ldt_PODate = lirs_FillPurchaseOrder("PODate")
                        ' FP_SavePOWithDetails compares Session("ls_PODate") with the closing date
                        ' when the grid has rows. The null-date branch below does not set it.
                        Session("ls_PODate") = ldt_PODate
                        cmbDay.SelectedValue = ldt_PODate.Day
                        cmbMonth.SelectedValue = ldt_PODate.Month
                        mdlGProc.gf_HandleMissingComboItem(cmbYear, ldt_PODate.Year.ToString)
                    Else
                        cmbDay.SelectedValue = "DD"
                        cmbMonth.SelectedValue = "MM"
                        cmbYear.SelectedValue = "YYYY"
                    End If
                    Me.ViewState("POClientManager") = ""

                    ' Index 0 ships to a client and also looks up that client's EmployeeID into
                    ' POClientManager. Index 1 ships to a client contact and 2 to a project. Other
                    ' indexes set nothing here.
                    If cmbShipTo.SelectedIndex = 0 Then
                        txtShipToAjx.Text = lirs_FillPurchaseOrder("ClientID")
                        Me.ViewState("POClientManager") = gf_ExecuteQueryScalar("select EmployeeID from Client where ClientID='" & txtShipToAjx.Text.Replace("'", "''") & "'", Session("cnGlobal")) & ""
                    ElseIf cmbShipTo.SelectedIndex = 1 Then
                        txtShipToAjx.Text = lirs_FillPurchaseOrder("CliConID")
                    ElseIf cmbShipTo.SelectedIndex = 2 Then
                        txtShipToAjx.Text = lirs_FillPurchaseOrder("ProjectID")
                    ElseIf cmbShipTo.SelectedIndex = 4 Then
                    End If

                    If Not IsDBNull(lirs_FillPurchaseOrder("IsInActive")) Then
                        ' IsInActive holds -1 for inactive, so chkIsActive is checked for any
                        ' other value; for example, 0 gives checked. A null leaves it unchecked.
                        ' The save path writes 0 for checked and -1 for unchecked.
                        chkIsActive.Checked = IIf(lirs_FillPurchaseOrder("IsInActive") = -1, False, True)
                    Else
                        chkIsActive.Checked = False
                    End If

                    ' A null TermID selects the empty item, which is the same value the save path
                    ' treats as "no term".
                    cmbPaymenterm.SelectedValue = IIf(IsDBNull(lirs_FillPurchaseOrder("TermID")), "", lirs_FillPurchaseOrder("TermID").ToString)
                    ' Kept as a string. fp_BindSubmitImages maps "1" to "4" to an image, and "2"
                    ' together with the approved-edit permission decides whether editing is
                    ' locked.
                    Me.ViewState("ApprovalStatus") = lirs_FillPurchaseOrder("ApprovalStatus") & ""

                    Me.ViewState("ApprovedBy") = lirs_FillPurchaseOrder("ApprovedBy") & ""
                    Me.ViewState("SubmittedBy") = lirs_FillPurchaseOrder("SubmittedBy") & ""
                    Me.ViewState("pProjectID") = lirs_FillPurchaseOrder("ProjectID") & ""
                    Me.ViewState("pClientID") = lirs_FillPurchaseOrder("ClientID") & ""
                    Me.ViewState("ShipToAdres_ProjCliOrCliCon") = txtShipToAjx.Text

                    Me.ViewState("POID") = Session("POID")

                    LblCreatedBy.Text = "Created By:- " & lirs_FillPurchaseOrder("CreatedBy") & ""


                    '-- Posting Menu Filter 
                    cmdSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                    ' Each action's image button and link button read the same session permission
                    ' flag, so the pair always stays in step.
                    lnkSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                    cmdRI.Enabled = Session("giPurchaseOrder_AllowRI")
                    LinkBtnRI.Enabled = Session("giPurchaseOrder_AllowRI")
                    cmdSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                    LnkSave.Enabled = Session("giPurchaseOrder_AllowAddNew")
                    cmdDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
                    lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
                    Call fp_BindSubmitImages(Me.ViewState("ApprovalStatus"))

                    ' Editing is locked only when the status is "2" and the user lacks the
                    ' approved-PO edit permission. Every other case calls
                    ' fp_AllowApprovedEdit(True), which undoes a lock left by an earlier PO.
                    If (Session("giPurchaseOrder_AllowEditApprovedPO") = False) And (Me.ViewState("ApprovalStatus") = "2") Then
                        Call fp_AllowApprovedEdit(False)
                    Else
                        Call fp_AllowApprovedEdit(True)
                    End If


                End If

                ' The reader is closed before the follow-up calls, which run their own queries.
                ' gp_CloseReader is called on it again in the Finally block.
                gp_CloseReader(lirs_FillPurchaseOrder)
                ' These run even when no row was read. FP_SavePOWithDetails routes a save to the
                ' detail-line branch when PODETAILMODE is "NEW".
                Session("POMODE") = "EDIT"
                Session("PODETAILMODE") = "NEW"

                Call fp_GetShipToAdressTOField()

                Call fp_BindGrid(0)
                Call fp_GetLinkFilesCount()
            End If


        Catch ex As Exception
            'Write a massage to Application Error Log file and bind it to label control and show message box 
            Call gp_ExceptionHandler(ex, False)
        Finally
            ' Closing here also covers an exception thrown partway through reading the row.
            Call gp_CloseReader(lirs_FillPurchaseOrder)
            ls_SQL = Nothing
        End Try

    End Sub


    ''' <summary>
    ''' Maps approval status "1" to "4" to an image named after the number; for example, "3" gives
    ''' ~/images/Buttons/3.png. Any other value, including "0", empty or null (made "" by the &amp;
    ''' ""), hides the image.
    ''' </summary>
    Private Sub fp_BindSubmitImages(ByVal pApprovalStatus As String)
        Select Case pApprovalStatus & ""
            Case "1", "2", "3", "4"
                imgSubmit.ImageUrl = "~/images/Buttons/" & pApprovalStatus & ".png"
                imgSubmit.Visible = True
            Case Else
                imgSubmit.Visible = False
        End Select

    End Sub

    '------------------------------------------------------------------------------
    'Purpose : This sub fill the Purchase Ordere details 
    '          from database to ddl PONO control 
    'Parameters
    ' Input    :  
    'Output   : DDPONO dropdown
    'Tables   : PurchaseOrder
    'Calls    : None
    '------------------------------------------------------------------------------
    Public Sub fp_FillPONoDD()
        Dim ls_strSQL As String
        Dim ldt_Chks As DataTable = New DataTable
        Dim lobj_Adp As OleDbDataAdapter

        Try
            ' Every PO is listed, ordered by number, with POID as the item value and PONumber as
            ' the visible text.
            ls_strSQL = "SELECT POID,PONumber FROM PurchaseOrder order by PONumber;"

            lobj_Adp = New OleDbDataAdapter(ls_strSQL, Session("cnGlobal"))

            If ldt_Chks IsNot Nothing Then
                ldt_Chks.Rows.Clear()
            End If
            ' Fill opens the connection itself if it is closed and returns it to its prior state
            ' afterwards.
            lobj_Adp.Fill(ldt_Chks)
            With DDPONo
                .DataTextField = "PONumber"
                .DataValueField = "POID"
                .DataSource = Nothing
                .DataSource = ldt_Chks
                .DataBind()
                .Enabled = True
            End With

        Catch exp As Exception
            Call gp_ExceptionHandler(exp, True)
        Finally
            If lobj_Adp IsNot Nothing Then lobj_Adp.Dispose()
            'Release the object variables
        End Try

    End Sub

    '------------------------------------------------------------------------------
    'Purpose : This sub save the purchaseorder details into
    '          PurchaseOrder database table
    'Parameters:
    ' Input    :
    'Output   : None
    'Tables   : PurchaseOrder
    'Calls    : None
    '------------------------------------------------------------------------------
    Protected Sub cmdSave_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSave.Click
        ' Both save controls share FP_SavePOWithDetails. Cancel is enabled only when it returns
        ' True.
        If FP_SavePOWithDetails() = True Then
            cmdCancel.Enabled = True
            lnkCancel.Enabled = True
        End If

    End Sub

    Protected Sub LnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LnkSave.Click
        ' Same behaviour as cmdSave_Click for the link-button version of Save.
        If FP_SavePOWithDetails() = True Then
            cmdCancel.Enabled = True
            lnkCancel.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Returns True after a header insert. The detail branch returns True on every exit path,
    ''' including the permission and required-field exits. False means an early validation failed,
    ''' an exception was handled, or neither mode matched.
    ''' </summary>
    Private Function FP_SavePOWithDetails() As Boolean

        Dim ldt_Chks As DataTable = New DataTable


        Try
            ' When detail rows exist, the stored Session("ls_PODate") is tested. With an empty
            ' grid, the date currently in the combos is tested, since that is what a new header
            ' would be saved with. Because the test is <=, a PO dated exactly on the closing date
            ' is rejected.
            If GridPODetail.Items.Count > 0 Then
                If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & Session("PurchaseOrder_CustomLabel") & " date cannot be older than the closing date.'); </script>")
                    Return (False)
                End If
            ElseIf (GridPODetail.Items.Count = 0 And ff_PODate() <= Session("gs_ClosingDate")) Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & Session("PurchaseOrder_CustomLabel") & " date cannot be older than the closing date.'); </script>")
                Return (False)
            End If


            ' The number is read from TxtBxAjxListPON when the link text is "Create New PO",
            ' otherwise from TxtPONOAjx. Whitespace only counts as blank after Trim.
            If Trim(IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)) = "" Then
                Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('PONumber cannot be left blank.'); </script>")
                If TxtBxAjxListPON.Visible = True Then  'condition added at the time of 1.0.0.3 when saving for new vendor type
                    TxtBxAjxListPON.Focus()
                Else
                    TxtPONOAjx.Focus()
                End If
                Return (False)
            End If


            ' Required fields are checked here only outside detail NEW mode. Ship-to index 3
            ' passes "Skip It" in place of the ship-to value, so that field is not demanded.
            If Session("PODETAILMODE") <> "NEW" Then

                If cmbShipTo.SelectedIndex = 3 Then

                    If ff_RequiredFieldsExists(txtAjxVendor.Text, "Skip It", txtProjectIDajxForPoDet.Text, txtItemIDajxForPoDet.Text) = False Then
                        Return (False)

                    End If
                Else

                    If ff_RequiredFieldsExists(txtAjxVendor.Text, txtShipToAjx.Text, txtProjectIDajxForPoDet.Text, txtItemIDajxForPoDet.Text) = False Then
                        Return (False)

                    End If
                End If
            End If


            ' Branch order matters: OprsnMode "new" is tested first, so a header is inserted even
            ' if PODETAILMODE is also "NEW".
            If Session("OprsnMode") = "new" Then    '/* Add new */


                Dim ls_Select As String = ""
                'if PO duplicate 
                If Me.ViewState("fb_AllowDuplicatePONo") = False Then
                    ' If the ViewState flag was never set, Nothing compares equal to False, so the
                    ' duplicate check runs by default.
                    If ff_CheckDuplicatePONumber(Me.TxtPONOAjx.Text.Trim()) = True Then
                        Me.TxtPONOAjx.Text = ""
                        Me.TxtPONOAjx.Focus()
                        Return (False)
                    End If
                End If

                'Select query for new module PurchaseOrder 
                ls_Select = "SELECT * FROM PurchaseOrder WHERE 1 = 2 ;"

                ' The "1 = 2" filter returns no rows but still gives the adapter the table schema,
                ' which the command builder needs to generate the INSERT used by Update.
                Dim lobj_Adp As OleDbDataAdapter = New OleDbDataAdapter(ls_Select, Session("cnGlobal"))

                Dim lobj_CmdBlr As OleDbCommandBuilder = New OleDbCommandBuilder(lobj_Adp)
                ' The id is generated here and put in Session("POID") before the insert, so
                ' SavePODeatils below can attach detail lines to it.
                Dim lw_guid As Guid = Guid.NewGuid
                lobj_Adp.Fill(ldt_Chks)
                'Create New Row
                Dim ldr_Row As DataRow

                ldr_Row = ldt_Chks.NewRow()
                '
                ldr_Row.Item("POID") = lw_guid
                Session("POID") = lw_guid
                ' Apostrophes are removed before storing; for example, O'1 is stored as O1. The
                ' text is not trimmed here.
                ldr_Row.Item("PONumber") = Me.TxtPONOAjx.Text.Replace("'", "")
                ldr_Row.Item("PODate") = Me.ff_PODate()
                ' Keeping the saved date in Session means later detail saves in this session are
                ' tested against the closing date using this value.
                Session("ls_PODate") = ldr_Row.Item("PODate")
                ldr_Row.Item("VendorID") = Me.TxtAjxVendor.Text
                Me.ViewState("POClientManager") = ""
                ' For indexes 0 to 2, exactly one of ClientID, CliConID and ProjectID gets the
                ' ship-to text and the others get "". Index 3 sets none of them.
                If cmbShipTo.SelectedIndex = 0 Then
                    ldr_Row.Item("ClientID") = Me.txtShipToAjx.Text
                    Me.ViewState("POClientManager") = gf_ExecuteQueryScalar("select EmployeeID from Client where ClientID='" & Me.txtShipToAjx.Text.Replace("'", "''") & "'", Session("cnGlobal")) & ""
                    ldr_Row.Item("ProjectID") = ""
                    ldr_Row.Item("CliConID") = ""
                    Me.ViewState("pClientID") = Me.txtShipToAjx.Text
                End If

                If cmbShipTo.SelectedIndex = 1 Then
                    ldr_Row.Item("ClientID") = ""
                    ldr_Row.Item("ProjectID") = ""
                    ldr_Row.Item("CliConID") = Me.txtShipToAjx.Text
                End If

                If cmbShipTo.SelectedIndex = 2 Then
                    ldr_Row.Item("ClientID") = ""
                    ldr_Row.Item("ProjectID") = Me.txtShipToAjx.Text
                    ldr_Row.Item("CliConID") = ""
                    Me.ViewState("pProjectID") = Me.txtShipToAjx.Text
                End If
                'newly added for POAgainsIns
                If cmbShipTo.SelectedIndex = 3 Then

                End If

                ' The index is stored so that fp_FillPurchaseOrder can reselect the same combo
                ' item.
                ldr_Row.Item("ShipToType") = Me.cmbShipTo.SelectedIndex
                ldr_Row.Item("ShipToAddress") = mdlGProc.gf_CleanString(Me.txtShipAddress.Text)
                'fixed 2008-07-07      
                ldr_Row.Item("POMemo") = mdlGProc.gf_CleanString(Me.TxtMemmo.Text.Trim)

                ' An empty selection leaves TermID unassigned in the new row, which the loader
                ' maps back to the empty item.
                If Me.cmbPaymenterm.SelectedValue.ToString <> "" Then

                    ldr_Row.Item("TermID") = Me.cmbPaymenterm.SelectedValue.ToString
                End If

                ' Inverse of the loader's mapping: checked stores 0, unchecked stores -1.
                ldr_Row.Item("IsInActive") = IIf(Me.chkIsActive.Checked = True, 0, -1)
                ldr_Row.Item("CreatedBy") = Session("gs_UserID")
                ' CreatedOn is local server time, while LastUpdated is converted to UTC.
                ldr_Row.Item("CreatedOn") = Now
                ldr_Row.Item("LastUpdated") = TimeZone.CurrentTimeZone.ToUniversalTime(Now)
                ldt_Chks.Rows.Add(ldr_Row)

                ' Only the one added row is pending, so Update issues a single generated INSERT.
                lobj_Adp.Update(ldt_Chks)
                '09/16/2009 - update with session PO variable when the PO is saved
                If Me.TxtPONOAjx.Text.Trim = Me.ViewState("PONumFull").ToString.Replace("{", "").Replace("}", "") Then

                    Call mdlGProc.gf_WriteSettings(CType(Session("cnGlobal"), OleDbConnection), "PO_LASTPONUM", Me.ViewState("PONumFull"), False, "")

                End If
                Call fp_GetShipToAdressTOField()
                ' A new PO starts at status "0", which fp_BindSubmitImages treats as "no image".
                Me.ViewState("ApprovalStatus") = "0"
                Me.ViewState("ApprovedBy") = ""
                Me.ViewState("SubmittedBy") = ""
                Me.ViewState("ShipToAdres_ProjCliOrCliCon") = Me.txtShipToAjx.Text
                Me.ViewState("POID") = lw_guid.ToString
                ' Posting Menu Filter
                cmdSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                ' Same permission-driven enabling as after a load, applied to the newly created
                ' PO.
                lnkSubmit.Enabled = Session("giPurchaseOrder_AllowSubmit")
                cmdRI.Enabled = Session("giPurchaseOrder_AllowRI")
                LinkBtnRI.Enabled = Session("giPurchaseOrder_AllowRI")
                cmdDelete.Enabled = Session("giPurchaseOrder_AllowDelete")
                lnkDelete.Enabled = Session("giPurchaseOrder_AllowDelete")


                ' Clearing OprsnMode sends the next save to the detail branch instead of inserting
                ' another header.
                Session("OprsnMode") = ""

                ' Saves the detail entry against the id just inserted.
                SavePODeatils(Session("POID")) 'a new method which is going to insert ponnumadition to the master we just came up with to solve the issue

                fp_BindGrid(0)

                'New called on click of Save button 

                fp_PODetailsNewMode()
                Session("POIDFromAjxList") = ""
                ' MESSAGE Log
                mdlGProc.WriteToEventLogFile(Session("gs_UserID").ToString(), "Purchase Order", "New", IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text))

                ' "Hide Edit Panel" closes the edit panel after a successful header save.
                Call HideControls("Hide Edit Panel")

                Return (True)

            ElseIf Session("PODETAILMODE") = "NEW" Then

                ' Without update permission, the save controls are disabled, detail mode is
                ' cleared and the panel is hidden. Nothing is written, yet True is still returned.
                If Session("giPurchaseOrder_AllowUpdate") = False Then
                    Me.Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('You do not have the permission to Update Current " & Session("PurchaseOrder_CustomLabel") & "'); </script>")
                    cmdSave.Enabled = False
                    LnkSave.Enabled = False
                    Session("PODETAILMODE") = ""
                    fp_PODetailsNewMode()
                    Call HideControls("Hide Edit Panel")

                    Return (True)
                Else

                    If cmbShipTo.SelectedIndex = 3 Then

                        If ff_RequiredFieldsExists(txtAjxVendor.Text, "Skip It", txtProjectIDajxForPoDet.Text, txtItemIDajxForPoDet.Text) = False Then
                            Return (True)

                        End If
                    Else
                        If ff_RequiredFieldsExists(txtAjxVendor.Text, txtShipToAjx.Text, txtProjectIDajxForPoDet.Text, txtItemIDajxForPoDet.Text) = False Then
                            Return (True)

                        End If
                    End If

                    ' A missing session id is replaced with "" before the detail save.
                    If IsNothing(Session("POID")) = True Then
                        Session("POID") = ""
                    End If

                    ' The PO id here comes from a lookup by the PO number shown in the form, with
                    ' quotes escaped, not from Session("POID").
                    SavePODeatils(gf_ExecuteQueryScalar("select POID from PurchaseOrder where PONumber='" & Replace(IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text), "'", "''") & "'", Session("cnGlobal")))

                    ' New module Purchase Order details 

                    Session("PODETAILMODE") = ""
                    fp_BindGrid(0)
                    fp_PODetailsNewMode()

                    Call HideControls("Hide Edit Panel")

                    Return (True)

                End If
            End If

        Catch exp As Exception
            'Write a massage to Application Error Log file and bind it to label control and show message box
            Call gp_ExceptionHandler(exp, False)
        End Try
        ' Reached when an exception was handled, or when neither OprsnMode "new" nor PODETAILMODE
        ' "NEW" applied.
        Return (False)
    End Function

    '------------------------------------------------------------------------------
    'Purpose : This sub Check the Purchaseorder Duplication 
    'Parameters
    ' Input    : NewPONumber
    'Output   : True/False 
    'Tables   : PurchaseOrder 
    'Calls    : None
    '------------------------------------------------------------------------------
    Friend Function ff_CheckDuplicatePONumber(ByVal NewPONumber As String) As Boolean
        ' The count comes back from the scalar helper as "Double" and is then narrowed into an
        ' Integer.
        Dim FoundCount As Integer
        'Create SELECT Statment to Check the Posting no 
        FoundCount = gf_ExecuteQueryScalar("SELECT Count(*) FROM PurchaseOrder WHERE PONumber='" & Trim(NewPONumber).Replace("'", "''") & "'", Session("cnGlobal"), "Double")

        ' Any matching row counts as a duplicate. The comparison uses the trimmed number with
        ' quotes escaped.
        If FoundCount > 0 Then
            Dim l_custom_label As String = HttpContext.Current.Session("PurchaseOrder_CustomLabel") & ""
            ' Drops the label's last character; for example, "Purchase Orders" becomes "Purchase
            ' Order". An empty label gives a length of -1, so Substring throws.
            l_custom_label = l_custom_label.Substring(0, l_custom_label.Length - 1)
            ' The whole message is JavaScript-encoded, so quotes in the typed number cannot break
            ' out of the alert string.
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & HttpUtility.JavaScriptStringEncode("A " & l_custom_label & " Number:" & NewPONumber.Trim & " already exists in your company database,kindly specify a different " & l_custom_label & " Number.") & "');</script>")

            ' True means a duplicate was found and an alert is queued. The caller then clears and
            ' refocuses the number box.
            Return (True)
        End If
        Return (False)

    End Function       'Function ff_CheckDuplicatePONumber 



    '------------------------------------------------------------------------------
    'Purpose : This sub set the purchase order date time as  
    '          Session (PODateDay) =Day  
    '          Session (PODateMonth) =Month  
    '          Session (PODateYear) =Year
    'Parameters
    ' Input    : None 
    'Output   : PODate as Date Type 
    'Tables   : None  
    'Calls    : None
    '------------------------------------------------------------------------------
    Public Function ff_PODate() As DateTime

        ' If the selected year month day combo is blank
        If cmbMonth.SelectedItem.Text = "MM" Or _
           cmbDay.SelectedItem.Text = "DD" Or _
           cmbYear.SelectedItem.Text = "YYYY" Or _
           cmbMonth.SelectedItem.Text = "" Or _
           cmbDay.SelectedItem.Text = "" Or _
           cmbYear.SelectedItem.Text = "" Then

            ' Set the date to today date
            Session("PODateDay") = Today.Day
            ' If any part is a placeholder or empty, all three parts fall back to today. For
            ' example, day 15 with month "MM" gives today's date, not the 15th.
            Session("PODateMonth") = Today.Month
            Session("PODateYear") = Today.Year
        Else
            ' If the selected year month day combo is not blank
            ' Get the month/day/year in the combo to the session
            Session("PODateDay") = cmbDay.SelectedValue
            ' The selected values are copied as given, so the result depends on what the combo
            ' values contain.
            Session("PODateMonth") = cmbMonth.SelectedValue
            Session("PODateYear") = cmbYear.SelectedValue
        End If

        ' The three parts stay in Session as a side effect, so every call overwrites PODateDay,
        ' PODateMonth and PODateYear before the string is converted with CDate.
        ff_PODate = CDate(gf_ConvertDateToString(Session("PODateDay"), Session("PODateMonth"), Session("PODateYear")))

    End Function


End Class

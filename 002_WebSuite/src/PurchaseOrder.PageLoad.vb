' Guards the purchase order page and loads its data on each request. The session ID and page
' permission are checked first, and either failure ends the response. On the first request the
' permission flags are read, the controls are filled and the page starts in new mode. A PO number
' placed in session by another page, or a POID posted in the hidden field, then loads that PO.
' fp_BindGrid loads the detail rows for Session("POID"), totals them, sorts them and binds them to
' the grid.
Imports System.Data.OleDb
Imports System.Data
Imports System.Web
Imports System.Drawing
Imports System.Web.Mail
Imports System.Web.UI.WebControls

Partial Public Class PurchaseOrder_PurchaseOrder : Inherits BasePage

    ''' <summary>
    ''' Shared, so one value is held across all sessions and requests of this page class.
    ''' </summary>
    Private Shared chkValidation As Object = 0
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Response.End stops the request here, so none of the code below runs for an expired
        ' session.
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        If Session("MainSecurity_PurchaseOrder") = False Then
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End If

        Session("SetShipToAddrs_AjxAttribs") = False
        gp_AddGlobalClientVar(Me.Page)

        If Not IsPostBack Then

            ' Session("POID") is cleared only when the request has no FromSubmit parameter; with
            ' one present, the POID from the previous request is kept.
            If Request.Params("FromSubmit") = Nothing Then
                If Request.Params("FromSubmit") <> "true" Then
                    Session("POID") = Nothing
                End If
            End If

            Page.Title = Session("PurchaseOrder_CustomLabel") & ""
            chkdServiceOrExp.Attributes.Add("onclick", "javascript:return false;")

            ' Sets the giPurchaseOrder_* session flags that later steps read (for example the
            ' clone buttons below), and may end the response.
            fp_getUserSecurity_PurchaseOrder(CStr(Session("gs_UserID")))

            'Setting Flag for aDisplaying Appropriate PO Messages PO #131. 
            ViewState("fb_AllowDuplicatePONo") = CBool(gf_GetSettings(Session("cnGlobal"), "ALLOW_DUPLICATE_PO_NUMBER", "0", False, ""))
            'Setting Flag for aDisplaying Appropriate PO Messages PO #131.

            gp_MessageAlert(8, Me.Page, False)

            fp_fillCombos()
            fp_attribs()
            funFillTerms()
            fp_FillActExpItems()
            fp_FillAjaxControls()
            fp_FillPOAjaxDD()
            fp_FillProjectsForPoDetails("")
            fp_SetAjaxAttributes()
            gp_FillDateDropdowns(cmbMonth, cmbDay, cmbYear, False)
            gp_SetDDmonthDDdayLocation(cmbMonth, cmbDay)
            ' All three date dropdowns call the same client check with the IDs of all three, so
            ' changing any one revalidates the whole date.
            cmbDay.Attributes.Add("onchange", "javascript:validateDates2('cmbDay','cmbMonth','cmbYear')")
            cmbMonth.Attributes.Add("onchange", "javascript:validateDates2('cmbDay','cmbMonth','cmbYear')")
            cmbYear.Attributes.Add("onchange", "javascript:validateDates2('cmbDay','cmbMonth','cmbYear')")
            Session("sortfield_PODetail") = "ProjectID"

            ' The mode must be "new" before fp_NewMode runs; a PO load further down may later
            ' change it to "".
            Session("OprsnMode") = "new"
            fp_NewMode()
            TxtAjxVendor.Focus()
            fp_SetCustomLabels()
            ' Three sources can set NewPOCloneID in turn: vendor history, a submitted PO, then
            ' received items. If more than one is present, the last one wins. The two session
            ' sources are cleared so they apply only once.
            If Not Request.QueryString("PONumberFrmVendorHistory") = Nothing Then
                Session("NewPOCloneID") = Request.QueryString("PONumberFrmVendorHistory")
                ViewState("guidPOID") = Request.QueryString("POID")
                Session("POID") = Request.QueryString("POID")
            End If

            If Not Session("FrmSubmitShowtheSubmitedOne") = Nothing Then
                Session("NewPOCloneID") = Session("FrmSubmitShowtheSubmitedOne")
                Session("FrmSubmitShowtheSubmitedOne") = Nothing
            End If


            If Not Session("PrevPONO_AfterRecieveItems") = Nothing Then
                Session("NewPOCloneID") = Session("PrevPONO_AfterRecieveItems")
                Session("PrevPONO_AfterRecieveItems") = Nothing
            End If
            'open and check and disable up arrow links
            fp_GetLinkFilesCount()

        End If
        ' Runs on postbacks too, so the client always sees the current decimal setting.
        txtDecPlaces.Value = Session("No_Decimals")

        ' If the PO cannot be loaded, the page goes back to new entry and Exit Sub skips the
        ' filter and hidden-field handling below. On success NewPOCloneID is emptied so that later
        ' postbacks do not load it again.
        If Session("NewPOCloneID") <> "" Then
            If ff_GetPreviousPONOs(CStr(Session("NewPOCloneID")), True) = False Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()
                Exit Sub
            End If
            fp_ToggleShipToLabelText()
            Session("OprsnMode") = ""
            cmdUpdate.Enabled = False
            lnkUpdate.Enabled = False
            CmdClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
            LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
            Session("NewPOCloneID") = ""
        End If
        Try
            ' Runs the filter handler once after a return from the filter page, then focuses the
            ' control named in Control_ID through a startup script. Any exception here is ignored.
            If Session("FromFilterPage") = True Then
                chkFilters_CheckedChanged(Nothing, Nothing)
                Session("FromFilterPage") = False
                If Not Session("Control_ID") = "" Then

                    Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript>" + "document.getElementById('" & Session("Control_ID") & "').focus();</script>")
                    Session("Control_ID") = ""

                End If
            End If
        Catch ex As Exception
        End Try

        ' hid_f of "1" asks for deletion of the files attached to the deleted PO, whose POID is kept in ViewState.
        ' In that case no PO is loaded on this request.
        If Not Request.Form("hid_f") = Nothing AndAlso Request.Form("hid_f") = "1" Then
            gp_DeleteAttachedFiles(ViewState("PONumberDeletd"), "Purchase Order", FileAttachmentEntryType.Purchase_Order)
        Else
            ' The text of the view link decides whether the history link is shown.
            If LnkBtnViewPO.Text = "View Previous POs" Then
                LnkBttnPOhistory.Visible = False
            ElseIf LnkBtnViewPO.Text = "Create New PO" Then
                LnkBttnPOhistory.Visible = True
            End If
            Dim sPOID As String
            ' "3" means no load is pending. Any other value is taken as a POID, with its braces
            ' stripped. Text that is not a GUID becomes Guid.Empty, which matches no PO, so only a
            ' parsed GUID is placed in the SQL.
            If Not HiddenFieldPOID.Value = "3" Then
                Dim sSQL As String = ""
                sPOID = HiddenFieldPOID.Value.Replace("{", "").Replace("}", "").Trim()
                Dim gPOID As Guid
                If Not Guid.TryParse(sPOID, gPOID) Then sPOID = Guid.Empty.ToString()

                ' The SQL provider takes a quoted braced GUID; the other provider uses the {guid
                ' {...}} literal form.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    sSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = '{" + sPOID + "}';"
                Else
                    sSQL = "SELECT PONumber FROM PurchaseOrder WHERE POID = {guid {" + sPOID + "}};"
                End If
                TxtBxAjxListPON.Text = gf_ExecuteQueryScalar(sSQL, Session("cnGlobal")).ToString()
                Session("POID") = sPOID
                ' Reset to "3" before the load so the same POID is not loaded again on the next
                ' postback. The text-changed handler then loads the PO as if the number had been
                ' typed.
                HiddenFieldPOID.Value = "3"
                TxtBxAjxPON_TextChanged(Nothing, Nothing)
            End If
            cmdRI.ToolTip = "Receive Items"
            LinkBtnRI.ToolTip = "Receive Items"
        End If

    End Sub

    ''' <summary>
    ''' An empty custom label falls back to the default text. The grid is rebound so the new column
    ''' 4 header is shown.
    ''' </summary>
    Sub fp_SetCustomLabels()
        lblVendorID.Text = IIf(Session("VNDRCustonLabel") = "", "Vendor ID:", Session("VNDRCustonLabel") & " ID:")
        lblProjID.Text = IIf(Session("gs_Project_CusLabels_0") = "", "Project ID:", Session("gs_Project_CusLabels_0") & " ID:")
        GridPODetail.Columns(4).HeaderText = IIf(Session("gs_Project_CusLabels_0") = "", "Project ID:", Session("gs_Project_CusLabels_0") & " ID:")
        GridPODetail.DataBind()
        fp_ToggleShipToLabelText()

        FilterAct.Text = "Filters (" & Session("Activity_CustomLabel") & ")/"
        FilterExp.Text = "(" & Session("EC_CustomLabel") & ")"
    End Sub

    ''' <summary>
    ''' Every flag starts as allowed, so when security is off, or the user is SUPERVISOR, all
    ''' actions stay allowed.
    ''' </summary>
    Private Function fp_getUserSecurity_PurchaseOrder(ByVal UID As String) As Boolean
        Dim iFlag As Short
        Dim s As String
        Dim iIndex As Short
        Dim sArray(13) As Byte
        Session("giPurchaseOrder_AllowRead") = True
        Session("giPurchaseOrder_AllowUpdate") = True
        Session("giPurchaseOrder_AllowAddNew") = True
        Session("giPurchaseOrder_AllowDelete") = True
        Session("giPurchaseOrder_AllowPrint") = True
        Session("giPurchaseOrder_AllowRI") = True
        Session("giPurchaseOrder_AllowApprove") = True
        Session("giPurchaseOrder_AllowSubmit") = True
        Session("giPurchaseOrder_AllowEditApprovedPO") = True
        Session("giPO_SkipEmployeeControl") = True
        ViewState("giPO_AllowViewHistory") = True
        Try
            ' Indexes 0 to 12 default to 1 (allowed); a flag that is missing from the settings
            ' string keeps this default.
            For iIndex = 0 To 12
                sArray(iIndex) = "1"
            Next
            If Session("gb_SecurityOn") = True And Not Session("gs_UserID").ToString.ToUpper = "SUPERVISOR" Then
                s = gf_GetSecuritySettings(44, UID, Session("cnGlobal"), True, False)
                ' Empty fields between pipes become 1. One Replace pass cannot fill runs of empty
                ' fields because matches do not overlap, so it is repeated. Example: "|0|||1|"
                ' becomes "|0|1||1|" after one pass and "|0|1|1|1|" after two.
                s = s.Replace("||", "|1|").Replace("||", "|1|").Replace("||", "|1|")
                ' Drops the first and last characters, so "|0|1|1|1|" becomes "0|1|1|1".
                If Left(s, 1) = "|" Then s = Mid(s, 2, s.Length - 2)
                ' Step 2 reads the character at each even position, so each flag is one character.
                ' "0|1|1|1" gives flags 0,1,1,1. Past index 13 the assignment throws and is
                ' caught, so extra flags are ignored. A non-digit cannot convert to Byte, so that
                ' slot keeps 1.
                For iIndex = 0 To Len(Trim(s)) - 1 Step 2
                    Try
                        sArray(iFlag) = "1"
                    Catch
                    End Try
                    Try
                        sArray(iFlag) = s.Substring(iIndex, 1)
                    Catch
                    End Try
                    iFlag = iFlag + 1
                Next
                'This is the read write allow variable
                If sArray(0) = 0 Then
                    Session("giPurchaseOrder_AllowRead") = False
                End If
                ' The ThreadAbortException raised by Response.End is excluded by the catch filter
                ' below, so it is not handled as a failure to read the flags.
                If Session("giPurchaseOrder_AllowRead") = False Then
                    MaintainScrollPositionOnPostBack = False
                    Response.Write(gs_SecurityPermissionMessage)
                    Response.End()
                End If
                If sArray(1) = 0 Then
                    Session("giPurchaseOrder_AllowUpdate") = False
                End If
                If sArray(2) = 0 Then
                    Session("giPurchaseOrder_AllowAddNew") = False
                End If
                If sArray(3) = 0 Then
                    Session("giPurchaseOrder_AllowDelete") = False
                End If
                If sArray(4) = 0 Then
                    Session("giPurchaseOrder_AllowPrint") = False
                End If
                If sArray(5) = 0 Then
                    Session("giPurchaseOrder_AllowRI") = False
                End If
                If sArray(7) = 0 Then
                    Session("giPurchaseOrder_AllowApprove") = False
                End If
                If sArray(8) = 0 Then
                    Session("giPurchaseOrder_AllowEditApprovedPO") = False
                End If
                If sArray(11) = 0 Then
                    Session("giPurchaseOrder_AllowSubmit") = False
                End If

                'PO#58, set the sKipEmployee flag here at first, this will be handled independently
                If TimeLockRegLic.gvi_NumOfPaidUsers < 5 Then

                    Session("giPO_SkipEmployeeControl") = True

                Else
                    Session("giPO_SkipEmployeeControl") = sArray(6) <> 0
                End If

                'WS#2798- provided security for Image Print button

                If Session("giPurchaseOrder_AllowPrint") = False Then
                    cmdPrint.Enabled = False
                    lnkPrint.Enabled = False
                End If

                'Security for view history,flag set here
                If sArray(12) = 0 Then
                    ViewState("giPO_AllowViewHistory") = False
                End If

            End If
        Catch ex As Exception When Not TypeOf ex Is Threading.ThreadAbortException
            ' Flags that could not be read grant nothing: the page ends as without read permission.
            gp_ExceptionHandler(ex, False)
            MaintainScrollPositionOnPostBack = False
            Response.Write(gs_SecurityPermissionMessage)
            Response.End()
        End Try
    End Function

    ''' <summary>
    ''' Copies Session("POID") into ViewState. A value that is not a GUID becomes Guid.Empty, which
    ''' gives an empty grid.
    ''' </summary>
    Sub fp_BindGrid(Optional ByVal PageNumber As Integer = 0)
        Dim dvGridPODetail As DataView
        Dim i As Integer
        Dim MaxRows As Integer
        ViewState("guidPOID") = Session("POID")
        Dim sPOID As String = Session("POID").ToString.Trim
        Dim gPOID As Guid
        If Not Guid.TryParse(sPOID, gPOID) Then sPOID = Guid.Empty.ToString()
        Dim StrSQL As String
        StrSQL = "SELECT PurchaseOrderDetail.* FROM (PurchaseOrderDetail)" & _
                        " WHERE POID={guid {" & sPOID & "}};"

        If UCase(Session("gs_DataProvider")) = "SQL" Then
            StrSQL = "SELECT PurchaseOrderDetail.* FROM PurchaseOrderDetail" & _
                     " WHERE POID='{" & sPOID & "}';"
        End If

        Try

            If PageNumber = 0 Then
                GridPODetail.CurrentPageIndex = 0
            Else
                GridPODetail.CurrentPageIndex = PageNumber
            End If

            ' Custom paging: the page size matches the 10 rows per page requested below, and
            ' VirtualItemCount comes from a separate count query.
            GridPODetail.PageSize = 10 'Changes for PO #174. Now the Page size becomes 10 instead of 5

            If UCase(Session("gs_DataProvider")) = "SQL" Then
                MaxRows = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrderDetail" & _
                        " WHERE POID='{" & sPOID & "}';", Session("cnGlobal"))
            Else
                MaxRows = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrderDetail" & _
                        " WHERE POID={guid {" & sPOID & "}};", Session("cnGlobal"))
            End If

            ' MaxRows is an Integer, so IsNothing returns False and the first branch is taken.
            ' VirtualItemCount gets the count, zero included.
            If IsNothing(MaxRows) = False Or MaxRows < 1 Then
                i = MaxRows
            Else
                i = 1
            End If

            GridPODetail.VirtualItemCount = i
            dtPoDet = gf_GetDataTable(Session("cnGlobal"), StrSQL, PageNumber, 10, Session("MaximumRecords"), False)

            ' Amount is an expression column computed from Units times Rate; Units 3 and Rate 2.5
            ' give 7.5. If the table already has an Amount column, Add throws and the error is
            ' ignored.
            Dim dcol As New DataColumn("Amount", Type.GetType("System.Double"), "Units*Rate")
            Try
                dtPoDet.Columns.Add(dcol)
            Catch ex As Exception
            End Try
            ' The total sums Amount over the rows fetched and skips nulls; a null Units or Rate
            ' gives a null Amount.
            Session("TotAmtPO") = 0
            For i = 0 To dtPoDet.Rows.Count - 1
                If Not IsDBNull(dtPoDet.Rows(i)("Amount")) Then Session("TotAmtPO") += dtPoDet.Rows(i)("Amount")
            Next

            lblTotAmt.Text = "Total Amount: " & Format(Session("TotAmtPO"), "C")

            dvGridPODetail = dtPoDet.DefaultView

            ' The saved sort field is applied ascending when toggle is True and descending
            ' otherwise.
            If Not Session("sortfield_PODetail") = "" Then
                If toggle = True Then
                    dvGridPODetail.Sort = Session("sortfield_PODetail") & " ASC"
                Else
                    dvGridPODetail.Sort = Session("sortfield_PODetail") & " DESC"
                End If
            End If
            GridPODetail.SelectedIndex = -1

            GridPODetail.DataSource = dvGridPODetail
            GridPODetail.DataBind()
            ' Rows are cleared after DataBind, once the grid has already built its items from the
            ' view.
            dtPoDet.Clear()
        Catch ex As Exception
            gp_ExceptionHandler(ex, True)
        End Try
    End Sub

End Class

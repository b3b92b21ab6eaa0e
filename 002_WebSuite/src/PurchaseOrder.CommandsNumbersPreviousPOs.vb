' Runs the purchase order page's command buttons, builds the next PO number and shows the grid of
' earlier POs. The print, attach, submit and receive handlers read the current PO number from
' TxtBxAjxListPON or TxtPONOAjx, depending on LnkBtnViewPO's caption. Submit and receive then
' check IsInActive before redirecting with values from ViewState and Session. ff_getLastPONum
' reads the PO_LASTPONUM setting, which ff_AddCurlyBrackets normalises to a braced template, and
' increments it until no stored PO matches. The previous-PO grid reads its sort order from
' Session("SortPO") and Session("SortPOorder"); after every rebind it needs fp_BindSubmitImages to
' set the status icons on the new rows.
#Region " Imports "

Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

#End Region

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage


    ''' <summary>
    ''' Enables and shows the detail edit panel and both lookup images only when a vendor is entered
    ''' and either a ship-to value is entered or cmbShipTo's selected value is 3. Visible copies
    ''' Enabled, so a disabled panel is also hidden.
    ''' </summary>
    Private Sub FP_SET_DETAILSPANEL()
        ' VB's And and Or do not short-circuit, so every operand here is evaluated.
        If TxtAjxVendor.Text.Trim() <> "" And (txtShipToAjx.Text.Trim() <> "" Or cmbShipTo.SelectedValue = 3) Then

            PanelEditPOdetail.Enabled = True
            PanelEditPOdetail.Visible = PanelEditPOdetail.Enabled

            ImgListprojectForPoDet.Visible = True ' visible
            ImgListItemForPoDet.Visible = True ' visible
        Else
            ImgListprojectForPoDet.Visible = False ' invisible
            ImgListItemForPoDet.Visible = False ' invisible

            PanelEditPOdetail.Enabled = False
            PanelEditPOdetail.Visible = PanelEditPOdetail.Enabled
        End If

    End Sub

    ''' <summary>
    ''' Builds a braced-field record filter for the listed PO number and doubles single quotes, so
    ''' O'Hara becomes 'O''Hara'. An empty filter is passed when no PO number is listed.
    ''' </summary>
    Protected Sub cmdPrint_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdPrint.Click

        Dim lstrRecFilter As String
        If Me.TxtBxAjxListPON.Text.Trim() <> "" Then
            lstrRecFilter = "{PurchaseOrder.PONumber} = '" + Me.TxtBxAjxListPON.Text.Trim().Replace("'", "''") + "'"
        Else
            lstrRecFilter = ""
        End If

        mdlGProc.gp_HandlePrintDialogue("", lstrRecFilter, Me.lstReporttypes, Me.Page)

    End Sub

    ''' <summary>
    ''' Builds the same filter as cmdPrint_Click; the two copies must be changed together.
    ''' </summary>
    Public Sub fp_PrintReport()
        Dim lstrRecFilter As String

        If Me.TxtBxAjxListPON.Text.Trim() <> "" Then
            lstrRecFilter = "{PurchaseOrder.PONumber} = '" + Me.TxtBxAjxListPON.Text.Trim().Replace("'", "''") + "'"
        Else
            lstrRecFilter = ""
        End If

        mdlGProc.gp_HandlePrintDialogue("", lstrRecFilter, Me.lstReporttypes, Me.Page)

    End Sub

    ' The report list posts back the picked report type (or "Close List").
    Protected Sub lstReporttypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstReporttypes.SelectedIndexChanged
        fp_PrintReport()
    End Sub

    ''' <summary>
    ''' Each filter handler clears Session("ReturnURL") and then opens the filter window. It passes
    ''' a category and the ID of the page text box tied to the picked value. Activity and Expense
    ''' both target the item box, and Project is used both for the project box and for the ship-to
    ''' box.
    ''' </summary>
    Protected Sub FilterAct_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterAct.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Activity", Me.Page, "txtItemIDajxForPoDet")
    End Sub

    Protected Sub FilterEmpVen_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterEmpVen.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Employee", Me.Page, "TxtAjxVendor")
    End Sub

    Protected Sub FilterExp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterExp.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Expense", Me.Page, "txtItemIDajxForPoDet")
    End Sub

    Protected Sub FilterProject_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterProject.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Project", Me.Page, "txtProjectIDajxForPoDet")
    End Sub

    Protected Sub FilterClient_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterClient.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Client", Me.Page, "txtShipToAjx")
    End Sub

    Protected Sub FilterProjAddrs_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles FilterProjAddrs.Click
        Session("ReturnURL") = ""
        mdlGProc.gp_OpenFilterWindow("Project", Me.Page, "txtShipToAjx")
    End Sub

    Protected Sub lnkAttachFiles_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkAttachFiles.Click
        Dim lstrID As String
        ' When the caption is "Create New PO", the number comes from the list box; otherwise it
        ' comes from the PO text box.
        lstrID = IIf(LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text.Trim(), Me.TxtPONOAjx.Text.Trim())
        Dim lsScript As String

        ' The ID is URL-encoded first and then escaped for the single-quoted JavaScript string it
        ' sits in. For example, PO 1&2 becomes PO+1%262 inside the quotes.
        lsScript = "<script language=Javascript> var Wnd=window.open('../FileAttach/FileAttach.aspx?ID=" + HttpUtility.JavaScriptStringEncode(Server.UrlEncode(lstrID))
        ' The same attachment type that fp_GetLinkFilesCount counts.
        lsScript += "&Type=" + CStr(FileAttachmentEntryType.Purchase_Order) + "'"

        ' Without a PO number no script is registered, so the click does nothing visible.
        If lstrID <> "" Then
            ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "MyWin", lsScript + ",'FileAttach','status=0,top=200,left=300,toolbar=0,height=430,scrollbars=1,resizable=1, width=630');Wnd.focus()</script>")
        End If
    End Sub

    ''' <summary>
    ''' cmdPrint_Click ignores its sender and event arguments, so passing Nothing is enough.
    ''' LinkBtnRI_Click and lnkSubmit_Click delegate the same way.
    ''' </summary>
    Protected Sub lnkPrint_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkPrint.Click
        cmdPrint_Click(Nothing, Nothing)
    End Sub

    Protected Sub cmdSubmit_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdSubmit.Click
        ' Unlike the attachment handler, the ID is not trimmed here. Trailing spaces therefore
        ' reach the IsInActive lookup and the session value.
        Dim lstrID As String = IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)
        If (Me.TxtAjxVendor.Text.Trim()) <> "" Then
            ' Stores in Session the SubmitTo value of the employee whose ID matches the vendor
            ' box, before the redirect to the submit form.
            Session("SubmitTowhome") = gf_ExecuteQueryScalar("SELECT SubmitTo FROM Employee WHERE EmployeeID = '" & Me.TxtAjxVendor.Text.Trim().Replace("'", "''") & "';", DirectCast(Session("cnGlobal"), OleDbConnection))
        End If
        If lstrID <> "" Then
            ' The scalar IsInActive value is negated through VB's implicit Boolean conversion.
            ' Only a PO that is not inactive proceeds to the redirect.
            If Not gf_ExecuteQueryScalar("Select IsInActive from PurchaseOrder where PONumber='" + lstrID.Replace("'", "''") + "'", Session("cnGlobal")) Then
                Session("FrmSubmitShowtheSubmitedOne") = lstrID
                Session("FROM_PO") = True
                ' Passes the PO's ViewState values to the submit form. Of these, only SubmittedBy,
                ' ApprovedBy and POClientManager are URL-encoded, along with the vendor ID.
                ' Response.Redirect ends the current response.
                Response.Redirect("../TimeExpense/SubmitForm.aspx?pPOID=" & Me.ViewState("POID") & "&pPO_ApprovalStatus=" & Me.ViewState("ApprovalStatus") & "&pPO_SubmittedBy=" & Server.UrlEncode(Me.ViewState("SubmittedBy").ToString()) & "&pPO_ApprovedBy=" & Server.UrlEncode(Me.ViewState("ApprovedBy").ToString()) & "&pShipToAdres_ProjCliOrCliCon=" & Me.ViewState("ShipToAdres_ProjCliOrCliCon") & "&pShipToAdressTO=" & Me.ViewState("ShipToAdressTO") & "&pPO_ClientMngr=" & Server.UrlEncode(Me.ViewState("POClientManager").ToString()) & "&pCalledFrmPO=PO&pVendorIDPO=" & Server.UrlEncode(Me.TxtAjxVendor.Text.Trim()) & "&pClientID=" & Me.ViewState("pClientID") & "&pProjectID=" & Me.ViewState("pProjectID") & "")
            Else
                ' The alert text uses the custom PO label kept in Session.
                Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> alert('Cannot submit Inactive " & Session("PurchaseOrder_CustomLabel") & "!.'); </script>")
            End If
        End If
    End Sub

    Protected Sub cmdRI_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdRI.Click
        Dim lstrID As String = IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text)
        Dim lblnAllowRecAgainstUnApprovedPO As Boolean
        ' The setting defaults to "0", which converts to False, so receiving against unapproved
        ' POs is blocked unless the setting is enabled.
        lblnAllowRecAgainstUnApprovedPO = gf_GetSettings(DirectCast(Session("cnGlobal"), OleDbConnection), "FRMPURCHASEORDER_ALLOWRECEIVEUNAPPROVEDPO", "0", False, "")
        ' Status "2" is the value fp_BindSubmitImages labels as Approved. Any other status stops
        ' the handler here, even before the PO number is checked.
        If (lblnAllowRecAgainstUnApprovedPO = False) And (Me.ViewState("ApprovalStatus") <> "2") Then
            Me.Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Close Window", "<script language=Javascript> alert('Your settings do not allow you to \n receive items against unapproved " & Session("PurchaseOrder_CustomLabel") & "!.'); </script>")
            Exit Sub
        End If

        If lstrID <> "" Then
            If Not gf_ExecuteQueryScalar("Select IsInActive from PurchaseOrder where PONumber='" + lstrID.Replace("'", "''") + "'", Session("cnGlobal")) Then
                ' Stores the PO number in Session for the receive page before redirecting;
                ' ParamchkShowAll=True is sent on the query string.
                Session("PrevPONO_AfterRecieveItems") = lstrID
                Session("FROM_PO") = True
                Response.Redirect("../PurchaseOrder/RecieveItemsCreateVendorBill.aspx?ParamPONumber=" + Server.UrlEncode(lstrID) + "&ParamchkShowAll=True")
            Else
                ' For an inactive PO no alert is raised; only the tooltips of both receive buttons
                ' explain the refusal.
                cmdRI.ToolTip = "Cannot receive items against inactive PurchaseOrders"
                LinkBtnRI.ToolTip = "Cannot receive items against inactive PurchaseOrders"
            End If
        End If
    End Sub

    Protected Sub LinkBtnRI_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkBtnRI.Click
        cmdRI_Click(Nothing, Nothing)
    End Sub

    Protected Sub lnkSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSubmit.Click
        cmdSubmit_Click(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' When ViewState holds guidPOID, it counts the files linked to that PO under the
    ''' Purchase_Order attachment type. The resulting text goes into both attachment tooltips. Any
    ''' exception leaves the tooltips unchanged.
    ''' </summary>
    Private Sub fp_GetLinkFilesCount()

        If Not String.IsNullOrEmpty(Me.ViewState("guidPOID")) Then
            Me.ID = Me.ViewState("guidPOID")
            Dim lresult As String
            Try
                lresult = gf_GetLinkFilesCount(FileAttachmentEntryType.Purchase_Order, Me.ID.Trim(), 0)
                Me.cmdLinkFile.ToolTip = lresult
                Me.lnkAttachFiles.ToolTip = lresult
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Re-enables the panels and grid before FP_Delete runs.
    ''' </summary>
    Protected Sub cmdPnlOk_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdPnlOk.Click
        PanelAlert.Visible = False
        CommandPanel.Enabled = True '  added to give permission to delete 
        PanelEditPOdetail.Enabled = True
        pnlSchedule.Enabled = True
        GridPODetail.Enabled = True
        FP_Delete()
    End Sub

    ''' <summary>
    ''' The mode is compared trimmed and upper-cased, so "hide grid" also matches; an unknown mode
    ''' changes nothing. The default mode shows the edit panel, and "Hide Edit Panel" shows the
    ''' detail grid read-only.
    ''' </summary>
    Public Sub HideControls(Optional ByVal pMode As String = "Hide Grid")
        Select Case pMode.Trim().ToUpper()
            Case "Hide Edit Panel".Trim().ToUpper()
                PanelEditPOdetail.Style.Add("display", "none")
                GridPODetail.Style.Add("display", "block")
                GridPODetail.Style.Add("top", "264px")
                lblTotAmt.Style.Add("display", "block")

                cmdUpdate.Enabled = False
                lnkUpdate.Enabled = False
                cmdSave.Enabled = False
                LnkSave.Enabled = False

                LnlClose.Text = "Close"
                cmdClose.ImageUrl = "~/imagescss/icons_Small/cancel.png"
                LnlClose.ToolTip = "Close"
                cmdClose.ToolTip = "Close"

                LblDetails.Visible = False
                hrDetails.Style.Add("visibility", "hidden")

                ' Clears any earlier onclick first, so an alert set for a previous inactive PO
                ' does not remain when the current PO is active.
                cmdRI.Attributes.Remove("onclick")
                LinkBtnRI.Attributes.Remove("onclick")
                ChkIsActive.Enabled = False
                If ChkIsActive.Checked = False Then
                    ' return false cancels the postback, so cmdRI_Click never runs for an inactive
                    ' PO that is shown in this mode.
                    cmdRI.Attributes.Add("onclick", "javscript:alert('Cannot Receive items against inactive " & Session("PurchaseOrder_CustomLabel") & "!.');return false;")
                    LinkBtnRI.Attributes.Add("onclick", "javscript:alert('Cannot Receive items against inactive " & Session("PurchaseOrder_CustomLabel") & "!.');return false;")
                End If
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/purchase_orders_-_view_previous_orders.htm',false)")
                cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/purchase_orders_-_view_previous_orders.htm',false)")
            ' Restores the editable view: the details help page, an enabled active checkbox, and
            ' the Return/Back captions on the close button.
            Case "Hide Grid".Trim().ToUpper()
                'Help File for Purchase Order Details
                lnkHelp.Attributes.Add("href", "javascript:DisplayHelp('/Purchase_Order_Details.htm',false)")
                cmdHelp.Attributes.Add("onclick", "javascript:DisplayHelp('/Purchase_Order_Details.htm',false)")
                'Help File for Purchase Order Details
                ChkIsActive.Enabled = True
                PanelEditPOdetail.Style.Add("display", "block")
                lblTotAmt.Style.Add("display", "none")
                GridPODetail.Style.Add("display", "none")

                LnlClose.Text = "Return"
                cmdClose.ImageUrl = "~/imagescss/icons_Small/arrow_undo.png"
                LnlClose.ToolTip = "Back"
                cmdClose.ToolTip = "Back"

                LblDetails.Visible = True
                hrDetails.Style.Add("visibility", "visible")
        End Select

    End Sub

    Protected Sub cmdAlertCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAlertCancel.Click
        ' Does the same re-enabling as cmdPnlOk_Click but skips the delete and clears the
        ' DeleteWholePO flag instead.
        PanelAlert.Visible = False
        CommandPanel.Enabled = True
        PanelEditPOdetail.Enabled = True
        pnlSchedule.Enabled = True
        GridPODetail.Enabled = True
        Me.ViewState("DeleteWholePO") = False
    End Sub

    ''' <summary>
    ''' Returns the next PO number without braces and stores the braced template in
    ''' ViewState("PONumFull"). For example, from PO-{0099}-A the prefix is PO- and the suffix is
    ''' -A. 99+1 gives 100, which is zero-padded to the old width as 0100, giving PO-0100-A. If that
    ''' number already exists, the loop tries PO-0101-A, and so on.
    ''' </summary>
    Function ff_getLastPONum(Optional ByVal ReducebyOne As Boolean = False) As String
        Dim lbFound As Boolean : lbFound = False
        Dim lResPONumFull As String
        Dim lstrLastPONum As String
        Dim lstrPONumSuccessor As String
        Dim lstrNewPONum As String
        Dim lstrPONumFull As String = gf_GetSettings(DirectCast(Session("cnGlobal"), OleDbConnection), "PO_LASTPONUM", "{1000}", False, "")
        Dim lstrPONumPredecessor As String
        Dim lLenPONumDigit As Int32
        Dim liLenPONUM As Int32
        Dim lintCurCount As Integer

        ' A "}" at index 0 counts as absent, so the value is passed to ff_AddCurlyBrackets.
        If lstrPONumFull.IndexOf("}") > 0 Then
            ' assume proper formating of lastponum field
        Else
            ' field does not contain "}" delimiter, so assume only numerical value stored
            lstrPONumFull = ff_AddCurlyBrackets(lstrPONumFull, False)
        End If
        ' Repeats until a candidate number has no stored PO, or until no valid brace pair is
        ' found.
        Do While 1 = 1
            lbFound = False
            liLenPONUM = 0
            lLenPONumDigit = 0

            ' When there is no "{", lbFound stays False and the loop ends on its first pass
            ' without setting a result.
            liLenPONUM = lstrPONumFull.IndexOf("{")
            If liLenPONUM >= 0 Then
                lLenPONumDigit = lstrPONumFull.IndexOf("}", liLenPONUM)
                If lLenPONumDigit > 0 And lLenPONumDigit > liLenPONUM Then
                    lstrPONumPredecessor = lstrPONumFull.Substring(0, liLenPONUM)
                    lstrLastPONum = lstrPONumFull.Substring(liLenPONUM + 1, (lLenPONumDigit - liLenPONUM - 1))
                    lstrPONumSuccessor = lstrPONumFull.Substring(lLenPONumDigit + 1)
                    liLenPONUM = lstrLastPONum.Length
                    If ReducebyOne Then
                        ' The braced text must convert with CInt; {12a} would throw. ReducebyOne
                        ' steps downward, and it also keeps stepping while the candidate exists.
                        lintCurCount = CInt(lstrLastPONum) - 1
                    Else
                        lintCurCount = CInt(lstrLastPONum) + 1
                    End If

                    lstrNewPONum = lintCurCount
                    If lstrNewPONum.Length < liLenPONUM Then
                        ' Pads on the left to the previous digit width. A longer result, such as
                        ' 999+1 giving 1000, is kept at full length.
                        lstrNewPONum = Space(liLenPONUM - lstrNewPONum.Length) + lstrNewPONum
                        lstrNewPONum = lstrNewPONum.Replace(" ", "0")
                    End If
                    ' The braced template is carried into the next pass, so each retry increments
                    ' from the last candidate tried.
                    lstrPONumFull = lstrPONumPredecessor + "{" + lstrNewPONum + "}" + lstrPONumSuccessor
                    lResPONumFull = lstrPONumPredecessor + lstrNewPONum + lstrPONumSuccessor
                    Dim strCount As String = String.Empty
                    strCount = gf_ExecuteQueryScalar("SELECT COUNT(*) FROM PurchaseOrder WHERE PONumber='" & lResPONumFull.ToString().Replace("'", "''") & "';", Session("CnGlobal"))
                    ' An empty result or a count of 0 means the number is free.
                    If strCount <> "" AndAlso strCount <> "0" Then
                        lbFound = True
                    End If
                Else
                    lbFound = False
                End If
            End If

            If lbFound = False Then Exit Do
        Loop

        Me.ViewState("PONumFull") = lstrPONumFull
        ff_getLastPONum = lResPONumFull

    End Function

    ''' <summary>
    ''' Wraps the numeric part of a stored PO number in braces. It finds the first digit
    ''' (lintCurPos) and the first letter or symbol (lintHoldPos) as 1-based positions, with 9999
    ''' meaning none. Empty input gives {1000}, and an exception makes the function return Nothing.
    ''' </summary>
    Friend Function ff_AddCurlyBrackets(ByVal pLastPONum As String, Optional ByVal lbUpdate As Boolean = True)
        Try

            Dim lintI As Int16
            Dim llLenOccur As Int16
            Dim lintCurPos As Int16, lintHoldPos As Int16
            Dim lstrNewString As String
            Dim lstrLeft As String
            Dim lstrNoSpaces As String

            If Trim(pLastPONum) = "" Then
                ff_AddCurlyBrackets = "{1000}"
                Exit Function
            End If
            lstrNoSpaces = Trim(pLastPONum)
            lintCurPos = 9999
            lintI = 0
            ' Finds the earliest position of any digit 0 to 9.
            Do
                llLenOccur = InStr(1, lstrNoSpaces, CStr(lintI))
                If llLenOccur < lintCurPos And llLenOccur <> 0 Then
                    lintCurPos = llLenOccur
                End If
                lintI = lintI + 1
            Loop Until lintI > 9

            lintHoldPos = 9999
            lintI = 33
            ' Searches ASCII 33 to 47, the symbols before '0'. Codes 58 to 64 and 91 to 96 are not
            ' searched, so characters such as : or _ never set lintHoldPos.
            Do
                llLenOccur = InStr(1, lstrNoSpaces, Chr(lintI))
                If llLenOccur < lintHoldPos And llLenOccur <> 0 Then
                    lintHoldPos = llLenOccur
                End If
                lintI = lintI + 1
            Loop Until lintI > 47
            ' get symbols before numbers
            lintI = 65
            Do
                llLenOccur = InStr(1, lstrNoSpaces, Chr(lintI))
                If llLenOccur < lintHoldPos And llLenOccur <> 0 Then
                    lintHoldPos = llLenOccur
                End If
                lintI = lintI + 1
            Loop Until lintI > 90
            ' get alphas and symbols after numbers
            lintI = 97
            Do
                llLenOccur = InStr(1, lstrNoSpaces, Chr(lintI))
                If llLenOccur < lintHoldPos And llLenOccur <> 0 Then
                    lintHoldPos = llLenOccur
                End If
                lintI = lintI + 1
            Loop Until lintI > 126
            ' curcos may containe "}" symbol which is before any number
            ' get delimiters - point where numbers start in cur right cos - else 0

            If lintHoldPos = 9999 Then
                ' there are no delimiters, so just add them
                ' ONLY FOR GETTING A PO NUMBER
                pLastPONum = "{" + lstrNoSpaces + "}"
            Else
                Select Case lintCurPos
                    ' The value starts with a digit. For 123AB, lintHoldPos is 4, giving {123}AB.
                    Case 1
                        lstrNewString = Right(lstrNoSpaces, Len(Trim(pLastPONum)) - lintHoldPos + 1)
                        lstrLeft = Left(lstrNoSpaces, lintHoldPos - 1)
                        ' Val drops leading zeros, so 0099X becomes {99}X and loses the padding
                        ' width.
                        lstrLeft = Val(lstrLeft)
                        pLastPONum = "{" + lstrLeft + "}" + lstrNewString
                    Case Else
                        ' For ABC, a 0 is appended and lintCurPos becomes 4, which yields ABC{0}.
                        If lintCurPos = 9999 Then
                            ' no numbers found, so append a zero as the number
                            lstrNoSpaces = lstrNoSpaces + "0"
                            pLastPONum = lstrNoSpaces
                            lintCurPos = Len(lstrNoSpaces)
                        End If
                        lstrNewString = Left(lstrNoSpaces, lintCurPos - 1)
                        ' Everything from the first digit on goes through Val. PO-0042 gives
                        ' PO-{42}, and PO12X gives PO{12}, losing the X.
                        lstrLeft = Right(lstrNoSpaces, Len(Trim(pLastPONum)) - lintCurPos + 1)
                        lstrLeft = Val(lstrLeft)
                        pLastPONum = lstrNewString + "{" + lstrLeft + "}"
                End Select
            End If
            pLastPONum = Trim(pLastPONum)
            ff_AddCurlyBrackets = pLastPONum

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Left-joins each PO to the sum of Units times Rate over its detail rows as POAmount, so a PO
    ''' without details gets a null amount. The ORDER BY is built from the Session sort keys, which
    ''' the caller must set first. Rows are fetched ten per page, capped by
    ''' Session("MaximumRecords"). Errors leave the grid as it was.
    ''' </summary>
    Private Sub fpBindPreviousPOGrid(Optional ByVal PageNumber As Integer = 0)
        ' This function sets the query for the previous PO Grid
        Dim dtPreviousPO As DataTable
        Dim sQuery As String = "  SELECT * FROM (SELECT PurchaseOrder.* FROM PurchaseOrder) AS PurchaseOrder LEFT JOIN "
        sQuery += "(SELECT POID AS POIDD, SUM(Units * Rate) AS POAmount FROM PurchaseOrderDetail GROUP BY POID) AS POD ON PurchaseOrder.POID = POD.POIDD "
        sQuery += "ORDER BY " & Session("SortPO") & " " & Session("SortPOorder")
        sQuery += ";"
        Try
            dtPreviousPO = gf_GetDataTable(DirectCast(Session("cnGlobal"), OleDbConnection), sQuery, PageNumber, 10, Session("MaximumRecords"), True)
            gridPreviousPO.DataSource = dtPreviousPO
            gridPreviousPO.DataBind()
            gridPreviousPO.CurrentPageIndex = PageNumber
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Switches to the previous-PO tab: it disables workflow, save and new, and swaps the tab
    ''' images. It hides the schedule and detail grid and resets the sort to PONumber ascending. The
    ''' grid is bound before the status icons are set, because the icons are applied to the bound
    ''' rows.
    ''' </summary>
    Private Sub lnkViewPreviousPOTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkViewPreviousPOTab.Click

        cmdWorkFlow.Enabled = False
        lnkWorkFlow.Enabled = False
        cmdSave.Enabled = False
        LnkSave.Enabled = False
        cmdNew.Enabled = False
        LnkNewRecord.Enabled = False
        lblTotAmt.Style.Add("display", "none")

        PanelViewPreviousPOTab.BackImageUrl = ("../Images/skins/VbNormalHoverPrevTab.gif")

        PanelViewGeneralPOTab.BackImageUrl = ("../Images/skins/VbSelectedGenTab.gif")
        PanelViewGeneralPOTab.CssClass = "BQTabElementInsidePO"
        pnlSchedule.Style.Add("display", "none")
        GridPODetail.Visible = False

        pnlGridPreviousPOs.Style.Add("display", "block")

        Session("SortPO") = "PONumber"
        Session("SortPOorder") = "ASC"
        fpBindPreviousPOGrid(0)
        fp_BindSubmitImages()

    End Sub
    ''' <summary>
    ''' Reverses the previous-PO tab's changes but does not rebind anything; the previous-PO grid is
    ''' only hidden.
    ''' </summary>
    Private Sub lnkViewGeneralPOTab_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkViewGeneralPOTab.Click

        cmdWorkFlow.Enabled = True
        lnkWorkFlow.Enabled = True
        cmdSave.Enabled = True
        LnkSave.Enabled = True
        cmdNew.Enabled = True
        LnkNewRecord.Enabled = True
        lblTotAmt.Style.Add("display", "block")

        PanelViewGeneralPOTab.BackImageUrl = ("../Images/skins/VbNormalHoverGenTab.gif")

        PanelViewPreviousPOTab.BackImageUrl = ("../Images/skins/VbSelectedPrevTab.gif")
        PanelViewPreviousPOTab.CssClass = "BQTabElementInsidePO"


        pnlSchedule.Style.Add("display", "block")
        GridPODetail.Visible = True
        pnlGridPreviousPOs.Style.Add("display", "none")
    End Sub
    Private Sub gridPreviousPO_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles gridPreviousPO.Init
        ' Set the column references up for the decimal formatting
        gf_ApplyDecimalFormatterToGridColumn(New Object() {Me.gridPreviousPO.Columns(2)}, New Object() {"Amount"}, False)
    End Sub

    ''' <summary>
    ''' Maps each row's approval status from the hidden field to ~/images/Buttons/N.png and a
    ''' tooltip; for example, "2" gives 2.png with the tooltip Approved. A row without the hidden
    ''' field is treated as "0", and any other value hides the icon.
    ''' </summary>
    Private Sub fp_BindSubmitImages()
        Dim lintCtr As Integer
        Dim lImgSubmission As Image
        Dim lhshTooltip As Hashtable
        Dim lstrCurSubmitStatus As String

        lhshTooltip = New Hashtable
        lhshTooltip.Add("0", "Un Submitted")
        lhshTooltip.Add("1", "Submitted")
        lhshTooltip.Add("2", "Approved")
        lhshTooltip.Add("3", "Forwarded")
        lhshTooltip.Add("4", "Rejected")

        Try
            ' process for each item in datagrid
            For lintCtr = 0 To gridPreviousPO.Items.Count - 1
                If gridPreviousPO.Items.Count = lintCtr Then Exit For
                lImgSubmission = gridPreviousPO.Items(lintCtr).FindControl("imgSubmit")
                ' set the default status image
                If IsNothing(DirectCast(gridPreviousPO.Items(lintCtr).FindControl("HdnApprovalSatusValue"), HiddenField)) Then
                    lstrCurSubmitStatus = "0"
                Else
                    lstrCurSubmitStatus = CType(gridPreviousPO.Items(lintCtr).FindControl("HdnApprovalSatusValue"), HiddenField).Value
                End If
                ' Appending "" turns a Nothing value into "", which falls to Case Else.
                Select Case lstrCurSubmitStatus & ""
                    Case "1", "2", "3", "4", "0"
                        If (lImgSubmission IsNot Nothing) Then
                            lImgSubmission.ImageUrl = "~/images/Buttons/" + lstrCurSubmitStatus + ".png"
                            lImgSubmission.ToolTip = lhshTooltip(lstrCurSubmitStatus)
                        End If

                    Case Else
                        If (lImgSubmission IsNot Nothing) Then
                            CType(gridPreviousPO.Items(lintCtr).FindControl("imgSubmit"), Image).Visible = False
                        End If

                End Select

            Next lintCtr
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Rebinds the requested page and reapplies the status icons, which would otherwise be lost on
    ''' the newly bound rows.
    ''' </summary>
    Private Sub gridPreviousPO_PageIndexChanged(ByVal source As Object, ByVal e As DataGridPageChangedEventArgs) Handles gridPreviousPO.PageIndexChanged
        ' Handles the page index changed event for the previous PO grid
        gridPreviousPO.CurrentPageIndex = e.NewPageIndex
        fpBindPreviousPOGrid(e.NewPageIndex)
        fp_BindSubmitImages()
    End Sub
    Private Sub gridPreviousPO_SortCommand(ByVal source As Object, ByVal e As DataGridSortCommandEventArgs) Handles gridPreviousPO.SortCommand
        ' Handles the sort command for the previous PO grid
        Try
            ' Clicking the current sort column toggles between ASC and DESC. A new column starts
            ' at ASC, and every sort returns to page 0.
            If Session("SortPO") = e.SortExpression.ToString() Then
                If Session("SortPOorder") = "ASC" Then
                    Session("SortPOorder") = "DESC"
                Else
                    Session("SortPOorder") = "ASC"
                End If
            Else
                Session("SortPO") = e.SortExpression
                Session("SortPOorder") = "ASC"
            End If
            fpBindPreviousPOGrid(0)
            fp_BindSubmitImages()
        Catch ex As Exception
        End Try

    End Sub

End Class

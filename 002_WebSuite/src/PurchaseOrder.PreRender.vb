Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

#Region "Screen Control"
#Region "PreRender"
    ''' <summary>
    ''' Runs on every request after the postback event handlers, so it reads their results
    ''' (SelectedIndex, Checked, Enabled, Session and ViewState values) and rewrites the client-side
    ''' script attributes and button visibility to match. Several text boxes pair with a popup
    ''' image: the popup sets a hidden field to 1, and the box's onfocus posts back only when that
    ''' field is 1.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        ''''	-----POID list Control
        If Me.TxtBxAjxListPON.Visible = True Then
            ' Focus posts back only while HiddnDoPostBkPONO holds 1, so an ordinary click into the
            ' box stays on the client.
            Me.TxtBxAjxListPON.Attributes.Add("onfocus", "if(document.getElementById('HiddnDoPostBkPONO').value==1) __doPostBack('TxtBxAjxListPON','');")
            ' The list image follows the PO text box, so hiding the box also hides its picker.
            Me.ImgListPONOS.Visible = True
        Else
            Me.ImgListPONOS.Visible = False
        End If
        'Vendor ID
        Me.TxtAjxVendor.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'VendorIDsTableAjax',true)")
        ' All the type-ahead boxes share the one lstMatch list, so each box's onblur hides it
        ' under its own ID.
        Me.TxtAjxVendor.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','TxtAjxVendor')")
        Me.TxtAjxVendor.Attributes.Add("autocomplete", "off")

        ' A missing Session value compares as False here. The ship-to type-ahead list, and the
        ' database query behind it, is therefore rebuilt only while this flag is True.
        If Session("SetShipToAddrs_AjxAttribs") = True Then
            Call fp_SetAjaxAttributes()
        End If

        ' The two branches differ only in the flts value passed to frmList.aspx (True here, false
        ' below), so any change to a popup URL must be made in both.
        If Me.chkFilters.Checked = True Then
            ' Index 0 is clients, 1 client contacts, 2 projects and 3 assets, as in
            ' fp_SetAjaxAttributes. Index 3 assigns no onclick to the picker in this method and
            ' only hides both filter panels.
            Select Case Me.cmbShipTo.SelectedIndex
                Case 0
                    ' The skip flag reaches the list page as text such as "True" or "False". After
                    ' opening, the popup sets Hidden3 to 1, which arms the onfocus postback on
                    ' txtShipToAjx further down.
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=5&ReqObj=0&reqtextbxName=txtShipToAjx&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                    Me.FilterClient.Visible = True
                    Me.FilterProjAddrs.Visible = False
                Case 1
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=12&ReqObj=0&reqtextbxName=txtShipToAjx&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                    Me.FilterClient.Visible = False
                    Me.FilterProjAddrs.Visible = False
                Case 2
                    Me.FilterClient.Visible = False
                    ' Only the project type shows the project-address filter, and only the client
                    ' type shows the client filter.
                    Me.FilterProjAddrs.Visible = True
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtShipToAjx&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                Case 3
                    Me.FilterClient.Visible = False
                    Me.FilterProjAddrs.Visible = False
            End Select
            ' The item picker arms HiddencDoPostBackActivity, which the onfocus handler of
            ' txtItemIDajxForPoDet checks.
            Me.ImgListItemForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=19&ReqObj=0&reqtextbxName=txtItemIDajxForPoDet&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackActivity').value=1;")
            ' The vendor picker passes no skip flag and arms Hidden2, which the onfocus handler of
            ' TxtAjxVendor reads.
            Me.imgListVendorID.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=2&reqtextbxName=TxtAjxVendor&EmpMNGR=True&status=1&CRul=False&flts=True','List_Form','status=1,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden2').value=1")
        Else
            Select Case Me.cmbShipTo.SelectedIndex
                Case 0
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=5&ReqObj=0&reqtextbxName=txtShipToAjx&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                    Me.FilterClient.Visible = True
                    Me.FilterProjAddrs.Visible = False
                Case 1
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=12&ReqObj=0&reqtextbxName=txtShipToAjx&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                    Me.FilterClient.Visible = False
                    Me.FilterProjAddrs.Visible = False
                Case 2
                    Me.ImgListShipToAddress.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtShipToAjx&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden3').value=1;")
                    Me.FilterClient.Visible = False
                    Me.FilterProjAddrs.Visible = True
                Case 3
                    Me.FilterClient.Visible = False
                    Me.FilterProjAddrs.Visible = False
            End Select
            Me.ImgListItemForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=19&ReqObj=0&reqtextbxName=txtItemIDajxForPoDet&flts=false&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackActivity').value=1;")
            Me.imgListVendorID.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=2&reqtextbxName=TxtAjxVendor&EmpMNGR=True&status=1&CRul=False&flts=false','List_Form','status=1,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('Hidden2').value=1")
        End If
        Me.txtItemIDajxForPoDet.Attributes.Add("onfocus", "if(document.getElementById('HiddencDoPostBackActivity').value==1) __doPostBack('txtItemIDajxForPoDet','');")
        ' Posting back from the box lets the server read the value the popup wrote into it.
        ' txtShipToAjx_TextChanged then runs when that value differs from the previous one and
        ' fills the ship address and the order-line projects.
        Me.txtShipToAjx.Attributes.Add("onfocus", "if(document.getElementById('Hidden3').value==1) __doPostBack('txtShipToAjx','');")
        Me.txtProjectIDajxForPoDet.Attributes.Add("onfocus", "if(document.getElementById('HiddencDoPostBackProject').value==1) __doPostBack('txtProjectIDajxForPoDet','');")
        ' The third argument of GetItems names the list to search. In fp_SetAjaxAttributes that
        ' same name is the Session key of the DataTable, so the two must stay in step.
        Me.txtItemIDajxForPoDet.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'ActivityExpenseTableAjx',true)")
        Me.txtItemIDajxForPoDet.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtItemIDajxForPoDet')")
        Me.txtItemIDajxForPoDet.Attributes.Add("autocomplete", "off")

        '		ProjectID
        Me.txtProjectIDajxForPoDet.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cProjectTableAjaxForPoDetails',true)")
        Me.txtProjectIDajxForPoDet.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtProjectIDajxForPoDet')")
        Me.txtProjectIDajxForPoDet.Attributes.Add("autocomplete", "off")
        'POID
        Me.TxtBxAjxListPON.Attributes.Add("onkeyup", "javascript:GetItemsExistingPO(this,event,'POIDTableAjax',true)")
        Me.TxtBxAjxListPON.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','TxtBxAjxPON')")
        Me.TxtBxAjxListPON.Attributes.Add("autocomplete", "off")
        'VendorId
        Me.TxtAjxVendor.Attributes.Add("onfocus", "if( document.getElementById('Hidden2').value==1) __doPostBack('TxtAjxVendor','');")
        'Clone 
        Me.CmdClone.Attributes.Remove("onclick")
        ' Both clone attributes are cleared first, so the popup is wired only when the checks
        ' below pass.
        Me.LnkClone.Attributes.Remove("href")
        If Me.CmdClone.Enabled = True Then
            ''''''''''Clone filters
            If Not (Session("POID") Is Nothing) AndAlso Not String.IsNullOrEmpty(Session("POID").ToString()) Then
                ' While the view link reads "Create New PO", the number comes from the PO list
                ' box; otherwise it comes from TxtPONOAjx. URL-encoding makes it a valid query
                ' value, and JavaScript encoding keeps it inside the single-quoted script string,
                ' so "PO 12" becomes "PO+12".
                Dim strPONumberParam As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(CStr(IIf(Me.LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text))))
                Dim strPOIDParam As String = System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(Session("POID").ToString()))
                ' Returning false stops the button from also posting back. The link's handler
                ' below has no such return.
                Me.CmdClone.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../PurchaseOrder/POClone.aspx?PONumberToBeCloned=" & strPONumberParam & "&POID=" & strPOIDParam & "','POClone','status=0,top=300,left=250,toolbar=0,height=470,scrollbars=0,resizable=0, width=450'); Nwnd.focus();return false;")
                Me.LnkClone.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../PurchaseOrder/POClone.aspx?PONumberToBeCloned=" & strPONumberParam & "&POID=" & strPOIDParam & "','POClone','status=0,top=300,left=250,toolbar=0,height=470,scrollbars=0,resizable=0, width=450'); Nwnd.focus();")
            End If
        Else
            Me.CmdClone.Attributes.Remove("onclick")
            Me.LnkClone.Attributes.Remove("href")
        End If

        ' The inactivation prompt is wired only while the PO is marked active.
        If Me.ChkIsActive.Checked = True Then
            Call Me.fp_AttributesForInactivatingPO()
        End If

        Me.cmdDelete.Attributes.Remove("onclick")
        Me.lnkDelete.Attributes.Remove("onclick")

        ''''''''''''History filters

        If Me.LnkBttnPOhistory.Visible = True Then
            ' A missing ViewState value compares as False, so history stays blocked until the
            ' permission is stored as True.
            If Me.ViewState("giPO_AllowViewHistory") = True Then
                If Not Session("POID") Is Nothing Then
                    ' The history window always opens with show-all set to "True", which is the
                    ' text CStr(True) produces.
                    Me.LnkBttnPOhistory.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../PurchaseOrder/POTransHistory.aspx?ParamPOID=" & Session("POID").ToString() & " &ParamchkShowAll=" & CStr(True) & "','ReceiveItems','status=0,top=200,left=50,toolbar=0,width=930,height=500,scrollbars=1,resizable=0');Nwnd.focus();")
                End If
            Else
                Me.LnkBttnPOhistory.ToolTip = "Cannot view history due to Security Setting,please contact system administrator."
                Me.LnkBttnPOhistory.Attributes.Remove("onclick")

            End If
        Else
            Me.LnkBttnPOhistory.Attributes.Remove("onclick")
        End If

        ''''''''''''''Workflow filters


        If Me.ViewState("guidPOID") Is Nothing Then
            ' Storing "" keeps the ToString call below from failing on a missing entry.
            Me.ViewState("guidPOID") = ""
        End If
        If Me.ViewState("guidPOID").ToString <> "" Then
            Me.lnkWorkFlow.Attributes.Add("href", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & Me.ViewState("guidPOID").ToString & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
            Me.cmdWorkFlow.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../Workflow/frmWorkflow.aspx?pFromScreen=fromTEScreen&pTEID=" & Me.ViewState("guidPOID").ToString & "','Workflow','status=0,top=200,left=50,toolbar=0,width=955,height=740,scrollbars=1,resizable=0');Nwnd.focus();")
            ' Because the ID is cleared after use, the workflow links work only on the render
            ' right after guidPOID was set. The next render takes the Else branch and removes them
            ' unless the ID is set again. ViewState is saved after PreRender, so the cleared value
            ' persists.
            Me.ViewState("guidPOID") = ""
        Else
            Me.lnkWorkFlow.Attributes.Remove("href")
            Me.cmdWorkFlow.Attributes.Remove("onclick")
        End If


        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
        'This mimicks the commandbutton behaviour which are permission based
        '~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

        Me.cmdSave.Visible = Me.cmdSave.Enabled
        ' Each link copies its button's Enabled, so permission code need only enable or disable
        ' the buttons, and both controls appear or hide together.
        Me.LnkSave.Visible = Me.cmdSave.Enabled
        Me.cmdUpdate.Visible = Me.cmdUpdate.Enabled
        Me.lnkUpdate.Visible = Me.cmdUpdate.Enabled
        Me.cmdRI.Visible = Me.cmdRI.Enabled
        Me.LinkBtnRI.Visible = Me.cmdRI.Enabled
        Me.cmdSubmit.Visible = Me.cmdSubmit.Enabled
        Me.lnkSubmit.Visible = Me.cmdSubmit.Enabled
        Me.cmdDelete.Visible = Me.cmdDelete.Enabled
        Me.lnkDelete.Visible = Me.cmdDelete.Enabled
        Me.CmdClone.Visible = Me.CmdClone.Enabled
        Me.LnkClone.Visible = Me.CmdClone.Enabled
        Me.cmdCancel.Visible = Me.cmdCancel.Enabled
        Me.lnkCancel.Visible = Me.cmdCancel.Enabled

        ''if PODetailGrid empty then disable all command buttons except New command button

        If Not GridPODetail.Style("display").ToString.ToLower = "block" Then
            ' This check runs after the permission pass and can only hide controls. An enabled
            ' action therefore stays hidden while the detail grid is not displayed as "block".
            Me.cmdRI.Visible = False
            Me.LinkBtnRI.Visible = False
            Me.cmdSubmit.Visible = False
            Me.lnkSubmit.Visible = False
            Me.cmdCancel.Visible = False
            Me.lnkCancel.Visible = False
            Me.CmdClone.Visible = False
            Me.LnkClone.Visible = False
            Me.cmdDelete.Visible = False
            Me.lnkDelete.Visible = False
            Me.cmdPrint.Visible = False
            Me.lnkPrint.Visible = False
        Else
            ' Print appears whenever the grid is shown, whatever cmdPrint.Enabled holds.
            Me.cmdPrint.Visible = True
            Me.lnkPrint.Visible = True
        End If
        ''Reportlist also disabled
        If Me.cmdPrint.Visible = False Then
            ' The report list is hidden together with Print but is never shown again here. When
            ' Print is visible, the list keeps whatever visibility it already had.
            Me.lstReporttypes.Visible = False
        End If
    End Sub
#End Region
    ''' <summary>
    ''' Counts receipts recorded against the current PO's lines. When there is at least one, a click
    ''' on ChkIsActive calls MsgInCaseChangedToInactivePO with the custom PO label; with none, the
    ''' checkbox gets no click script. PreRender calls this only while ChkIsActive is checked.
    ''' </summary>
    Public Sub fp_AttributesForInactivatingPO()
        Dim iNoOfReceivedIDs As Integer
        Dim strSQLstring As String

        ' In "new" mode the attributes are left as they are. A missing Session value compares as
        ' empty text, so it still runs the query.
        If Session("OprsnMode") <> "new" Then
            ' The joins keep only detail lines that have a PurchaseOrderReceived row, so the count
            ' is the number of receipts for that PO number. The number comes from the same source
            ' as the clone link, and quotes are doubled, so A'1 is sent as 'A''1'.
            strSQLstring = "SELECT Count(PurchaseOrder.PONumber) FROM (PurchaseOrder  INNER JOIN PurchaseOrderDetail ON PurchaseOrder.POID =  PurchaseOrderDetail.POID) INNER JOIN PurchaseOrderReceived ON PurchaseOrderDetail.PODetailID = PurchaseOrderReceived.PODetailID WHERE PurchaseOrder.PONumber='" & Replace(IIf(Me.LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text), "'", "''") & "' ;"
            iNoOfReceivedIDs = gf_ExecuteQueryScalar(strSQLstring, Session("cnGlobal"), "Double")
            If iNoOfReceivedIDs > 0 Then
                Me.ChkIsActive.Attributes.Remove("onclick")
                Me.ChkIsActive.Attributes.Add("onclick", "javascript:MsgInCaseChangedToInactivePO('" & Session("PurchaseOrder_CustomLabel") & "')")
            Else
                ' Without receipts the click script is dropped, so switching the PO to inactive
                ' shows no message.
                Me.ChkIsActive.Attributes.Remove("onclick")
            End If
        End If
    End Sub
#End Region


End Class

' Builds per-session lookup tables for purchase-order entry: the active projects offered on PO
' detail lines and the list of existing POs, each stored in Session for other code to read. It
' also drives the ship-to type dropdown and the view link that switches between loading an earlier
' PO and starting a new one. ff_GetPreviousPONOs clears the form, picks a PO number, fills the
' order, refreshes the PO table, and then refreshes the project table for the ship-to client. The
' methods share state through Session keys and the class-level lsTemp and dt.
Partial Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

#Region "Web Form Designer Generated Code"
    'The Web Form Designer requires the following declaration.

    'Control Page Header Information

#End Region

    ''' <summary>
    ''' Builds a query whose single ID column reads "ProjectID |. ProjectName" for projects with a
    ''' null or 'Active' status, across all clients when sClientID is blank or only that client's
    ''' otherwise. It also points the list image's onclick at a popup that uses the same filter
    ''' flag.
    ''' </summary>
    Private Sub fp_FillProjectsForPoDetails(ByVal sClientID As String)
        Dim sFilters As String
        If sClientID.Trim() = String.Empty Then
            ' SQL Server concatenates with + and coalesce; other providers use & with doubled
            ' quotes, and there a null ProjectName is not coalesced.
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsTemp = "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID "
            Else
                lsTemp = "SELECT  ProjectID & "" |. "" & ProjectName  as ID "
            End If
            lsTemp = lsTemp & " FROM Project "

            ' Unless skipped, when security is on and the user is not SUPERVISOR (compared
            ' upper-cased), the join keeps only projects listed for this user as ControlType 1 in
            ' EmployeeControl. Quotes in the user ID are doubled.
            If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                lsTemp = lsTemp + " INNER JOIN (" + _
                       "SELECT ControlID FROM EmployeeControl " + _
                         "WHERE  ControlType = 1 " + _
                          "AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                lsTemp = lsTemp + " ON Project.ProjectID = EC.ControlID "
            End If

            lsTemp = lsTemp + " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "

            ' The per-user PROJ_FILTERS setting is inserted verbatim, so it must already be SQL
            ' list syntax; a trailing comma is cut so "'P1','P2'," becomes "'P1','P2'".
            sFilters = gf_GetSettings(Session("cnGlobal"), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")))
            If sFilters.EndsWith(",") Then
                sFilters = sFilters.Substring(0, sFilters.Length() - 1)
            End If
            ' An empty setting is skipped, since it would produce the invalid clause IN().
            If chkFilters.Checked And sFilters <> "" Then
                lsTemp = lsTemp & "AND ProjectID IN(" & sFilters & ") "
            End If
            lsTemp = lsTemp + " ORDER BY ProjectID;"
            ' The flts value in the popup URL mirrors the checkbox so the list page filters the
            ' same way, and the hidden field set to 1 marks that a project postback is wanted.
            If chkFilters.Checked Then


                ImgListprojectForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=True&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackProject').value=1;")

            Else


                ImgListprojectForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=False&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackProject').value=1;")

            End If

        Else
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                lsTemp = "SELECT ProjectID + ' |. ' + coalesce(ProjectName,'') as ID "
            Else
                lsTemp = "SELECT ProjectID & "" |. "" & ProjectName as ID "
            End If
            lsTemp = lsTemp & " FROM Project "
            If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper() <> "SUPERVISOR" Then
                lsTemp = lsTemp + " INNER JOIN (" + _
                       "SELECT ControlID FROM EmployeeControl " + _
                         "WHERE  ControlType = 1 " + _
                          "AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                lsTemp = lsTemp + " ON Project.ProjectID = EC.ControlID "
            End If

            ' Same query as the all-clients branch, plus a ClientID match with its quotes doubled.
            lsTemp = lsTemp + " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') and ClientID='" & Replace(sClientID, "'", "''") & "' "

            sFilters = gf_GetSettings(Session("cnGlobal"), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")))
            If sFilters.EndsWith(",") Then
                sFilters = sFilters.Substring(0, sFilters.Length() - 1)
            End If
            If chkFilters.Checked And sFilters <> "" Then
                ' Unlike the all-clients branch, no ORDER BY is appended here.
                lsTemp = lsTemp & "AND ProjectID IN(" & sFilters & "); "
            End If

            If chkFilters.Checked Then
                ' The client ID is URL-encoded for the query string and then JavaScript-escaped
                ' because it sits inside a single-quoted script string; CLPS and ClntID pass the
                ' client to the list page.
                ImgListprojectForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=True&CLPS=True&ClntID=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(sClientID)) & "&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackProject').value=1;")
            Else
                ImgListprojectForPoDet.Attributes.Add("onclick", "javascript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=1&ReqObj=1&reqtextbxName=txtProjectIDajxForPoDet&flts=False&CLPS=True&ClntID=" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.UrlEncode(sClientID)) & "&SkipEmployeeControl=" & Session("giPO_SkipEmployeeControl") & "','List_Form','status=0,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();document.getElementById('HiddencDoPostBackProject').value=1;")
            End If

        End If

        Try
            ' The table goes to Session for other code to read, and the Finally block clears the
            ' shared dt so the page field does not keep it.
            dt = gf_GetDataTable(Session("CnGlobal"), lsTemp, 1, 10, Session("MaximumRecords"), True)
            Session("cProjectTableAjaxForPoDetails") = dt

        Catch ex As Exception
            ' No list is better than the list of an earlier client.
            Session("cProjectTableAjaxForPoDetails") = Nothing
            gp_ExceptionHandler(ex, True)
        Finally
            dt = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Address fields belong to the previous ship-to type, so they are cleared and the lookup
    ''' re-enabled before the label is switched; the Session flag tells other code to reapply the
    ''' lookup attributes.
    ''' </summary>
    Protected Sub cmbShipTo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbShipTo.SelectedIndexChanged

        txtShipAddress.Text = ""
        TxtMemmo.Text = ""
        txtShipToAjx.Text = ""
        txtShipToAjx.Enabled = True
        fp_ToggleShipToLabelText()
        Session("SetShipToAddrs_AjxAttribs") = True
        FP_SET_DETAILSPANEL()
    End Sub
    ''' <summary>
    ''' Index 0 is client, 1 client contact, 2 project and 3 a typed custom address, which disables
    ''' the lookup box and hides its list image. Any other index leaves the label as it was.
    ''' </summary>
    Sub fp_ToggleShipToLabelText()
        ImgListShipToAddress.Visible = True

        If cmbShipTo.SelectedIndex = 0 Then
            lblShipTo.Text = Session("Client_CustomLabel") & ":"

        ElseIf cmbShipTo.SelectedIndex = 1 Then
            lblShipTo.Text = Session("ClientCon_CustomLabel") & ":"

        ElseIf cmbShipTo.SelectedIndex = 2 Then
            lblShipTo.Text = Session("gs_Project_CusLabels_0") & ":"

        ElseIf cmbShipTo.SelectedIndex = 3 Then
            lblShipTo.Text = "Custom Address"
            txtShipToAjx.Enabled = False
            ImgListShipToAddress.Visible = False
        End If

    End Sub
    ''' <summary>
    ''' The link text picks the mode; when loading a previous PO returns False, the page falls back
    ''' to new-PO mode.
    ''' </summary>
    Protected Sub LnkBtnView_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LnkBtnViewPO.Click
        If LnkBtnViewPO.Text = "View Previous POs" Then

            If ff_GetPreviousPONOs("", False) = False Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()

            Else
                ' A loaded PO is shown read-only: update is off, and cloning follows the add-new
                ' permission.
                fp_ToggleShipToLabelText()
                Session("OprsnMode") = ""
                cmdUpdate.Enabled = False
                lnkUpdate.Enabled = False
                CmdClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
                LnkClone.Enabled = Session("giPurchaseOrder_AllowAddNew")
                ChkIsActive.Enabled = False
                FP_SET_DETAILSPANEL()
            End If

        Else
            ' Any other link text returns to new entry, with cancel disabled since nothing is
            ' being edited.
            HideControls("Hide Grid")
            TxtPONOAjx.Enabled = True
            TxtPONOAjx.Visible = True
            TxtBxAjxListPON.Visible = False
            Session("OprsnMode") = "new"
            fp_NewMode()
            cmdCancel.Enabled = False
            lnkCancel.Enabled = False

        End If
    End Sub
    ''' <summary>
    ''' Returns False when no PO number is given and the dropdown has no selection, or when anything
    ''' throws; by then the form fields have already been cleared.
    ''' </summary>
    Public Function ff_GetPreviousPONOs(Optional ByVal oPONumber As String = "", Optional ByVal showSubmittedPO As Boolean = False) As Boolean
        Try
            ViewState("action") = ""
            Dim sPOID As String = ""
            TxtAjxVendor.Text = ""
            txtShipToAjx.Text = ""
            txtShipAddress.Text = ""
            TxtMemmo.Text = ""
            TxtPONOAjx.Text = ""
            GridPODetail.DataSource = ""
            GridPODetail.DataBind()
            fp_isAddNewMode("D")
            TxtPONOAjx.Visible = False
            TxtBxAjxListPON.Visible = True
            fp_FillPONoDD()
            ' An explicit PO number is used as is; otherwise the dropdown's POID is saved to
            ' Session and its PONumber looked up.
            If oPONumber <> "" Then
                TxtBxAjxListPON.Text = oPONumber
            Else
                If DDPONo.SelectedValue <> "" Then
                    sPOID = DDPONo.SelectedValue
                    Session("POID") = sPOID
                    Dim sSql As String

                    ' The default form uses a {guid {...}} literal, while SQL Server compares POID
                    ' with the braced string.
                    sSql = "SELECT PONumber FROM PurchaseOrder WHERE POID = {guid {" & Session("POID") & "}};"

                    If UCase(Session("gs_DataProvider")) = "SQL" Then
                        sSql = "SELECT PONumber FROM PurchaseOrder WHERE POID = '{" & Session("POID") & "}';"
                    End If
                    TxtBxAjxListPON.Text = gf_ExecuteQueryScalar(sSql, Session("cnGlobal")).ToString()
                Else
                    Return False
                End If
            End If

            ' Only the submitted-PO case passes the given number through to the fill; otherwise
            ' the fill gets an empty number.
            If showSubmittedPO = True Then
                fp_FillPurchaseOrder(oPONumber, True)
            Else
                fp_FillPurchaseOrder("", False)
            End If

            fp_FillPOAjaxDD()

            ' Projects follow the ship-to client: at index 0 the text is the client ID itself, and
            ' at index 1 it is a contact ID whose client is looked up in ClientContact. Other
            ' indexes leave the project table unchanged.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim() <> "" Then
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim())
            ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim() <> "" Then
                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & txtShipToAjx.Text.Trim().Replace("'", "''") & "'", Session("cnGlobal")))
            End If
            PanelEditPOdetail.Enabled = True
            HideControls("Hide Edit Panel")
        Catch ex As Exception
            gp_ExceptionHandler(ex, True)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Each row's ID reads "POID |. PONumber | VendorID", ordered by PONumber. Errors are
    ''' swallowed, so on failure Session keeps whatever table it held before.
    ''' </summary>
    Public Sub fp_FillPOAjaxDD()
        Try
            Dim sSql As String
            If UCase(Session("gs_DataProvider")) = "SQL" Then
                sSql = "SELECT POID, CAST(POID AS NVARCHAR(36)) + ' |. ' + PONumber + ' | ' + VendorID  as ID FROM PurchaseOrder order by PONumber "
            Else
                sSql = "SELECT POID, POID & "" |. "" & PONumber & "" | "" & VendorID  as ID FROM PurchaseOrder order by PONumber "
            End If

            Dim dt As DataTable = gf_GetDataTable(Session("CnGlobal"), sSql, 1, 50, Session("MaximumRecords"), True)
            Session("POIDTableAjax") = dt

        Catch ex As Exception
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Sets the ship-to type back to the first entry (client) without refreshing its label and
    ''' leaves the memo untouched.
    ''' </summary>
    Public Sub fp_ClearPurchaseOrder()
        TxtAjxVendor.Text = ""
        cmbShipTo.SelectedIndex = 0
        txtShipToAjx.Text = ""
        txtShipAddress.Text = ""

    End Sub
End Class

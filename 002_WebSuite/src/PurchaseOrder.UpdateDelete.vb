Imports System.data
Imports System.data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Drawing.Color
Imports System.Web.UI.WebControls.DataGrid
Imports System.Web.UI
Imports Crystaldecisions.Shared
Imports Crystaldecisions.CrystalReports.engine
Imports System.Web
Imports System.Globalization
Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    Private Sub fp_Update()
        Dim ls_SQLstring As String = String.Empty
        Try

            ' The update stops here, with an alert and before any SQL is built, when the date kept
            ' in Session("ls_PODate") is on or before the closing date.
            If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & Session("PurchaseOrder_CustomLabel") & " date cannot be older than the closing date.'); </script>")
                Exit Sub
            End If
            ' The PO number is read from TxtBxAjxListPON when LnkBtnViewPO reads "Create New PO"
            ' and from TxtPONOAjx otherwise. The POID lookup, the event log and FP_Delete make the
            ' same choice.
            If Trim(IIf(LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text)) = "" Then
                Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('PONumber cannot be left blank.'); </script>")

                ' Focus goes to whichever PO number box is showing.
                If TxtBxAjxListPON.Visible = True Then
                    TxtBxAjxListPON.Focus()
                Else
                    TxtPONOAjx.Focus()
                End If
                Exit Sub
            End If

            ' Required fields exist check
            If Me.cmbShipTo.SelectedIndex = 3 Then
                ' With ship-to type 3 the literal "Skip It" is passed in place of the ship-to box
                ' text. Type 3 also writes no ship-to ID column below.
                If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, "Skip It", Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) = False Then
                    Exit Sub
                End If

            Else

                If ff_RequiredFieldsExists(Me.TxtAjxVendor.Text, Me.txtShipToAjx.Text, Me.txtProjectIDajxForPoDet.Text, Me.txtItemIDajxForPoDet.Text) = False Then
                    Exit Sub
                End If
            End If

            ls_SQLstring = "UPDATE PurchaseOrder SET "

            ' Jet date literals are wrapped in # and other providers' in quotes. LastUpdated is
            ' the current local time converted to UTC.
            If UCase(Session("gs_DataProvider")) = "JET" Then

                ls_SQLstring = ls_SQLstring & "PODate = #" & MakeUSDATE(Me.ff_PODate) & "#, "
                ls_SQLstring = ls_SQLstring & "LastUpdated = #" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "#, "
            Else

                ls_SQLstring = ls_SQLstring & "PODate = '" & MakeUSDATE(Me.ff_PODate) & "',"
                ls_SQLstring = ls_SQLstring & "LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "',"
            End If

            ' The ship-to index decides which ID column takes txtShipToAjx: 0 ClientID, 1 CliConID
            ' (trimmed first), 2 ProjectID. Index 3 sets none of them, so the stored IDs stay as
            ' they were.
            If Me.cmbShipTo.SelectedIndex = 0 Then
                ls_SQLstring = ls_SQLstring & "ClientID = '" & gf_CleanString(Me.txtShipToAjx.Text) & "', "


            ElseIf Me.cmbShipTo.SelectedIndex = 1 Then
                ls_SQLstring = ls_SQLstring & "CliConID = '" & gf_CleanString(Me.txtShipToAjx.Text.Trim) & "', "
            ElseIf Me.cmbShipTo.SelectedIndex = 2 Then
                ls_SQLstring = ls_SQLstring & "ProjectID = '" & gf_CleanString(Me.txtShipToAjx.Text) & "', "


            ElseIf Me.cmbShipTo.SelectedIndex = 3 Then

            End If
            ' The index itself is stored as text; index 2 gives "ShipToType = '2', ".
            ls_SQLstring = ls_SQLstring & "ShipToType = '" & Me.cmbShipTo.SelectedIndex & "', "
            ls_SQLstring = ls_SQLstring & "ShipToAddress = '" & gf_CleanString(Me.txtShipAddress.Text) & "', "
            ls_SQLstring = ls_SQLstring & "POMemo = '" & gf_CleanString(Me.TxtMemmo.Text) & "', "
            ' A ticked ChkIsActive writes '0' and an unticked one '-1'. This is the last fixed
            ' assignment, so it has no trailing comma and every later clause starts with one.
            If Request.Form("HiddenInActivePO") = 1 And ChkIsActive.Checked = False Then
                ls_SQLstring = ls_SQLstring & "IsInActive = '" & IIf(ChkIsActive.Checked = True, 0, -1) & "' "
            Else
                ls_SQLstring = ls_SQLstring & "IsInActive = '" & IIf(ChkIsActive.Checked = True, 0, -1) & "' "
            End If

            ' TermID is set only when a payment term is chosen. fp_GuidLiteral re-parses the
            ' value, so text that is not a GUID throws into the handler below before anything
            ' runs. SQL quotes the braced GUID; the other providers write it bare in braces.
            If UCase(Session("gs_DataProvider")) = "SQL" And cmbPaymenterm.SelectedValue.ToString <> "" Then
                ls_SQLstring = ls_SQLstring & ", TermID = '{" & fp_GuidLiteral(cmbPaymenterm.SelectedValue.ToString) & "}'"
            ElseIf cmbPaymenterm.SelectedValue.ToString <> "" Then
                ls_SQLstring = ls_SQLstring & ", TermID = {" & fp_GuidLiteral(cmbPaymenterm.SelectedValue.ToString) & "}"
            End If

            ' Framing WHERE clause for SELECTED POID in the Update Query
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ' POID is looked up from the PO number, with single quotes doubled. Jet takes the
                ' {guid {...}} literal form and the others a quoted braced string.
                ls_SQLstring = ls_SQLstring & " WHERE POID={guid {" & gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber='" & Replace(IIf(LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text), "'", "''") & "'", Session("cnGlobal")) & "}};"

            Else
                ls_SQLstring = ls_SQLstring & " WHERE POID='{" & gf_ExecuteQueryScalar("SELECT POID FROM PurchaseOrder WHERE PONumber='" & Replace(IIf(LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text), "'", "''") & "'", Session("cnGlobal")) & "}';"
            End If
            ' The header statement runs on its own, before the detail statement is built. An
            ' exception in the detail part therefore leaves the header change in place.
            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLstring)
            ' The refreshed date is what later closing-date checks, here and in FP_Delete, compare
            ' against.
            Session("ls_PODate") = Me.ff_PODate
            ' updating the session variable after updating value
            If Session("PODETAILMODE") = "EDIT" Then
                ' In EDIT mode the grid's selected line is also rewritten. Units and Rate go
                ' through gf_ConvertNumToUSDecimal and then fp_DecimalLiteral, so they enter the
                ' SQL unquoted in invariant form; a parsed 1234.5 gives "Units = 1234.5, ".
                ls_SQLstring = "UPDATE PurchaseOrderDetail SET "
                ls_SQLstring = ls_SQLstring & "ProjectID = '" & gf_CleanString(Me.txtProjectIDajxForPoDet.Text) & "', "
                ls_SQLstring = ls_SQLstring & "ItemID = '" & gf_CleanString(Me.txtItemIDajxForPoDet.Text) & "', "
                ls_SQLstring = ls_SQLstring & "ItemType = '" & IIf(chkdServiceOrExp.Checked = True, 1, 0) & "', "
                ls_SQLstring = ls_SQLstring & "Description = '" & gf_CleanString(Me.TxtDescription.Text) & "', "

                ' The line's ClientID comes from the Project row of the line's ProjectID, not from
                ' the ship-to box.
                ls_SQLstring = ls_SQLstring & "ClientID = '" & gf_ExecuteQueryScalar("SELECT ClientID FROM Project WHERE ProjectID='" & Replace(Me.txtProjectIDajxForPoDet.Text, "'", "''") & "'", Session("cnGlobal")) & "', "

                ls_SQLstring = ls_SQLstring & "Units = " & fp_DecimalLiteral(gf_ConvertNumToUSDecimal(gf_CleanString(Me.txtUnits.Text))) & ", "

                ls_SQLstring = ls_SQLstring & "Rate = " & fp_DecimalLiteral(gf_ConvertNumToUSDecimal(gf_CleanString(Me.txtrate.Text))) & ", "

                ls_SQLstring = ls_SQLstring & "PODMemo = '" & gf_CleanString(Me.TxtLineItemMemo.Text) + "' "
                ' This only changes the displayed rate text; the SQL already holds its own copy of
                ' the rate.
                If Me.txtrate.Text <> "" Then
                    txtrate.Text = CDec(gf_ConvertUSNumToGlobalDecimal(gf_ConvertNumToUSDecimal(Me.txtrate.Text)))
                End If

                ' The memo clause ends without a comma, so LastUpdated supplies its own leading
                ' comma.
                If Session("gs_DataProvider").ToString.ToUpper = "JET" Then
                    ls_SQLstring = ls_SQLstring & ",LastUpdated =#" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "# "
                Else
                    ls_SQLstring = ls_SQLstring & ",LastUpdated = '" & MakeUSDATE(TimeZone.CurrentTimeZone.ToUniversalTime(Now), True) & "' "
                End If

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' The line key is the text of cell 1 of the selected grid item. With no
                    ' selection SelectedItem is Nothing, and the exception goes to the handler.
                    ls_SQLstring = ls_SQLstring & " WHERE PODetailID={guid {" & fp_GuidLiteral(Me.GridPODetail.SelectedItem.Cells(1).Text) & "}};"
                Else
                    ls_SQLstring = ls_SQLstring & " WHERE PODetailID='{" & fp_GuidLiteral(Me.GridPODetail.SelectedItem.Cells(1).Text) & "}';"
                End If
                ' The success alert appears only when the detail update reports affected rows. A
                ' header-only update shows none.
                If gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_SQLstring) > 0 Then
                    Alert.Show("Data updated successfully.", "alert")
                End If

                ' This refreshes the ViewState ship-to marker that postbacks use to attach the
                ' address.
                fp_GetShipToAdressTOField()

            End If

            ' A logging failure is ignored, so it neither reports an error nor stops the grid
            ' refresh after a completed update.
            Try
                WriteToEventLogFile(Session("gs_UserID").ToString, "Purchase Order", "Modify", IIf(LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text))
            Catch ex As Exception

            End Try

            ' The grid goes back to page 0 and Session("POIDGD") is cleared after every successful
            ' pass.
            fp_BindGrid(0)
            Session("POIDGD") = ""


        Catch ex As Exception
            ' Parse failures from fp_GuidLiteral or fp_DecimalLiteral end up here too, after any
            ' statements already run.
            gp_ExceptionHandler(ex, False)
        Finally
            ls_SQLstring = Nothing
        End Try

    End Sub

    Private Function fp_GuidLiteral(ByVal value As String) As String
        ' Trims the text and parses any GUID form Guid.Parse accepts (plain 32 digits, hyphenated,
        ' braced). It returns the lowercase hyphenated 8-4-4-4-12 form without braces, and callers
        ' add the braces. Other text throws FormatException.
        Return Guid.Parse(value.Trim).ToString("D")
    End Function

    Private Function fp_DecimalLiteral(ByVal value As Object) As String
        ' Goes through invariant text and allows sign, decimal point, exponent and thousands
        ' separators, returning invariant text that keeps the scale. For example, "1,234.50"
        ' becomes "1234.50"; unparseable text throws.
        Return Decimal.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture)
    End Function

    'viewstate variable we r using to attach shipto address on postback
    Private Sub fp_GetShipToAdressTOField()
        ' Any other index, such as -1 with nothing selected, clears the marker.
        Select Case cmbShipTo.SelectedIndex
            Case 0
                ViewState("ShipToAdressTO") = "CLIENT"
            Case 1
                ViewState("ShipToAdressTO") = "CLICONTACT"
            Case 2
                ViewState("ShipToAdressTO") = "PROJECT"
            Case 3
                ViewState("ShipToAdressTO") = "CUSTOM"
            Case Else
                ViewState("ShipToAdressTO") = ""
        End Select

    End Sub
    Public Sub fp_GetFirstRowOfGridPOdetail()
        ' Selecting row 0 and setting EDIT makes the next fp_Update also rewrite that line.
        Me.GridPODetail.SelectedIndex = 0
        fp_ProcessSessionVariables()
        Session("PODETAILMODE") = "EDIT"

    End Sub

    ' Delete PO record on Delete lnkBtn and ImageButton
    Protected Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmdDelete.Click
        ' Without a PO number the click does nothing. Neither branch deletes here: both select row
        ' 0, set DeleteWholePO and hand msg to fp_AttachMsgOnDelete, and they differ only in the
        ' message text.
        If IIf(Me.LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text) = "" Then
            Exit Sub
        End If

        If fp_ChkReceivedItemsForPOifany() = True Then

            msg = "The " & Session("PurchaseOrder_CustomLabel") & " you are trying to delete "
            msg += "has items received against it. Are you sure "

            msg += "you want to delete this " & Session("PurchaseOrder_CustomLabel") & " and "
            msg += "the history of items received against it?"
            ' A selected row 0 keeps SelectedIndex off -1, and the flag marks the delete as
            ' whole-PO, so FP_Delete skips its "Select a Record" alert.
            Me.GridPODetail.SelectedIndex = 0
            Me.ViewState("DeleteWholePO") = True
            fp_AttachMsgOnDelete(True)
            Exit Sub
        End If

        msg = "Are you sure to delete this " & Session("PurchaseOrder_CustomLabel") & "?"

        Me.GridPODetail.SelectedIndex = 0
        Me.ViewState("DeleteWholePO") = True
        fp_AttachMsgOnDelete(True)


    End Sub

    ' Function to check if  any items receive for the PO
    '***********************************************************************************************
    Private Function fp_ChkReceivedItemsForPOifany() As Boolean
        ' Returns True at the first grid item whose cell-1 PODetailID has received items. Any
        ' exception yields False, so the plain confirm message is shown instead.
        Try
            Dim li_ItemRecVsPO As Integer

            For Each dgr As Object In Me.GridPODetail.Items
                li_ItemRecVsPO = Me.fp_chkIfItemsReceived(dgr.Cells(1).Text.Trim)
                If li_ItemRecVsPO > 0 Then
                    Return True
                End If
            Next
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function
    ' Function to check if  any items receive for the PO''''''''ends here'''''''''''''''''

    Protected Sub lnkDelete_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkDelete.Click
        ' The link reuses the image button's handler, which reads neither argument.
        cmdDelete_Click(Nothing, Nothing)
    End Sub

    Private Sub FP_Delete()
        Dim lintcount As Integer
        Dim ls_sql As String = String.Empty
        Dim ls_POid As String = String.Empty


        ' An empty grid or a blank PO number exits without a message.
        If GridPODetail.Items.Count = 0 Or IIf(Me.LnkBtnViewPO.Text = "Create New PO", Me.TxtBxAjxListPON.Text, Me.TxtPONOAjx.Text) = "" Then
            Exit Sub
        End If
        ' With no row selected, only the whole-PO flag lets the delete go on.
        If Me.GridPODetail.SelectedIndex = -1 Then

            If Me.ViewState("DeleteWholePO") <> True Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('Select a Record to delete'); </script>")
                Exit Sub
            End If
        End If
        ' The POID found here is used for the WHERE clause, the link count, the ID history and the
        ' workflow cleanup.
        ls_POid = gf_ExecuteQueryScalar("SELECT POID from PurchaseOrder where PONumber='" & Replace(IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text), "'", "''") & "'", Session("cnGlobal"))

        ' A PO with a single line is deleted whole even when only that line was chosen.
        If GridPODetail.Items.Count = 1 Or Me.ViewState("DeleteWholePO") = True Then


            ' The closing-date and AllowDelete checks apply only to whole-PO deletes; deleting one
            ' line needs AllowUpdate instead.
            If Session("ls_PODate") <= Session("gs_ClosingDate") Then
                Page.ClientScript.RegisterStartupScript(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('" & Session("PurchaseOrder_CustomLabel") & " with date prior to closing date cannot be deleted.'); </script>")
                Exit Sub
            End If

            If Session("giPurchaseOrder_AllowDelete") = False Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(PurchaseOrder_PurchaseOrder), "Alert Message", "<script language=Javascript> alert('unable to delete " & Session("PurchaseOrder_CustomLabel") & " due to security reasons'); </script>")
                Exit Sub

            End If
            ls_sql = "Delete from PurchaseOrder "
            ' On Jet only the header DELETE is issued. Other providers first run fp_DeletePoDetail
            ' with the flag, then the header DELETE.
            If UCase(Session("gs_DataProvider")) = "JET" Then
                ls_sql = ls_sql & "WHERE POID={guid {" & ls_POid & "}};"
            Else
                ls_sql = ls_sql & "WHERE POID='{" & ls_POid & "}';"
                ' delete all the records from PO detail table
                fp_DeletePoDetail(ls_POid, Me.ViewState("DeleteWholePO"))
            End If


            gf_ExecuteQuery(HttpContext.Current.Session("cnGlobal"), ls_sql)

            ' This keeps the deleted POID, not its number.
            Me.ViewState("PONumberDeletd") = ls_POid

            ' lintcount is read after the call; above zero, a confirm about removing file links is
            ' raised with "hid_f".
            Call gf_GetLinkFilesCount(FileAttachmentEntryType.Purchase_Order, ls_POid, lintcount)
            If lintcount > 0 Then

                BQJavaScriptGlobalLib.Confirm("There are one or more files linked.\nThe links to the file(s) will be removed. ", "hid_f")
            End If


            ' All three steps share one swallowed Try, so a failure in one skips the steps after
            ' it. Entity type 15 matches the PO WorkFlow rows written by SubmitForm.
            Try
                gp_ChangeIDHistoryAddRecord(1, "PurchaseOrder", ls_POid, ls_POid, Session("gs_UserID").ToString)
                WriteToEventLogFile(Session("gs_UserID").ToString, "Purchase Order", "Delete", IIf(LnkBtnViewPO.Text = "Create New PO", TxtBxAjxListPON.Text, TxtPONOAjx.Text))
                gf_DeleteFromWorkFlow(ls_POid, True, Nothing, 15)

            Catch ex As Exception
            End Try

            ' When this returns False the page switches to new-PO entry and returns before
            ' DeleteWholePO is reset at the end.
            If ff_GetPreviousPONOs("", False) = False Then
                TxtPONOAjx.Enabled = True
                TxtPONOAjx.Visible = True
                TxtBxAjxListPON.Visible = False
                Session("OprsnMode") = "new"
                fp_NewMode()
                Exit Sub
            Else
                Me.GridPODetail.SelectedIndex = -1

            End If

            ' delete only record from PO detail if click delete button
        ElseIf Session("giPurchaseOrder_AllowUpdate") = True Then

            ' Line-only delete: fp_DeletePoDetail gets an empty POID and False, then the current
            ' grid page is rebound. Without AllowUpdate neither branch runs and nothing is deleted
            ' or reported.
            fp_DeletePoDetail("", False)

            'calling fp_bindGrid to bind the grid on the current page number
            fp_BindGrid(Me.GridPODetail.CurrentPageIndex)
            'next statement is to attach new mode if all po details has ben deleted thru looping
            fp_PODetailsNewMode()
            Me.GridPODetail.SelectedIndex = -1

        End If
        ' Clearing the flag means the next delete needs a selected row again.
        Me.ViewState("DeleteWholePO") = False
        Try
        Catch ex As Exception
        End Try

    End Sub

End Class

' Supports the ship-to section of a purchase order page: picking a client, client contact or
' project and filling in its address. fp_SetAjaxAttributes runs a list query for the type selected
' in cmbShipTo, stores the resulting DataTable in session, and wires txtShipToAjx's keyup to a
' client-side GetItems call that names that session key. When the typed ID posts back,
' txtShipToAjx_TextChanged reads the same cmbShipTo index to query that entity's address into
' txtShipAddress and to reload the projects offered for PO details. Each query is written in two
' SQL dialects, chosen by the session's gs_DataProvider value.
Imports System.Data
Imports System.Data.OleDb
Imports System.Math
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.Drawing.Color
Imports Microsoft.VisualBasic.DateAndTime

Partial Public Class PurchaseOrder_PurchaseOrder
    Inherits BasePage

    ''' <summary>
    ''' Must run while cmbShipTo holds the current ship-to type, because the index chooses both the
    ''' query and the session key that GetItems is told to read.
    ''' </summary>
    Sub fp_SetAjaxAttributes()

        Select Case cmbShipTo.SelectedIndex
            Case 0 ' CLIENTS
                ' Jet has no two-argument ISNULL, so a null company is turned into '' with IIF.
                ' For example, client C01 with no company lists as "C01 |. ".
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsTemp = "SELECT Client.ClientID + ' |. ' + IIF(ISNULL(ClientCompany),'',ClientCompany) AS ID FROM Client "
                    ' Rows are limited only when the skip flag is off, security is on and the user
                    ' is not SUPERVISOR. The join then keeps clients that own at least one project
                    ' the user controls (ControlType 1).
                    If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                        lsTemp &= "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN "
                        lsTemp &= "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                        ' Doubling single quotes keeps the user ID inside its SQL string literal.
                        lsTemp += "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                        lsTemp &= "ON Project.ProjectID = EC2.ControlID) EC "
                        lsTemp &= "ON Client.ClientID = EC.ClientID "
                    End If
                    lsTemp += " WHERE Status <> 'InActive' "
                    Dim lsFilters As String
                    ' The stored filter text is placed verbatim inside IN(...), so it must already
                    ' be a valid value list. Unlike the project filter, a trailing comma is not
                    ' trimmed here.
                    lsFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")))
                    If chkFilters.Checked = True Then
                        If lsFilters <> "" Then
                            ' Starts with AND because the status WHERE clause is always present
                            ' before it.
                            lsTemp &= "AND Client.ClientID IN(" & lsFilters & ") "
                        End If
                    End If
                    lsTemp &= " ORDER BY Client.ClientID;"
                Else
                    lsTemp = "SELECT Client.ClientID + ' |. ' + ISNULL(ClientCompany,'') AS ID FROM Client "
                    If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                        lsTemp &= "INNER JOIN (SELECT DISTINCT Project.CLIENTID FROM Project INNER JOIN "
                        lsTemp &= "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 AND "
                        lsTemp += "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                        lsTemp &= "ON Project.ProjectID = EC2.ControlID) EC "
                        lsTemp &= "ON Client.ClientID = EC.ClientID "
                    End If
                    lsTemp += " WHERE Status <> 'InActive' "
                    Dim lsFilters As String
                    lsFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")))
                    If chkFilters.Checked = True Then
                        If lsFilters <> "" Then
                            lsTemp &= "AND Client.ClientID IN(" & lsFilters & ") "
                        End If
                    End If
                    lsTemp &= " ORDER BY Client.ClientID;"
                End If
                ' The session key written here must match the name passed to GetItems below.
                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsTemp, 1, 10, CInt(Session("MaximumRecords")), True)
                Session("cClientTableAjax") = dt

                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cClientTableAjax',true)")

            Case 1 ' CLIENT CONTACT
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsTemp = "SELECT  CliConID + ' |. ' + IIF(ISNULL(CliConCompany),'',CliConCompany) AS ID"
                    lsTemp &= " FROM ClientContact "
                Else
                    ' Client contacts get no status test and no ORDER BY, unlike clients and
                    ' projects.
                    lsTemp = "SELECT  CliConID + ' |. ' + ISNULL(CliConCompany,'') as ID "
                    lsTemp &= " FROM ClientContact "
                End If
                If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsTemp &= "INNER JOIN (SELECT DISTINCT CLIENTID FROM Project INNER JOIN "
                    lsTemp += "(SELECT ControlID FROM EmployeeControl WHERE ControlType =1 and " & _
                     "EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC2 "
                    lsTemp &= "ON Project.ProjectID = EC2.ControlID) EC "
                    lsTemp &= "ON ClientContact.ClientID = EC.ClientID "
                End If
                Dim lsFilters As String
                lsFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "CLIENT_FILTERS", "", True, UCase(Session("gs_UserID")))
                If chkFilters.Checked = True Then
                    If lsFilters <> "" Then
                        ' Uses WHERE rather than AND because no WHERE precedes it in this branch.
                        ' The closing semicolon is added only when a filter applies.
                        lsTemp &= " WHERE ClientContact.ClientID IN(" & lsFilters & ");"
                    End If
                End If
                dt = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), lsTemp, 1, 10, CInt(Session("MaximumRecords")), True)
                Session("POcClientContactTableAjax") = dt
                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'POcClientContactTableAjax',true)")

            Case 2 ' PROJECTS
                ' This test is for "SQL", while the other cases test for "JET". Any provider other
                ' than SQL therefore gets the Access-style & concatenation.
                If UCase(Session("gs_DataProvider")) = "SQL" Then
                    lsTemp = "SELECT   ProjectID + ' |. ' + coalesce(ProjectName,'')  as ID "
                Else
                    ' The doubled quotes in the VB literal put a double-quoted " |. " into the SQL
                    ' text.
                    lsTemp = "SELECT  ProjectID & "" |. "" & ProjectName  as ID "
                End If
                lsTemp &= " FROM Project "
                If Session("giPO_SkipEmployeeControl") = False And Session("gb_SecurityOn") = True And Session("gs_UserID").ToUpper <> "SUPERVISOR" Then
                    lsTemp += " INNER JOIN (SELECT ControlID FROM EmployeeControl WHERE  ControlType = 1 AND EmployeeControl.EmployeeID = '" & Replace(CStr(Session("gs_UserID")), "'", "''") & "') EC "
                    lsTemp &= " ON Project.ProjectID = EC.ControlID "
                End If
                ' A project with a null status counts as active.
                lsTemp &= " WHERE (ProjectStatus IS NULL OR ProjectStatus='Active') "

                Dim lsFilters As String
                lsFilters = gf_GetSettings(CType(Session("cnGlobal"), OleDbConnection), "PROJ_FILTERS", "", True, UCase(Session("gs_UserID")))
                ' Removes one trailing comma, so "'P1','P2'," becomes "'P1','P2'" before it goes
                ' into IN(...).
                If lsFilters.EndsWith(",") Then lsFilters = lsFilters.Substring(0, lsFilters.Length - 1)

                If chkFilters.Checked = True Then
                    If lsFilters <> "" Then
                        lsTemp &= "AND ProjectID IN(" & lsFilters & ") "
                    End If
                End If
                lsTemp &= " ORDER BY ProjectID;"

                ' Session keys are case-insensitive, so "CnGlobal" reads the same connection as
                ' "cnGlobal".
                dt = gf_GetDataTable(CType(Session("CnGlobal"), OleDbConnection), lsTemp, 1, 10, CInt(Session("MaximumRecords")), True)
                Session("cProjectTableAjax") = dt
                txtShipToAjx.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'cProjectTableAjax',true)")

            ' Assets build no list and add no keyup attribute in this call. The blur and
            ' autocomplete attributes below still apply.
            Case 3 ' ASSETS Ajax Not implemented for assets 

        End Select

        ' Hides the lstMatch suggestion list when focus leaves the text box.
        txtShipToAjx.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtShipToAjx')")

        ' Stops the browser's own autocomplete suggestions from competing with the lstMatch list.
        txtShipToAjx.Attributes.Add("autocomplete", "off")

    End Sub

    ''' <summary>
    ''' The text is compared directly with ClientID, CliConID or ProjectID. A lookup therefore
    ''' matches only when the box holds the bare ID, not the "ID |. name" list text.
    ''' </summary>
    Protected Sub txtShipToAjx_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtShipToAjx.TextChanged
        Dim lsTmp As String = ""
        Try

            ' Empty text skips every address lookup and leaves txtShipAddress as it was.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim <> "" Then

                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' Each part that is present is followed by a space, except zip. For example,
                    ' street "1 Main", null street2, city "Town", state "ST" and zip "12345" give
                    ' "1 Main Town ST 12345".
                    lsTmp = "Select IIF(ISNULL(Client.ClientStreet),'',Client.ClientStreet & ' ') & IIF(ISNULL(Client.ClientStreet2),'',Client.ClientStreet2 & ' ') & IIF(ISNULL(Client.ClientCity),'',Client.ClientCity & ' ')  &  IIF(ISNULL(Client.ClientState),'',Client.ClientState & ' ') &  IIF(ISNULL(Client.ClientZip),'',Client.ClientZip)"
                    lsTmp &= " FROM Client WHERE Client.ClientID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                Else

                    ' Unlike the Jet version, zip also gets a trailing space here, so the same row
                    ' gives "1 Main Town ST 12345 ".
                    lsTmp = "SELECT CASE WHEN Client.ClientStreet IS NULL THEN '' ELSE Client.ClientStreet + ' ' END  "
                    lsTmp &= "+ CASE WHEN Client.ClientStreet2 IS NULL THEN '' ELSE Client.ClientStreet2 + ' ' END  "
                    lsTmp &= "+ CASE WHEN Client.ClientCity IS NULL THEN '' ELSE Client.ClientCity + ' ' END  "
                    lsTmp &= "+ CASE WHEN Client.ClientState IS NULL THEN '' ELSE Client.ClientState + ' ' END  "
                    lsTmp &= "+ CASE WHEN Client.ClientZip IS NULL THEN '' ELSE Client.ClientZip + ' ' END  "
                    lsTmp &= " FROM Client WHERE Client.ClientID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                End If
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsTmp, Session("cnGlobal"))

            End If
            If cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    ' For a contact, the company name comes before the street parts of the
                    ' address.
                    lsTmp = "Select IIF(ISNULL(ClientContact.CliConCompany),'',ClientContact.CliConCompany & ' ') & IIF(ISNULL(ClientContact.CliConStreet),'',ClientContact.CliConStreet & ' ') & IIF(ISNULL(ClientContact.CliConStreet2),'',ClientContact.CliConStreet2 & ' ') & IIF(ISNULL(ClientContact.CliConCity),'',ClientContact.CliConCity & ' ')  &  IIF(ISNULL(ClientContact.CliConState),'',ClientContact.CliConState & ' ') &  IIF(ISNULL(ClientContact.CliConZip),'',ClientContact.CliConZip)"
                    lsTmp &= " FROM ClientContact WHERE ClientContact.CliConID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                Else

                    lsTmp = "SELECT CASE WHEN ClientContact.CliConCompany IS NULL THEN '' ELSE ClientContact.CliConCompany + ' ' END  "
                    lsTmp &= "+ CASE WHEN ClientContact.CliConStreet IS NULL THEN '' ELSE ClientContact.CliConStreet + ' ' END  "
                    lsTmp &= "+ CASE WHEN ClientContact.CliConStreet2 IS NULL THEN '' ELSE ClientContact.CliConStreet2 + ' ' END  "
                    lsTmp &= "+ CASE WHEN ClientContact.CliConCity IS NULL THEN '' ELSE ClientContact.CliConCity + ' ' END  "
                    lsTmp &= "+ CASE WHEN ClientContact.CliConState IS NULL THEN '' ELSE ClientContact.CliConState + ' ' END  "
                    lsTmp &= "+ CASE WHEN ClientContact.CliConZip IS NULL THEN '' ELSE ClientContact.CliConZip + ' ' END  "
                    lsTmp &= " FROM ClientContact WHERE ClientContact.CliConID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                End If
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsTmp, Session("cnGlobal"))

            End If
            If cmbShipTo.SelectedIndex = 2 And txtShipToAjx.Text.Trim <> "" Then
                If UCase(Session("gs_DataProvider")) = "JET" Then
                    lsTmp = "Select IIF(ISNULL(Project.ProjectStreet),'',Project.ProjectStreet & ' ') & IIF(ISNULL(Project.ProjectStreet2),'',Project.ProjectStreet2 & ' ') & IIF(ISNULL(Project.ProjectCity),'',Project.ProjectCity & ' ')  &  IIF(ISNULL(Project.ProjectState),'',Project.ProjectState & ' ') &  IIF(ISNULL(Project.ProjectZip),'',Project.ProjectZip)"
                    lsTmp &= " FROM Project WHERE Project.ProjectID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                Else

                    lsTmp = "SELECT CASE WHEN Project.ProjectStreet IS NULL THEN '' ELSE Project.ProjectStreet + ' ' END  "
                    lsTmp &= "+ CASE WHEN Project.ProjectStreet2 IS NULL THEN '' ELSE Project.ProjectStreet2 + ' ' END  "
                    lsTmp &= "+ CASE WHEN Project.ProjectCity IS NULL THEN '' ELSE Project.ProjectCity + ' ' END  "
                    lsTmp &= "+ CASE WHEN Project.ProjectState IS NULL THEN '' ELSE Project.ProjectState + ' ' END  "
                    lsTmp &= "+ CASE WHEN Project.ProjectZip IS NULL THEN '' ELSE Project.ProjectZip + ' ' END  "
                    lsTmp &= " FROM Project WHERE Project.ProjectID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "';"
                End If
                txtShipAddress.Text = gf_ExecuteQueryScalar(lsTmp, Session("cnGlobal"))

            End If
            ' Sets which client's projects feed the PO detail project list. For a client, the
            ' typed text is the client ID itself.
            If cmbShipTo.SelectedIndex = 0 And txtShipToAjx.Text.Trim <> "" Then


                txtProjectIDajxForPoDet.Text = ""
                fp_FillProjectsForPoDetails(txtShipToAjx.Text.Trim)

            ElseIf cmbShipTo.SelectedIndex = 1 And txtShipToAjx.Text.Trim <> "" Then


                ' Clears the detail project ID because the client it belonged to may have changed.
                txtProjectIDajxForPoDet.Text = ""

                ' A contact has no project list of its own, so its ClientID is looked up first and
                ' passed on.
                fp_FillProjectsForPoDetails(gf_ExecuteQueryScalar("select clientid from ClientContact where CliConID='" & Replace(txtShipToAjx.Text.Trim, "'", "''") & "'", Session("cnGlobal")))
            Else

                ' Projects, assets and empty text all pass a single space. txtProjectIDajxForPoDet
                ' is not cleared on this path.
                fp_FillProjectsForPoDetails(" ")
            End If
            ' Leaves the Try block, so the panel refresh and focus change below run on success and
            ' also after a handled exception.
            Exit Try
        Catch ex As Exception
            ' Reports any failure from the lookups or the project reload.
            gp_ExceptionHandler(ex, True)
        End Try


        ' Runs after the address and project list are set, whichever branch was taken.
        FP_SET_DETAILSPANEL()
        ' Moves focus on to the payment term field after the postback.
        cmbPaymenterm.Focus()

    End Sub

End Class

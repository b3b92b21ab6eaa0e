Imports System.Data
Imports System.Data.OleDb
Imports System.Drawing.Image
Imports System.Web
'***********************************************************************************************************'
'The CopyTo class is used to copy a security settings from a user to another                                '
'***********************************************************************************************************'
Partial Class CopyTo
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Any request whose stored Session("ID") no longer matches the current session ID gets the
    ''' expiry message, and Response.End stops the request, so nothing below runs, not even postback
    ''' save handlers.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Session("ID") <> Session.SessionID Then
            MaintainScrollPositionOnPostBack = False
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If

        ' This runs on every load, postbacks included, so Session("EmpCloneData") is rebuilt each
        ' time; the onkeyup handlers below pass that same key name to GetItems for the type-ahead
        ' lists.
        fp_PopulateCopyTo()

        'To close the window when the user clicks cancel
        cmbCancel.Attributes.Add("onclick", "javascript:window.close()")
        lnkCancel.Attributes.Add("onclick", "javascript:window.close()")
        imgList1.Attributes.Add("onmouseover", "javascript:btn_onmouseover(this,'../images/Buttons/ListGlow.gif')")
        imgList1.Attributes.Add("onmouseout", "javascript:btn_onmouseout(this,'../images/Buttons/List.gif')")
        ' Both list buttons open the same popup window, differing only in reqtextbxName, which
        ' names the text box (txtCopyFrom or txtCopyTo) the chosen employee belongs to.
        imgList1.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=2&ReqObj=1&reqtextbxName=txtCopyFrom&EmpMNGR=True&status=1&CRul=False&flts=True','List_Form','status=1,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();")
        imgLst2.Attributes.Add("onclick", "JavaScript:var Nwnd= window.open('../TimeExpense/frmList.aspx?txtBx=2&ReqObj=1&reqtextbxName=txtCopyTo&EmpMNGR=True&status=1&CRul=False&flts=True','List_Form','status=1,top=20,left=70,toolbar=0,width=530,height=620,scrollbars=1,resizable=0');Nwnd.focus();")
        txtCopyFrom.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmpCloneData',true)")
        ' Browser autocomplete is turned off so its own suggestions do not compete with the
        ' lstMatch type-ahead list that hideListbox closes on blur.
        txtCopyFrom.Attributes.Add("autocomplete", "off")
        txtCopyFrom.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCopyFrom')")
        txtCopyTo.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmpCloneData',true)")
        txtCopyTo.Attributes.Add("autocomplete", "off")
        txtCopyTo.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCopyTo')")

    End Sub

    ''' <summary>
    ''' The image button and the link button both lead to fp_CreateClone, so every save rule lives
    ''' in that one method.
    ''' </summary>
    Private Sub cmbSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles cmbSave.Click
        fp_CreateClone()
    End Sub

    Private Sub lnkSave_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        fp_CreateClone()
    End Sub
    '''<summary>
    ''' create cloned data
    ''' </summary>

    Private Sub fp_CreateClone()
        Dim ls_Settings As String = String.Empty
        Dim lstr_Diff As String = String.Empty
        Dim ldr_Reader As IDataReader = Nothing
        Dim oleBuilder As OleDbCommandBuilder
        Dim ls_Sql As String = ""
        Dim ls_NSS As String = String.Empty

        ' The trimmed IDs are compared case-sensitively, so "e01" and "E01" pass this check even
        ' if they name the same employee.
        If txtCopyFrom.Text.Trim = txtCopyTo.Text.Trim Then
            Page.ClientScript.RegisterClientScriptBlock(GetType(CopyTo), "Alert Message", "<script language=Javascript> alert('Security cannot be copied to itself.') </script>") 'clear text box 
            txtCopyTo.Text = ""
            Exit Sub
        End If

        Dim odaSecurity As OleDbDataAdapter = Nothing
        Try
            ' In HOST mode, when the session user is the owner ("-1"), the target may not be that
            ' user's own ID; ToUpper on both sides makes this comparison case-insensitive.
            If (System.Web.HttpContext.Current.Session("Mode") = "HOST") AndAlso (System.Web.HttpContext.Current.Session("IsOwner") = "-1") Then  'Checking if user is Client Admin
                If txtCopyTo.Text.Trim.ToUpper = Session("gs_UserID").ToString.ToUpper Then
                    Page.ClientScript.RegisterClientScriptBlock(GetType(CopyTo), "Alert Message", "<script language=Javascript> alert('Owner account security cannot be overwritten. Please provide valid Employee ID.') </script>")
                    Exit Sub
                End If
            End If
            ' The target ID is later placed inside quoted DataTable filter text and SQL text, so
            ' an apostrophe, a period or a blank value is refused before anything is read or
            ' written.
            If InStr(txtCopyTo.Text, "'") > 0 Or InStr(txtCopyTo.Text, ".") > 0 Or txtCopyTo.Text.Trim = "" Then
                Page.ClientScript.RegisterClientScriptBlock(GetType(CopyTo), "Alert Message", "<script language=Javascript> alert('Please provide valid Employee ID.') </script>")
                Exit Sub
            End If
            ' The whole SecurityTable is loaded so that target rows can be edited or added in
            ' memory and written back in one Update call.
            ls_Sql = "SELECT SecurityTable.* FROM SecurityTable"
            odaSecurity = New OleDbDataAdapter(ls_Sql, CType(Session("CnGlobal"), OleDbConnection))
            Dim dtSecurity As New DataTable
            ' The command builder derives INSERT and UPDATE commands from this SELECT; the library
            ' needs a primary key or unique column in the result to build the UPDATE.
            oleBuilder = New OleDbCommandBuilder(odaSecurity)
            odaSecurity.Fill(dtSecurity)

            Dim ls_CopyFrom As String = txtCopyFrom.Text
            '-----------------------------------------------------------------------------
            ' select the Used Employee for Cartade cloning from the table.
            '-----------------------------------------------------------------------------
            ls_Sql = "SELECT SecurityTable.* FROM SecurityTable " & _
                     "WHERE EmployeeID='" & ls_CopyFrom.Replace("'", "''") & "';"
            ' The reader yields one row per module of the source employee; target rows for modules
            ' the source lacks are left untouched.
            ldr_Reader = gf_ExecuteReader(ls_Sql, CType(Session("cnGlobal"), OleDbConnection))

            While ldr_Reader.Read
                Dim RowsSelected() As DataRow
                RowsSelected = dtSecurity.Select("ModuleID=" & ldr_Reader.Item("ModuleId") & " and EmployeeID='" & txtCopyTo.Text.Trim & "'")
                If Not RowsSelected Is Nothing AndAlso RowsSelected.Length > 0 Then
                    ' Module 0 is merged, not replaced: the target keeps its text before the first
                    ' "|", and the source supplies everything from that "|" on. Target "A1|x|y"
                    ' with source "B2|p|q" gives "A1" + "|p|q" = "A1|p|q". A value with no "|"
                    ' gives IndexOf -1, so Substring or Remove throws and control reaches the
                    ' Catch.
                    If RowsSelected(0)("ModuleID") = 0 Then
                        If RowsSelected(0)("Settings") <> "" Then
                            ls_Settings = RowsSelected(0)("Settings").Substring(0, RowsSelected(0)("Settings").IndexOf("|"))
                        End If
                        If ldr_Reader.Item("Settings") <> "" Then
                            lstr_Diff = ldr_Reader.Item("Settings")
                            lstr_Diff = lstr_Diff.Remove(0, lstr_Diff.IndexOf("|"))
                        End If
                        RowsSelected(0)("Settings") = ls_Settings & lstr_Diff
                    Else
                        ' For every other module, the target's settings become an exact copy of
                        ' the source's.
                        RowsSelected(0)("Settings") = ldr_Reader.Item("Settings")
                    End If
                Else
                    ' The new row is filled by column position (0 ModuleID, 1 EmployeeID, 2
                    ' Settings), so it depends on SecurityTable's column order.
                    Dim dr As DataRow = dtSecurity.NewRow

                    dr(0) = ldr_Reader.Item("ModuleID")
                    dr(1) = txtCopyTo.Text.Trim
                    dr(2) = ldr_Reader.Item("Settings")

                    dtSecurity.Rows.Add(dr)

                End If

            End While
            ' The reader is closed before the adapter writes back. Update sends an INSERT for each
            ' added row and an UPDATE for each changed row.
            gp_CloseReader(ldr_Reader)
            odaSecurity.Update(dtSecurity)

            '-----------------------------------------------------------------------------
            ' Copy Field 2 ( NSS ) in Employee table too
            '-----------------------------------------------------------------------------

            Dim lst_sql As String = "SELECT EmpNSS FROM Employee WHERE EmployeeID='" & txtCopyFrom.Text.ToUpper.Replace("'", "''") & "';"
            ' The source's EmpNSS has its apostrophes doubled before it is placed inside the
            ' UPDATE text, so a value like O'Neil stays one string literal.
            ls_NSS = gf_ExecuteQueryScalar(lst_sql, CType(Session("cnGlobal"), OleDbConnection)).Replace("'", "''")
            lst_sql = "UPDATE Employee SET EmpNSS= '" & ls_NSS & "' WHERE EmployeeID='" & txtCopyTo.Text.ToUpper & "';"
            gf_ExecuteQuery(CType(HttpContext.Current.Session("cnGlobal"), OleDbConnection), lst_sql)

            ' Leaving here still runs the Finally block, so the adapter is disposed and the reader
            ' closed on success as well.
            Exit Sub
        Catch ex As Exception
            gp_ExceptionHandler(ex, False)
        Finally
            ' The adapter stays Nothing if an exception occurs before it is created, hence the
            ' check.
            If odaSecurity IsNot Nothing Then
                odaSecurity.Dispose()
            End If
            gp_CloseReader(ldr_Reader)
        End Try
    End Sub
    ''' <summary>
    ''' These attributes are applied again just before rendering, after any postback event handler
    ''' has run; only imgList1 and txtCopyFrom are covered here.
    ''' </summary>
    Protected Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender
        imgList1.Attributes.Add("onmouseover", "javascript:btn_onmouseover(this,'../images/Buttons/ListGlow.gif')")
        imgList1.Attributes.Add("onmouseout", "javascript:btn_onmouseout(this,'../images/Buttons/List.gif')")
        txtCopyFrom.Attributes.Add("onkeyup", "javascript:GetItems(this,event,'EmpCloneData',true)")
        txtCopyFrom.Attributes.Add("autocomplete", "off")
        txtCopyFrom.Attributes.Add("onblur", "javascript:hideListbox('lstMatch','txtCopyFrom')")
    End Sub
    Protected Sub lnkSave_Click1(ByVal sender As Object, ByVal e As System.EventArgs) Handles lnkSave.Click
        fp_CreateClone()
    End Sub

    '*************************************************************************
    ' purpose   : Populate data table of employees for the lookup text boxes
    '*************************************************************************
    Private Sub fp_PopulateCopyTo()
        Dim ls_Sql As String

        ' On the SQL provider, coalesce turns a NULL name into "", because + with NULL would make
        ' the whole label NULL. The other branch uses &, which treats NULL as an empty string.
        ' Either way, a label looks like "E01 |. Smith |. Ann".
        If UCase(Session("gs_DataProvider")) = "SQL" Then
            ls_Sql = "SELECT EmployeeID, EmployeeID + ' |. ' + coalesce(EmpLName,'')  + ' |. ' + coalesce(EmpFName,'') as ID "

        Else
            ls_Sql = "SELECT EmployeeID, EmployeeID & ' |. ' & EmpLName  & ' |. ' & EmpFName as ID "
        End If

        ' Employees whose IsSub is -1 are left out of the lookup list.
        ls_Sql += " FROM Employee WHERE IsSub <>-1  "

        ' The table is kept in Session under the key the client-side GetItems calls name, and
        ' Session("MaximumRecords") is passed as a whole number.
        Session("EmpCloneData") = gf_GetDataTable(CType(Session("cnGlobal"), OleDbConnection), ls_Sql, 0, 10, CInt(Session("MaximumRecords")), True)
    End Sub

End Class

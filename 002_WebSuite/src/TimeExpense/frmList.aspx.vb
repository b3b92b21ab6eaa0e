Imports System.Data
Imports System.Web
Imports System.Web.UI.WebControls

' The list picker (TimeExpense/frmList.aspx), opened by the list icons beside the ID boxes. It shows the rows of the
' opener's own list for the box, as the opener keeps it in Session for its type-ahead (its filters and employee
' control already applied); a click puts the row's ID into the opener's box named by reqtextbxName and posts the
' opener back for that box.
Partial Public Class frmList
    Inherits BasePage

    Protected WithEvents lblMessage As Label
    Protected WithEvents tblList As Table

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()

        Dim ls_Kind As String = ff_Query("txtBx") & "/" & ff_Query("ReqObj")
        Dim ls_Box As String = ff_Query("reqtextbxName")
        Dim ls_Key As String = ff_SessionKey(ls_Kind, ls_Box)
        If ls_Key = "" Then
            lblMessage.Text = "This list is not available."
            Exit Sub
        End If

        Dim ldt_List As DataTable = TryCast(Session(ls_Key), DataTable)
        If ldt_List Is Nothing Then Exit Sub
        For Each ldr_Row As DataRow In ldt_List.Rows
            If IsDBNull(ldr_Row("ID")) Then Continue For
            Dim ls_Fields() As String = Split(CStr(ldr_Row("ID")), " |. ")
            ' PO numbers: "POID |. PONumber | VendorID"; the number is what the box takes.
            If ls_Kind = "20/0" Then ls_Fields = Split(ls_Fields(1), " | ")
            Dim ls_ItemKind As String = If(ls_Kind = "19/0" AndAlso ls_Fields.Length > 2, ls_Fields(2), "")
            Dim lo_Row As New TableRow
            Dim lo_Link As New HyperLink
            lo_Link.Text = HttpUtility.HtmlEncode(ls_Fields(0))
            lo_Link.NavigateUrl = "#"
            lo_Link.Attributes.Add("onclick", "return fp_Pick('" & HttpUtility.JavaScriptStringEncode(ls_Box) & "','" & _
                HttpUtility.JavaScriptStringEncode(ls_Fields(0)) & "','" & HttpUtility.JavaScriptStringEncode(ls_ItemKind) & "'," & _
                If(ls_Kind = "2/1", "false", "true") & ");")
            Dim lo_Cell As New TableCell
            lo_Cell.Controls.Add(lo_Link)
            lo_Row.Cells.Add(lo_Cell)
            For li_Field As Integer = 1 To ls_Fields.Length - 1
                lo_Cell = New TableCell
                lo_Cell.Text = HttpUtility.HtmlEncode(ls_Fields(li_Field))
                lo_Row.Cells.Add(lo_Cell)
            Next
            tblList.Rows.Add(lo_Row)
        Next
    End Sub

    ' A query-string value, trimmed (some callers leave a space before the next "&").
    Private Function ff_Query(ByVal ps_Name As String) As String
        Return (Request.QueryString(ps_Name) & "").Trim
    End Function

    ' The Session list of the opener for a list kind (txtBx/ReqObj): projects are the ship-to list for the ship-to
    ' box and the line list (only the ship-to client's projects once a client is chosen) for the line's box.
    ' "" for a kind no opener asks for.
    Private Function ff_SessionKey(ByVal ps_Kind As String, ByVal ps_Box As String) As String
        Select Case ps_Kind
            Case "5/0" : Return "cClientTableAjax"
            Case "12/0" : Return "POcClientContactTableAjax"
            Case "1/1" : Return If(ps_Box = "txtShipToAjx", "cProjectTableAjax", "cProjectTableAjaxForPoDetails")
            Case "1/2" : Return "VendorIDsTableAjax"
            Case "19/0" : Return "ActivityExpenseTableAjx"
            Case "20/0" : Return "POIDTableAjax"
            Case "2/1" : Return "EmpCloneData"
        End Select
        Return ""
    End Function

End Class

Imports System.Data
Imports System.Web
Imports System.Web.SessionState

''' <summary>
''' Serves the type-ahead lists of the pages (Scripts/WebSuite.js, GetItems and GetItemsExistingPO): the rows of the
''' lookup table a page keeps in Session(key) (column ID, fields joined by " |. ") whose field number "field"
''' begins with (start=1) or contains (start=0) the typed text, one row a line, at most 20.
''' </summary>
Public Class GetItems
    Implements IHttpHandler, IReadOnlySessionState

    Private Const fi_MaxRows As Integer = 20

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return True
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim ldt_Table As DataTable = TryCast(context.Session(context.Request("key") & ""), DataTable)
        Dim ls_Text As String = (context.Request("text") & "").Trim()
        Dim lb_Start As Boolean = context.Request("start") <> "0"
        Dim li_Field As Integer = Val(context.Request("field") & "")
        Dim li_Count As Integer = 0
        Dim ls_Fields() As String
        Dim ls_Value As String

        context.Response.ContentType = "text/plain"
        context.Response.Cache.SetCacheability(HttpCacheability.NoCache)
        If ldt_Table Is Nothing OrElse Not ldt_Table.Columns.Contains("ID") Then Exit Sub

        For Each ldr_Row As DataRow In ldt_Table.Rows
            If IsDBNull(ldr_Row("ID")) Then Continue For
            ls_Fields = Split(CStr(ldr_Row("ID")), " |. ")
            If li_Field >= ls_Fields.Length Then Continue For
            ls_Value = ls_Fields(li_Field).Trim()
            If ls_Text = "" OrElse _
               (lb_Start AndAlso ls_Value.StartsWith(ls_Text, StringComparison.OrdinalIgnoreCase)) OrElse _
               (Not lb_Start AndAlso ls_Value.IndexOf(ls_Text, StringComparison.OrdinalIgnoreCase) >= 0) Then
                context.Response.Write(CStr(ldr_Row("ID")).Replace(vbCr, " ").Replace(vbLf, " ") & vbLf)
                li_Count += 1
                If li_Count >= fi_MaxRows Then Exit For
            End If
        Next
    End Sub

End Class

Imports System.Data
Imports System.IO
Imports System.Web.UI.WebControls

' Stand-in for the report viewer (ReportCenter/Report_View.aspx): the report renderer is not rebuilt here. It
' shows what mdlReports.gp_PrintReportNET handed it through the session: the report's name, its record selection
' formula, its formula and its parameters with their values. Compiled into WebSuite.
Partial Public Class Report_View
    Inherits BasePage

    Protected WithEvents lblReport As Label
    Protected WithEvents lblSelFormula As Label
    Protected WithEvents lblFormula As Label
    Protected WithEvents gridParameters As DataGrid

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        gp_EndIfSessionExpired()
        If Session("Report_Path") Is Nothing Then
            lblReport.Text = "No report was chosen."
            Exit Sub
        End If
        lblReport.Text = Server.HtmlEncode(Path.GetFileNameWithoutExtension(CStr(Session("Report_Path")).Replace("\"c, "/"c)))
        lblSelFormula.Text = Server.HtmlEncode(CStr(Session("Report_SelFormula")))
        lblFormula.Text = Server.HtmlEncode(CStr(Session("Report_Formula")))
        Dim la_Names() As String = CType(Session("Report_ParamNames"), String())
        Dim la_Values() As String = CType(Session("Report_ParamValues"), String())
        Dim ldt As New DataTable
        ldt.Columns.Add("Parameter")
        ldt.Columns.Add("Value")
        For li As Integer = 0 To If(la_Names Is Nothing, 0, la_Names.Length) - 1
            If la_Names(li) <> "" Then ldt.Rows.Add(la_Names(li), la_Values(li))
        Next
        gridParameters.DataSource = ldt
        gridParameters.DataBind()
    End Sub

End Class

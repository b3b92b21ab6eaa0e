Imports System.IO
Imports System.Web

' Report printing: hands a report file, its record selection formula and its parameters to the
' report viewer page (ReportCenter/Report_View.aspx) through the session.
Public Module mdlReports

    ' Prepares a report for the viewer. Gives "" when the viewer can open it, or the text of the
    ' reason it cannot. Only the mode, the report file, the formulas and the parameters are handed on;
    ' pi_NoOfCriteria and the arguments after ps_Formula (fixed values at every call) are not used.
    Public Function gp_PrintReportNET(ByVal ps_Mode As String, ByVal ps_ReportPath As String, ByVal ps_SelFormula As String, ByVal pi_NoOfCriteria As Short, _
                                      ByVal pa_ParamNames() As String, ByVal pa_ParamValues() As String, ByVal ps_Formula As String, ByVal pb_8 As Boolean, _
                                      ByVal ps_9 As String, ByVal pb_10 As Boolean, ByVal po_11 As Object, ByVal ps_12 As String, ByVal pb_13 As Boolean, _
                                      ByVal pb_14 As Boolean, ByVal ps_15 As String, ByVal po_16 As Object, ByVal ps_17 As String, ByVal ps_18 As String) As String
        If Not File.Exists(ps_ReportPath) Then Return "The report file " & Path.GetFileName(ps_ReportPath) & " was not found."
        Dim lo_Session As SessionState.HttpSessionState = HttpContext.Current.Session
        lo_Session("Report_Mode") = ps_Mode
        lo_Session("Report_Path") = ps_ReportPath
        lo_Session("Report_SelFormula") = ps_SelFormula
        lo_Session("Report_Formula") = ps_Formula
        lo_Session("Report_ParamNames") = pa_ParamNames
        lo_Session("Report_ParamValues") = pa_ParamValues
        Return ""
    End Function

End Module

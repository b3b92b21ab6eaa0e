Imports System.Web
Imports System.Web.UI

' Shows a message box on the page that handles the current request.
Public Class Alert

    Public Shared Sub Show(ByVal ps_Message As String, ByVal ps_Kind As String)
        Dim lo_Page As Page = TryCast(HttpContext.Current.Handler, Page)
        If lo_Page Is Nothing Then Exit Sub
        Dim ls_Script As String = "<script language=Javascript> alert('" & HttpUtility.JavaScriptStringEncode(ps_Message) & "'); </script>"
        lo_Page.ClientScript.RegisterStartupScript(GetType(Alert), ps_Kind & ":" & ps_Message, ls_Script)
    End Sub

End Class

' Client-side helpers registered on the page that handles the current request.
Public Class BQJavaScriptGlobalLib

    ' Asks the user to confirm; on OK the hidden field ps_HiddenField is set to "1" and the form is
    ' posted back, so the server sees Request.Form(ps_HiddenField) = "1" once.
    Public Shared Sub Confirm(ByVal ps_Message As String, ByVal ps_HiddenField As String)
        Dim lo_Page As Page = TryCast(HttpContext.Current.Handler, Page)
        If lo_Page Is Nothing Then Exit Sub
        Dim ls_Field As String = HttpUtility.JavaScriptStringEncode(ps_HiddenField)
        Dim ls_Script As String = "<script language=Javascript>" & _
            "if (confirm('" & HttpUtility.JavaScriptStringEncode(ps_Message).Replace("\\n", "\n") & "')) {" & _
            "var f = document.forms[0]; var h = f.elements['" & ls_Field & "'];" & _
            "if (!h) { h = document.createElement('input'); h.type = 'hidden'; h.name = '" & ls_Field & "'; h.id = '" & ls_Field & "'; f.appendChild(h); }" & _
            "h.value = '1'; f.submit(); }</script>"
        lo_Page.ClientScript.RegisterStartupScript(GetType(BQJavaScriptGlobalLib), "Confirm:" & ps_HiddenField, ls_Script)
    End Sub

End Class

Imports System.Data.OleDb

' Application events: the application's root URL opens the login page, and a session's data file
' connection is closed when the session ends.
Public Class Global_asax
    Inherits System.Web.HttpApplication

    Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        If Request.AppRelativeCurrentExecutionFilePath = "~/" Then Context.RewritePath("~/Default.aspx")
    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)
        Dim lo_Cn As OleDbConnection = TryCast(Session("cnGlobal"), OleDbConnection)
        If lo_Cn IsNot Nothing Then lo_Cn.Close()
    End Sub

End Class

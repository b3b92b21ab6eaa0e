' Base class of the WebSuite pages that share the application's page behaviour.
Public Class BasePage
    Inherits System.Web.UI.Page

    ' Pages are written without indentation: Mono's writer puts its indent tabs in front of a text area's
    ' text, and the browser would post them back as part of it.
    Protected Overrides Function CreateHtmlTextWriter(ByVal tw As System.IO.TextWriter) As System.Web.UI.HtmlTextWriter
        Return New FlatHtmlTextWriter(tw)
    End Function

    ' Ends the request with the session-expired message when the session holds no login.
    Protected Sub gp_EndIfSessionExpired()
        If Session("ID") <> Session.SessionID Then
            gp_DisplaySessionTimeOutMessage()
            Response.Write(gs_SessionExpireMessage)
            Response.End()
        End If
    End Sub
End Class

' An HtmlTextWriter that writes no indentation.
Public Class FlatHtmlTextWriter
    Inherits System.Web.UI.HtmlTextWriter

    Public Sub New(ByVal tw As System.IO.TextWriter)
        MyBase.New(tw)
    End Sub

    Protected Overrides Sub OutputTabs()
    End Sub
End Class

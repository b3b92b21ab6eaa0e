' Base class of the WebSuite pages that share the application's page behaviour.
Public Class BasePage
    Inherits System.Web.UI.Page
End Class

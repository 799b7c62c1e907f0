Namespace PasswordstateMobile
    ' The site's application class, named by the Application directive in Global.asax.
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace

Namespace PasswordstateMobile
    ' The code-behind class of ~/logins/saml.aspx; the compiled page class derives from it.
    Public Class saml
        Inherits System.Web.UI.Page

        Protected WithEvents form1 As System.Web.UI.HtmlControls.HtmlForm
    End Class
End Namespace

Imports System.Configuration

Namespace PasswordstateMobile
    ' The site's settings, read from <appSettings> in web.config.
    Public Class SystemSettings
        ''' <summary>
        ''' Each value is read once, when the class is first used, and stays fixed for the process;
        ''' a key missing from appSettings yields Nothing rather than an error.
        ''' </summary>
        Public Shared ReadOnly SAMLCertificate As String = ConfigurationManager.AppSettings("SAMLCertificate")
        Public Shared ReadOnly SAMLIDPTargetURL As String = ConfigurationManager.AppSettings("SAMLIDPTargetURL")
        Public Shared ReadOnly SAMLIDPIssuerURL As String = ConfigurationManager.AppSettings("SAMLIDPIssuerURL")
        Public Shared ReadOnly SiteURL As String = ConfigurationManager.AppSettings("SiteURL")
    End Class
End Namespace

Imports System.Text
Imports System.Xml

Namespace PasswordstateMobile.Passwordstate.Saml
    Public Class AccountSettings
        Public certificate As String
        Public idp_sso_target_url As String
    End Class

    Public Class AppSettings
        Public issuer As String
        Public assertionConsumerServiceUrl As String
    End Class

    ' A SAML 2.0 AuthnRequest, sent unsigned.
    Public Class AuthRequest
        Public Enum AuthRequestFormat
            Base64 = 1
        End Enum

        Private ReadOnly appSettings As AppSettings
        Private ReadOnly id As String
        Private ReadOnly issueInstant As String

        Public Sub New(ByVal appSettings As AppSettings, ByVal accountSettings As AccountSettings)
            Me.appSettings = appSettings
            ' An ID must be an XML NCName, which can't start with a digit.
            id = "_" & Guid.NewGuid().ToString()
            issueInstant = DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ssZ")
        End Sub

        ' Base64 is the one format: the UTF-8 text of the request, not deflated.
        Public Function GetRequest(ByVal format As AuthRequestFormat) As String
            Dim text As New StringBuilder()
            Using xw As XmlWriter = XmlWriter.Create(text, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                xw.WriteStartElement("samlp", "AuthnRequest", "urn:oasis:names:tc:SAML:2.0:protocol")
                xw.WriteAttributeString("ID", id)
                xw.WriteAttributeString("Version", "2.0")
                xw.WriteAttributeString("IssueInstant", issueInstant)
                ' The consumer URL receives the response as a POST.
                xw.WriteAttributeString("ProtocolBinding", "urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST")
                xw.WriteAttributeString("AssertionConsumerServiceURL", appSettings.assertionConsumerServiceUrl)
                xw.WriteElementString("saml", "Issuer", "urn:oasis:names:tc:SAML:2.0:assertion", appSettings.issuer)
                xw.WriteEndElement()
            End Using
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text.ToString()))
        End Function
    End Class
End Namespace

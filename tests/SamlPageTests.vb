Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Xml
Imports Xunit

' Runs against the site as start.sh serves it.
Public Class SamlPageTests
    Private Const PageUrl As String = "http://localhost:8080/logins/saml.aspx"
    ''' <summary>
    ''' Redirects are not followed, so each test can read the 302 status and its Location header
    ''' itself instead of landing on the identity provider.
    ''' </summary>
    Private ReadOnly client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False})

    Private Shared Function Setting(ByVal key As String) As String
        Dim config As New XmlDocument()
        ' The site's web.config is found by climbing four folders up from the test binaries; a
        ' missing key makes SelectSingleNode return Nothing, and reading Value then throws.
        config.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/web.config"))
        Return config.SelectSingleNode("//appSettings/add[@key='" & key & "']/@value").Value
    End Function

    ' The AuthnRequest that a first GET redirects to, checked to start with the identity provider's URL.
    Private Function RequestedAuthn() As XmlDocument
        Dim response As HttpResponseMessage = client.GetAsync(PageUrl).Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        Dim location As String = response.Headers.Location.OriginalString
        Dim prefix As String = Setting("SAMLIDPTargetURL") & "?SAMLRequest="
        Assert.StartsWith(prefix, location)
        Dim request As New XmlDocument()
        ' Decoding reverses the page's steps in order: URL-decode the query value, Base64-decode
        ' it, read the bytes as UTF-8, then parse the XML, with no inflate step.
        request.LoadXml(Encoding.UTF8.GetString(Convert.FromBase64String(WebUtility.UrlDecode(location.Substring(prefix.Length)))))
        Return request
    End Function

    <Fact>
    Public Sub FirstGetRedirectsToTheIdentityProvider()
        Dim request As XmlElement = RequestedAuthn().DocumentElement
        Assert.Equal("urn:oasis:names:tc:SAML:2.0:protocol", request.NamespaceURI)
        Assert.Equal("AuthnRequest", request.LocalName)
        Assert.Equal("2.0", request.GetAttribute("Version"))
        Assert.Equal(Setting("SiteURL") & "/Account/SAMLConsume", request.GetAttribute("AssertionConsumerServiceURL"))
        Assert.Equal("urn:oasis:names:tc:SAML:2.0:bindings:HTTP-POST", request.GetAttribute("ProtocolBinding"))
        ' FirstChild is taken as the Issuer, so no whitespace node may come before it in the
        ' request text.
        Dim issuer As XmlNode = request.FirstChild
        Assert.Equal("urn:oasis:names:tc:SAML:2.0:assertion", issuer.NamespaceURI)
        Assert.Equal("Issuer", issuer.LocalName)
        Assert.Equal(Setting("SAMLIDPIssuerURL"), issuer.InnerText)
        ' RoundtripKind reads a trailing Z as DateTimeKind.Utc; an IssueInstant with no zone would
        ' parse as Unspecified and fail here.
        Assert.Equal(DateTimeKind.Utc, XmlConvert.ToDateTime(request.GetAttribute("IssueInstant"), XmlDateTimeSerializationMode.RoundtripKind).Kind)
    End Sub

    ' An identity provider refuses a reused ID, and one that is no XML NCName.
    <Fact>
    Public Sub EachRequestHasItsOwnNCNameId()
        Dim first As String = RequestedAuthn().DocumentElement.GetAttribute("ID")
        ' Each call is a separate GET, so each gets a freshly built request.
        Dim second As String = RequestedAuthn().DocumentElement.GetAttribute("ID")
        Assert.NotEqual(first, second)
        ' VerifyNCName throws an XmlException for an invalid name, which fails the test.
        XmlConvert.VerifyNCName(first)
        XmlConvert.VerifyNCName(second)
    End Sub

    <Fact>
    Public Sub PostbackRendersTheFormWithoutARequest()
        ' A __VIEWSTATE field makes ASP.NET treat the POST as a postback, so the page renders with
        ' no redirect.
        Dim response As HttpResponseMessage = client.PostAsync(PageUrl, New FormUrlEncodedContent({New KeyValuePair(Of String, String)("__VIEWSTATE", "")})).Result
        Assert.Equal(HttpStatusCode.OK, response.StatusCode)
        Assert.Null(response.Headers.Location)
        Assert.Contains("id=""form1""", response.Content.ReadAsStringAsync().Result)
    End Sub
End Class

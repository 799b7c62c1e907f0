' Starts single sign-on: on a first, non-postback load it builds an authentication request from
' stored SAML settings and redirects the browser to the identity provider, with the request
' Base64-encoded and URL-encoded in the query string. The constructor records the page's markup
' file as a dependency once per process through shared fields. FrameworkInitialize then builds a
' fixed tree of head, title and an empty form before Page_Load runs, so that markup is sent only
' when no redirect happens.
Imports PasswordstateMobile
Imports PasswordstateMobile.Passwordstate.Saml
Imports System.Web

Namespace ASP
Public Class logins_saml_aspx
    Inherits Global.PasswordstateMobile.saml
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Shared by all instances: the flag guards the one-time setup in the constructor, and the
    ''' dependency set it stores is attached to every instance in FrameworkInitialize.
    ''' </summary>
    Private Shared __initialized As Boolean
    Private Shared __fileDependencies As Object

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load
        ' A postback skips the redirect and just renders the empty page.
        If Not Page.IsPostBack Then

            ' Set your IDP certificate and target URL
            Dim acctSettings As New AccountSettings()
            acctSettings.certificate = SystemSettings.SAMLCertificate ' Your SAML certificate from your SSO Provider
            ' This URL is later the redirect base with "?SAMLRequest=" appended, so it should
            ' carry no query string of its own.
            acctSettings.idp_sso_target_url = SystemSettings.SAMLIDPTargetURL ' The URL provided by the SSO provider for logins

            ' Set the issuer URL and AssertionConsumerServiceUrl
            Dim appSettings As New AppSettings()
            appSettings.issuer = SystemSettings.SAMLIDPIssuerURL ' The name of your app
            ' Plain concatenation, so a SiteURL ending in "/" gives "//Account/SAMLConsume".
            appSettings.assertionConsumerServiceUrl = SystemSettings.SiteURL & "/Account/SAMLConsume"

            ' Create a new Auth Request
            Dim req As New AuthRequest(appSettings, acctSettings)

            ' Redirect to SSO provider for authentication
            Response.Redirect(acctSettings.idp_sso_target_url + "?SAMLRequest=" + Server.UrlEncode(req.GetRequest(AuthRequest.AuthRequestFormat.Base64)))
        End If 
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()
        Me.AppRelativeVirtualPath = "~/logins/saml.aspx"
        ' Only the first construction builds the set; later instances reuse it.
        If Not __initialized Then
            Dim dependencies As String() = New String(0) {}
            dependencies(0) = "~/logins/saml.aspx"
            __fileDependencies = Me.GetWrappedFileDependencies(dependencies)
            __initialized = True
        End If
    End Sub

    Protected ReadOnly Property Profile As System.Web.Profile.DefaultProfile
        Get
            ' DirectCast throws InvalidCastException if the context profile is not a
            ' DefaultProfile.
            Return DirectCast(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property

    ''' <summary>
    ''' False turns off name-based event wiring, so Page_Load runs only through its Handles clause.
    ''' </summary>
    Protected Overrides ReadOnly Property SupportAutoEvents As Boolean
        Get
            Return False
        End Get
    End Property

    Protected ReadOnly Property ApplicationInstance As global_asax
        Get
            Return DirectCast(Me.Context.ApplicationInstance, global_asax)
        End Get
    End Property

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlTitle() As System.Web.UI.HtmlControls.HtmlTitle
        Return New System.Web.UI.HtmlControls.HtmlTitle()
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlHead() As System.Web.UI.HtmlControls.HtmlHead
        Dim head As New System.Web.UI.HtmlControls.HtmlHead("head")
        Dim parser As System.Web.UI.IParserAccessor = head
        parser.AddParsedSubObject(__BuildControlTitle())
        Return head
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Function __BuildControlform1() As System.Web.UI.HtmlControls.HtmlForm
        Dim form As New System.Web.UI.HtmlControls.HtmlForm()
        ' Stores the form in the inherited form1 field so the page code can reach it.
        Me.form1 = form
        form.ID = "form1"
        Dim parser As System.Web.UI.IParserAccessor = form
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "        <div>" & vbCrLf & "        </div>" & vbCrLf & "    "))
        Return form
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Private Sub __BuildControlTree(ByVal __ctrl As logins_saml_aspx)
        ' Culture is set before any child controls are added.
        Me.InitializeCulture()
        Dim parser As System.Web.UI.IParserAccessor = __ctrl
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "<!DOCTYPE html>" & vbCrLf & vbCrLf & "<html xmlns=""http://www.w3.org/1999/xhtml"">" & vbCrLf))
        parser.AddParsedSubObject(__BuildControlHead())
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "<body>" & vbCrLf & "    "))
        parser.AddParsedSubObject(__BuildControlform1())
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "</body>" & vbCrLf))
        parser.AddParsedSubObject(New System.Web.UI.LiteralControl(vbCrLf & "</html>" & vbCrLf))
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub FrameworkInitialize()
        MyBase.FrameworkInitialize()
        ' The control tree is complete before dependencies are attached and input validation is
        ' switched on.
        __BuildControlTree(Me)
        Me.AddWrappedFileDependencies(__fileDependencies)
        ' Turns on validation of form, query string and cookie values, which is applied when they
        ' are read later in the request.
        Me.Request.ValidateInput()
    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Function GetTypeHashCode() As Integer
        Return -845613215
    End Function

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Overrides Sub ProcessRequest(ByVal context As HttpContext)
        ' Delegates straight to the base page pipeline, which raises Load and so triggers
        ' Page_Load.
        MyBase.ProcessRequest(context)
    End Sub
End Class
End Namespace

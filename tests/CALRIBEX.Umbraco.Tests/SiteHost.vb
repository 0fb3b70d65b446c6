Imports System.Runtime.CompilerServices
Imports System.Web.Hosting
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports Umbraco.Core
Imports Umbraco.Web
Imports Umbraco.Web.Routing

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A copy of the example website (built into example/bin), hosted in its own application domain as
''' a web server hosts it; each test runs in that domain.
''' </summary>
Public Class SiteHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Proxy to the SiteHost created inside the site's application domain. It is made once, on the
    ''' first RunInSite call, and reused by every later test.
    ''' </summary>
    Private Shared m_host As SiteHost
    ''' <summary>
    ''' Worker of the current request in this domain. Context sets it, and Render reads it to
    ''' collect the rendered output.
    ''' </summary>
    Private Shared m_worker As Worker

    ''' <summary>
    ''' Outside the site's domain, runs the calling test method in it and returns True; inside,
    ''' returns False so that the test goes on.
    ''' </summary>
    Public Shared Function RunInSite(test As Object, <CallerMemberName> Optional method As String = Nothing) As Boolean
        ' True only inside the domain made by CreateApplicationHost, where the re-entered test
        ' must go on with its body.
        If HostingEnvironment.IsHosted Then Return False
        If m_host Is Nothing Then
            m_host = CreateHost()
            ' A fresh SiteHost in that domain runs StartSite, so the application is running before
            ' any test loads its content.
            m_host.Invoke(GetType(SiteHost).FullName, NameOf(StartSite))
        End If
        ' Runs a new instance of the test class in the site domain, by method name.
        ' CallerMemberName supplies that name, so RunInSite has to be called directly from the
        ' test method. That method must be public and parameterless, on a class with a
        ' parameterless constructor.
        Dim failure As String = m_host.Invoke(test.GetType().FullName, method)
        ' The failure arrives as text, the inner exception with its stack trace, and is raised
        ' here as an xUnit failure in the runner's domain.
        If failure IsNot Nothing Then Throw New Sdk.XunitException(failure)
        Return True
    End Function

    Private Shared Function CreateHost() As SiteHost
        ' bin is the test output folder; the example site's folder sits five levels above it.
        Dim bin As String = AppDomain.CurrentDomain.BaseDirectory
        Dim example As String = Path.GetFullPath(Path.Combine(bin, "..", "..", "..", "..", "..", "example"))
        ' A new folder per run, named by a GUID, so separate runs never share or overwrite a copy.
        Dim site As String = Path.Combine(Path.GetTempPath(), "calribex-site-" & Guid.NewGuid().ToString("N"))
        For Each file In Directory.GetFiles(example, "*", SearchOption.AllDirectories)
            ' Cutting the example path and its separator leaves the file's path relative to the
            ' example folder.
            Dim target As String = Path.Combine(site, file.Substring(example.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            System.IO.File.Copy(file, target)
        Next
        ' The site domain loads the test classes and xUnit's asserts from its own bin folder, so
        ' these assemblies must be copied there.
        For Each name In {"CALRIBEX.Umbraco.Tests.dll", "xunit.assert.dll", "xunit.core.dll", "xunit.abstractions.dll"}
            System.IO.File.Copy(Path.Combine(bin, name), Path.Combine(site, "bin", name))
        Next
        Directory.CreateDirectory(Path.Combine(site, "tests"))
        For Each name In {"exact", "group", "base", "default"}
            ' Each of these user controls only inherits ItemTemplate. The Template attributes in
            ' Support name group and exact.
            System.IO.File.WriteAllText(Path.Combine(site, "tests", name & ".ascx"), "<%@ Control Inherits=""CALRIBEX.Umbraco.Tests.ItemTemplate"" %>")
        Next
        ' Control behind the page element that PageElementTests registers as Registered.
        System.IO.File.WriteAllText(Path.Combine(site, "tests", "registered.ascx"), "<%@ Control Inherits=""CALRIBEX.Umbraco.Tests.TestBound"" %>")
        System.IO.File.WriteAllText(Path.Combine(site, "tests", "Outer.master"), "<%@ Master Inherits=""CALRIBEX.Umbraco.Tests.CountingMaster"" %><asp:ContentPlaceHolder ID=""Main"" runat=""server"" />")
        ' Inner nests inside Outer and places the example's Footer user control in Main. Template
        ' 1 of Standard points at Inner, so a templated page renders through two CountingMaster
        ' instances.
        System.IO.File.WriteAllText(Path.Combine(site, "tests", "Inner.master"), "<%@ Master MasterPageFile=""~/tests/Outer.master"" Inherits=""CALRIBEX.Umbraco.Tests.CountingMaster"" %><%@ Register TagPrefix=""site"" TagName=""Footer"" Src=""~/usercontrols/Footer.ascx"" %><asp:Content ContentPlaceHolderID=""Main"" runat=""server""><site:Footer runat=""server"" /></asp:Content>")
        ' The temporary copy is deleted when the test runner's domain unloads.
        AddHandler AppDomain.CurrentDomain.DomainUnload, Sub() Directory.Delete(site, True)
        ' Creates the site domain rooted at the copy and returns a proxy to a SiteHost built
        ' inside it. This relies on SiteHost being a MarshalByRefObject and on its assembly having
        ' been copied into bin.
        Return DirectCast(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", site), SiteHost)
    End Function

    ''' <summary>
    ''' Two sites: localhost:8080 (pages, a blocked type, a page left out by geenIndexatie with a
    ''' child, a folder without template, FAQ items, a not-found page) and 127.0.0.1:8080, which
    ''' requires SSL.
    ''' </summary>
    Public Const Standard As String = "
<website id=""1050"" nodeName=""Home"" template=""1"" updateDate=""2026-01-02T00:00:00"" isDoc=""""><title>Home</title><geenIndexatie>0</geenIndexatie><umbracoNaviHide>0</umbracoNaviHide><requireSSL>0</requireSSL><notFoundPage editor=""Umbraco.ContentPicker2"">1059</notFoundPage>
  <page id=""1051"" nodeName=""About Us"" urlName=""about"" template=""1"" updateDate=""2026-01-03T00:00:00"" isDoc=""""><title>About title</title><umbracoNaviHide>0</umbracoNaviHide><faqItem id=""1052"" nodeName=""Q1"" isDoc="""" /></page>
  <blocked id=""1053"" nodeName=""Blocked"" template=""1"" isDoc="""" />
  <page id=""1054"" nodeName=""Hidden"" template=""1"" isDoc=""""><geenIndexatie>1</geenIndexatie><umbracoNaviHide>1</umbracoNaviHide><page id=""1055"" nodeName=""Under hidden"" template=""1"" isDoc="""" /></page>
  <folder id=""1056"" nodeName=""Folder"" isDoc=""""><page id=""1057"" nodeName=""In folder"" template=""1"" isDoc="""" /></folder>
  <faqItem id=""1058"" nodeName=""Q2"" isDoc="""" />
  <page id=""1059"" nodeName=""Not found"" template=""1"" isDoc="""" />
</website>
<website id=""1200"" nodeName=""Secure"" template=""1"" isDoc=""""><requireSSL>1</requireSSL><faqItem id=""1201"" nodeName=""Other"" isDoc="""" /></website>
<domains><domain name=""localhost:8080"" root=""1050"" /><domain name=""127.0.0.1:8080"" root=""1200"" /></domains>
<templates><template id=""1"" path=""~/tests/Inner.master"" /></templates>"

    ''' <summary>
    ''' Returning Nothing gives the remoting object no lease, so the proxy held in m_host does not
    ''' expire during a long test run.
    ''' </summary>
    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The first request starts the site's application, before any test loads its own content.
    ''' </summary>
    Public Sub StartSite()
        ' The response is ignored; only the application start-up it causes matters.
        Request("http://localhost:8080/")
    End Sub

    Public Function Invoke(typeName As String, method As String) As String
        Try
            ' The type is looked up by full name, and only in this assembly.
            Dim test As Type = GetType(SiteHost).Assembly.GetType(typeName)
            ' Each call gets a new instance and passes no arguments.
            test.GetMethod(method).Invoke(Activator.CreateInstance(test), Nothing)
            Return Nothing
        Catch ex As TargetInvocationException
            ' Reflection wraps whatever the test throws. Only its text crosses back to the caller,
            ' so the exception type never has to be serializable.
            Return ex.InnerException.ToString()
        End Try
    End Function

    ''' <summary>
    ''' Starts the application on this content (documents, then domains, templates, macros and
    ''' media), as the site's Global.asax does, with the library's start-up handlers.
    ''' </summary>
    Public Shared Sub Load(content As String)
        Dim file As String = Path.GetTempFileName()
        ' Wraps the fragment, which may hold several top-level elements, in a single root element
        ' with id -1.
        System.IO.File.WriteAllText(file, "<root id=""-1"">" & content & "</root>")
        Call New UmbracoApplication().Start(file, {GetType(SearchableApplication).Assembly})
    End Sub

    ''' <summary>
    ''' Makes the current request, with its Umbraco context, for url.
    ''' </summary>
    Public Shared Sub Context(url As String, Optional method As String = "GET", Optional body As String = "")
        m_worker = New Worker(method, New Uri(url), body)
        ' HttpContext.Current must be set before the next step, because EnsureContext is handed a
        ' wrapper around it.
        HttpContext.Current = New HttpContext(m_worker)
        UmbracoContext.EnsureContext(New HttpContextWrapper(HttpContext.Current), ApplicationContext.Current)
    End Sub

    ''' <summary>
    ''' A routing request for url, with the content it is assigned.
    ''' </summary>
    Public Shared Function Route(url As String, Optional assigned As Integer = 0) As PublishedContentRequest
        Context(url)
        ' The content is assigned below rather than found by routing. The URL still decides the
        ' host and the address that rendering reports, as og:url and the missing-field message in
        ' the tests show.
        Dim request As New PublishedContentRequest(New Uri(url), New RoutingContext(UmbracoContext.Current))
        request.PublishedContent = New UmbracoHelper().TypedContent(assigned)
        ' Controls that render during this request read this node as the current page.
        UmbracoContext.Current.PublishedContentRequest = request
        Return request
    End Function

    ''' <summary>
    ''' Runs the current request through a page with a head and a form, whose controls build adds,
    ''' and returns what it rendered.
    ''' </summary>
    Public Shared Function Render(build As Action(Of Page, Control)) As String
        Dim page As New TestPage(build)
        ' Runs the page's whole life cycle synchronously against the context that Context or Route
        ' set up. Without one of those calls first, the previous context and worker would be used.
        page.ProcessRequest(HttpContext.Current)
        ' Flushing pushes the buffered response into the worker's StringWriter, and all of its
        ' text is returned.
        Return m_worker.Flush()
    End Function

    ''' <summary>
    ''' Runs a whole request through the site.
    ''' </summary>
    Public Shared Function Request(url As String) As Worker
        Dim worker As New Worker("GET", New Uri(url), "")
        ' Passes the request through the full ASP.NET pipeline, as a real request would go, and it
        ' may finish on another thread.
        HttpRuntime.ProcessRequest(worker)
        ' Done is set in EndOfRequest. After 30 seconds the worker is returned as it stands,
        ' finished or not.
        worker.Done.WaitOne(30000)
        Return worker
    End Function

    Private Class TestPage
        Inherits Page

        ''' <summary>
        ''' Called once, from FrameworkInitialize, to add the test's controls.
        ''' </summary>
        Private ReadOnly m_build As Action(Of Page, Control)

        Public Sub New(build As Action(Of Page, Control))
            m_build = build
        End Sub

        Protected Overrides Sub FrameworkInitialize()
            ' FrameworkInitialize runs before Init, so controls added here take part in every
            ' later page event. The head comes first, then the form, then whatever build adds to
            ' the page, which therefore renders after the closing form tag.
            MyBase.FrameworkInitialize()
            Controls.Add(New HtmlHead)
            Dim form As New HtmlForm
            Controls.Add(form)
            m_build(Me, form)
        End Sub

        Protected Overrides Sub OnLoad(e As EventArgs)
            MyBase.OnLoad(e)
            ' Binding on Load lets the data-bound controls receive their data sources.
            DataBind()
        End Sub
    End Class

    Public Class Worker
        Inherits SimpleWorkerRequest

        Private ReadOnly m_method As String
        Private ReadOnly m_uri As Uri
        Private ReadOnly m_body As Byte()
        Private ReadOnly m_output As StringWriter
        ''' <summary>
        ''' Set by EndOfRequest for Request to wait on.
        ''' </summary>
        Public ReadOnly Done As New Threading.ManualResetEvent(False)
        ''' <summary>
        ''' Stays 200 unless the runtime sends another status. Location holds the redirect target,
        ''' if there is one.
        ''' </summary>
        Public Status As Integer = 200
        Public Location As String

        Public Sub New(method As String, uri As Uri, body As String)
            ' The writer must reach the base constructor and also be kept for Body, so a private
            ' constructor receives it once and does both.
            Me.New(method, uri, body, New StringWriter)
        End Sub

        Private Sub New(method As String, uri As Uri, body As String, output As StringWriter)
            ' The page path, unescaped and without its leading slash, and the query without its
            ' question mark.
            MyBase.New(Uri.UnescapeDataString(uri.AbsolutePath).TrimStart("/"c), uri.Query.TrimStart("?"c), output)
            m_method = method
            m_uri = uri
            ' An empty body gives zero bytes, and so a Content-Length of 0.
            m_body = Text.Encoding.UTF8.GetBytes(body)
            m_output = output
        End Sub

        Public ReadOnly Property Body As String
            Get
                Return m_output.ToString()
            End Get
        End Property

        Public Function Flush() As String
            ' Uses HttpContext.Current, so that context must belong to this worker.
            HttpContext.Current.Response.Flush()
            Return Body
        End Function

        Public Overrides Function GetHttpVerbName() As String
            Return m_method
        End Function

        Public Overrides Function GetServerName() As String
            ' Host and port come from the URL, so each request meets the domain entries of the
            ' loaded content that match it.
            Return m_uri.Host
        End Function

        Public Overrides Function GetLocalPort() As Integer
            Return m_uri.Port
        End Function

        Public Overrides Function IsSecure() As Boolean
            ' Only https URLs count as secure.
            Return m_uri.Scheme = Uri.UriSchemeHttps
        End Function

        Public Overrides Function GetKnownRequestHeader(index As Integer) As String
            Select Case index
                Case HeaderHost
                    ' The authority includes the port, in the same form as the domain names in
                    ' Standard.
                    Return m_uri.Authority
                Case HeaderContentType
                    ' Only POST bodies are declared as form-encoded, so they parse into form
                    ' fields.
                    Return If(m_method = "POST", "application/x-www-form-urlencoded", Nothing)
                Case HeaderContentLength
                    Return m_body.Length.ToString()
            End Select
            ' Every other request header comes from the base class.
            Return MyBase.GetKnownRequestHeader(index)
        End Function

        Public Overrides Function GetPreloadedEntityBody() As Byte()
            ' The body bytes are handed to the runtime as already read.
            Return m_body
        End Function

        Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
            ' The description is dropped; only the code is kept.
            Status = statusCode
        End Sub

        Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
            ' Every response header other than Location is discarded.
            If index = HeaderLocation Then Location = value
        End Sub

        Public Overrides Sub EndOfRequest()
            ' Releases the wait in Request.
            Done.Set()
        End Sub
    End Class
End Class

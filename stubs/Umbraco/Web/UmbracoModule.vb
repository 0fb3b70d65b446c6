' Stand-in for the Umbraco 7 host: the request pipeline. The site registers its content finders,
' and the module routes each request through them and renders the content's template.
Imports Umbraco.Core
Imports Umbraco.Web.Routing

Namespace Umbraco.Web.Routing

    Public Class ContentFinderResolver
        Private Shared ReadOnly m_current As New ContentFinderResolver
        Private ReadOnly m_finders As New List(Of IContentFinder)

        Public Shared ReadOnly Property Current As ContentFinderResolver
            Get
                Return m_current
            End Get
        End Property

        ''' <summary>
        ''' Adds a finder after those added before it.
        ''' </summary>
        Public Sub AddType(Of T As {IContentFinder, New})()
            m_finders.Add(New T)
        End Sub

        Public ReadOnly Property Finders As IEnumerable(Of IContentFinder)
            Get
                Return m_finders
            End Get
        End Property
    End Class

    Public Class ContentLastChanceFinderResolver
        Private Shared ReadOnly m_current As New ContentLastChanceFinderResolver

        Public Shared ReadOnly Property Current As ContentLastChanceFinderResolver
            Get
                Return m_current
            End Get
        End Property

        Private m_finder As IContentFinder

        Public Sub SetFinder(finder As IContentFinder)
            m_finder = finder
        End Sub

        Public ReadOnly Property Finder As IContentFinder
            Get
                Return m_finder
            End Get
        End Property
    End Class

End Namespace

Namespace Umbraco.Web

    Public Class UmbracoModule
        Implements IHttpModule

        Public Sub Init(application As HttpApplication) Implements IHttpModule.Init
            AddHandler application.PostResolveRequestCache, AddressOf RouteRequest
        End Sub

        Public Sub Dispose() Implements IHttpModule.Dispose
        End Sub

        ''' <summary>
        ''' For a request that is no file on disk and no URL in the umbracoReservedUrls setting: the
        ''' finders in order until one returns True, then the last-chance finder when no content
        ''' or redirect was set; then a permanent redirect, or the status code and the content
        ''' rendered through its template's master page.
        ''' </summary>
        Private Sub RouteRequest(sender As Object, e As EventArgs)
            Dim context As HttpContext = DirectCast(sender, HttpApplication).Context
            Dim reserved As String = If(ConfigurationManager.AppSettings("umbracoReservedUrls"), String.Empty)
            If IO.File.Exists(context.Request.PhysicalPath) OrElse reserved.Split(","c).Contains(context.Request.AppRelativeCurrentExecutionFilePath, StringComparer.OrdinalIgnoreCase) Then Return

            Dim currentContext As UmbracoContext = UmbracoContext.EnsureContext(New HttpContextWrapper(context), ApplicationContext.Current)
            Dim request As New PublishedContentRequest(context.Request.Url, New RoutingContext(currentContext))
            currentContext.PublishedContentRequest = request
            ContentFinderResolver.Current.Finders.Any(Function(f) f.TryFindContent(request))
            If request.PublishedContent Is Nothing AndAlso request.RedirectUrl Is Nothing AndAlso ContentLastChanceFinderResolver.Current.Finder IsNot Nothing Then
                ContentLastChanceFinderResolver.Current.Finder.TryFindContent(request)
            End If

            If request.RedirectUrl IsNot Nothing Then
                context.Response.RedirectPermanent(request.RedirectUrl, False)
                context.ApplicationInstance.CompleteRequest()
                Return
            End If
            If request.Is404 OrElse request.PublishedContent Is Nothing Then context.Response.StatusCode = 404
            If request.ResponseStatusCode <> 0 Then context.Response.StatusCode = request.ResponseStatusCode
            Dim template As String = Nothing
            If request.PublishedContent Is Nothing OrElse Not ApplicationContext.Current.ContentCache.Templates.TryGetValue(request.PublishedContent.TemplateId, template) Then
                context.Response.StatusCode = 404
                context.ApplicationInstance.CompleteRequest()
                Return
            End If

            Dim pageElements As New Hashtable
            For Each [property] In request.PublishedContent.Properties
                pageElements([property].PropertyTypeAlias) = [property].DataValue
            Next
            context.Items("pageID") = request.PublishedContent.Id
            context.Items("pageElements") = pageElements
            context.RemapHandler(New TemplatePage(template))
        End Sub

        ''' <summary>
        ''' An empty page that takes its whole output from the master page.
        ''' </summary>
        Private Class TemplatePage
            Inherits Page

            Private ReadOnly m_template As String

            Public Sub New(template As String)
                m_template = template
            End Sub

            Protected Overrides Sub OnPreInit(e As EventArgs)
                MasterPageFile = m_template
                MyBase.OnPreInit(e)
            End Sub
        End Class
    End Class

End Namespace

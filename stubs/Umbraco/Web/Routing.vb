' Stand-in for the Umbraco 7 host: the routing types that content finders work with.
Imports Umbraco.Core
Imports Umbraco.Core.Models

Namespace Umbraco.Web.Routing

    Public Interface IContentFinder
        Function TryFindContent(docRequest As PublishedContentRequest) As Boolean
    End Interface

    Public Class RoutingContext
        Private ReadOnly m_umbracoContext As UmbracoContext

        Public Sub New(umbracoContext As UmbracoContext)
            m_umbracoContext = umbracoContext
        End Sub

        Public ReadOnly Property UmbracoContext As UmbracoContext
            Get
                Return m_umbracoContext
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One request being routed: its URL, the domain bound to its authority, and what the finders
    ''' decide (the content, a 404 or another status, or a permanent redirect).
    ''' </summary>
    Public Class PublishedContentRequest
        Private ReadOnly m_uri As Uri
        Private ReadOnly m_routingContext As RoutingContext
        Private ReadOnly m_domain As IDomain

        Public Sub New(uri As Uri, routingContext As RoutingContext)
            m_uri = uri
            m_routingContext = routingContext
            m_domain = ApplicationContext.Current.Services.DomainService.GetByName(uri.Authority)
        End Sub

        Public ReadOnly Property Uri As Uri
            Get
                Return m_uri
            End Get
        End Property

        Public ReadOnly Property RoutingContext As RoutingContext
            Get
                Return m_routingContext
            End Get
        End Property

        Public Property PublishedContent As IPublishedContent

        Public ReadOnly Property UmbracoDomain As IDomain
            Get
                Return m_domain
            End Get
        End Property

        Public ReadOnly Property HasDomain As Boolean
            Get
                Return m_domain IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' The domain's name as a URI with the request's scheme.
        ''' </summary>
        Public ReadOnly Property DomainUri As Uri
            Get
                Return New Uri(m_uri.Scheme & "://" & m_domain.DomainName)
            End Get
        End Property

        Public Property Is404 As Boolean
        Public Property ResponseStatusCode As Integer
        Public Property RedirectUrl As String

        Public Sub SetIs404()
            Is404 = True
        End Sub

        Public Sub SetResponseStatus(code As Integer)
            ResponseStatusCode = code
        End Sub

        Public Sub SetRedirectPermanent(url As String)
            RedirectUrl = url
        End Sub
    End Class

    Public Class DomainHelper
        ''' <summary>
        ''' The path with the domain's own path taken off its start: "/en/about" under "host/en"
        ''' gives "/about".
        ''' </summary>
        Public Shared Function PathRelativeToDomain(domainUri As Uri, path As String) As String
            Dim domainPath As String = domainUri.GetAbsolutePathDecoded().TrimEnd("/"c)
            If path.StartsWith(domainPath, StringComparison.OrdinalIgnoreCase) Then path = path.Substring(domainPath.Length)
            If Not path.StartsWith("/") Then path = "/" & path
            Return path
        End Function
    End Class

End Namespace

Namespace Umbraco.Web.UI.Controls

    Public Class UmbracoUserControl
        Inherits UserControl
    End Class

End Namespace

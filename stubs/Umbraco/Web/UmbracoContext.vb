' Stand-in for the Umbraco 7 host: the per-request context and the helper that templates use.
Imports Umbraco.Core
Imports Umbraco.Core.Models
Imports Umbraco.Web.PublishedCache
Imports Umbraco.Web.Routing

Namespace Umbraco.Web

    Public Class UmbracoContext
        Private ReadOnly m_applicationContext As ApplicationContext

        Private Sub New(applicationContext As ApplicationContext)
            m_applicationContext = applicationContext
        End Sub

        ''' <summary>
        ''' The context of the current request, or Nothing before one is made.
        ''' </summary>
        Public Shared ReadOnly Property Current As UmbracoContext
            Get
                If HttpContext.Current Is Nothing Then Return Nothing
                Return TryCast(HttpContext.Current.Items(GetType(UmbracoContext)), UmbracoContext)
            End Get
        End Property

        Public Shared Function EnsureContext(httpContext As HttpContextBase, applicationContext As ApplicationContext) As UmbracoContext
            Dim context = TryCast(httpContext.Items(GetType(UmbracoContext)), UmbracoContext)
            If context Is Nothing Then
                context = New UmbracoContext(applicationContext)
                httpContext.Items(GetType(UmbracoContext)) = context
            End If
            Return context
        End Function

        Public ReadOnly Property ContentCache As PublishedContentCache
            Get
                Return m_applicationContext.ContentCache
            End Get
        End Property

        Public Property PublishedContentRequest As PublishedContentRequest
    End Class

    Public Class UmbracoHelper
        Private ReadOnly m_umbracoContext As UmbracoContext

        Public Sub New()
        End Sub

        Public Sub New(umbracoContext As UmbracoContext)
            m_umbracoContext = umbracoContext
        End Sub

        ''' <summary>
        ''' The content that routing assigned to the request, or Nothing.
        ''' </summary>
        Public ReadOnly Property AssignedContentItem As IPublishedContent
            Get
                If m_umbracoContext Is Nothing OrElse m_umbracoContext.PublishedContentRequest Is Nothing Then Return Nothing
                Return m_umbracoContext.PublishedContentRequest.PublishedContent
            End Get
        End Property

        ''' <summary>
        ''' The document with this id (a number or its text), or Nothing.
        ''' </summary>
        Public Function TypedContent(id As Object) As IPublishedContent
            Dim value As Integer
            If Not Integer.TryParse(Convert.ToString(id), value) Then Return Nothing
            Return ApplicationContext.Current.ContentCache.GetById(value)
        End Function

        ''' <summary>
        ''' The media items with these ids that exist, in the order given.
        ''' </summary>
        Public Function TypedMedia(ParamArray ids() As Object) As IEnumerable(Of IPublishedContent)
            Dim media As New List(Of IPublishedContent)
            For Each id In ids
                Dim value As Integer
                Dim item As IPublishedContent = If(Integer.TryParse(Convert.ToString(id), value), ApplicationContext.Current.ContentCache.GetMediaById(value), Nothing)
                If item IsNot Nothing Then media.Add(item)
            Next
            Return media
        End Function
    End Class

End Namespace

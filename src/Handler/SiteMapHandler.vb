' Serves the site's sitemap over HTTP. It ensures an Umbraco context, finds the content root for
' the requested host, walks the tree from there and serializes the collected pages as a sitemap
' document. A page is skipped, with all its descendants, when it has no template or its
' geenIndexatie field is checked. The whole site is skipped the same way through the website node,
' and then an empty urlset is still written.
Imports System.Web
Imports System.Xml.Serialization
Imports Umbraco.Core.Models
Imports Umbraco.Web

Namespace Handler


    Public Class SiteMapHandler
        Implements IHttpHandler


        Private m_baseUrl As String
        Private m_context As TemplateContext

        ''' <summary>
        ''' Not reusable because m_context holds the root of the request that set it.
        ''' </summary>
        Public ReadOnly Property IsReusable() As Boolean Implements System.Web.IHttpHandler.IsReusable
            Get
                Return False
            End Get
        End Property


        ''' <summary>
        ''' Recursion stops at an excluded node, so a hidden section hides every page below it.
        ''' </summary>
        Private Sub AddNodes(map As SiteMap, node As IPublishedContent)
            If node.TemplateId <> 0 AndAlso Not (m_context.HasField(node, "geenIndexatie") AndAlso m_context.IsChecked(node, "geenIndexatie")) Then
                map.Items.Add(New SiteMapItem(Global.Umbraco.Web.PublishedContentExtensions.UrlAbsolute(node), node.UpdateDate))

                For Each child As IPublishedContent In node.Children
                    AddNodes(map, child)
                Next

            End If
        End Sub

        Public Sub ProcessRequest(context As System.Web.HttpContext) Implements System.Web.IHttpHandler.ProcessRequest

            ' Runs first so that the WebsiteHelper lookups below have a current Umbraco context.
            UmbracoContext.EnsureContext(New HttpContextWrapper(HttpContext.Current), Global.Umbraco.Core.ApplicationContext.Current)

            Dim map As SiteMap = New SiteMap

            Dim website As IPublishedContent = WebsiteHelper.GetWebsite()
            If Not (TemplateContext.Current.HasField(website, "geenIndexatie") AndAlso TemplateContext.Current.IsChecked(website, "geenIndexatie")) Then
                ' root node van huidige content
                Dim root As IPublishedContent = WebsiteHelper.GetRootNode()
                If root IsNot Nothing Then
                    ' Must be set before AddNodes, which reads it for every node it visits.
                    m_context = New TemplateContext(root)

                    ' voeg alle publieke pagina's toe
                    AddNodes(map, root)
                End If
            End If

            Dim s As XmlSerializer = New XmlSerializer(GetType(SiteMap), "http://www.sitemaps.org/schemas/sitemap/0.9")
            s.Serialize(context.Response.OutputStream, map)

            context.Response.ContentType = "application/xml"
        End Sub


    End Class

End Namespace

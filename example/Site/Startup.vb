Imports CALRIBEX.Umbraco.ContentFinder
Imports Umbraco.Core
Imports Umbraco.Web.Routing

''' <summary>
''' Registers the site's content finders and its blocked document type when the application starts.
''' </summary>
Public Class Startup
    Inherits ApplicationEventHandler

    Protected Overrides Sub ApplicationStarted(umbracoApplication As UmbracoApplicationBase, applicationContext As ApplicationContext)
        ContentFinderResolver.Current.AddType(Of SslRedirector)()
        ContentFinderResolver.Current.AddType(Of RedirectContentFinder)()
        ContentFinderResolver.Current.AddType(Of ContentFinderByNiceUrlWithBlockedDocumentTypes)()
        ContentLastChanceFinderResolver.Current.SetFinder(New NotFoundContentFinder)
        WebsiteHelper.RegisterNonNavigatableDocumentType("internalPage")
    End Sub
End Class

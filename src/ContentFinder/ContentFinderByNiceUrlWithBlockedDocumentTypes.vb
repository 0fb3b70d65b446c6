' Resolves a request's URL to published content through the content cache, but answers with a 404
' for document types that WebsiteHelper marks as non-navigatable. TryFindContent builds the route
' string and hands it to FindContent, which does the lookup and the type check.
Imports Umbraco.Web.Routing
Imports Umbraco.Core.Models
Imports Umbraco.Core
Imports Umbraco.Core.Logging

Namespace ContentFinder
	Public Class ContentFinderByNiceUrlWithBlockedDocumentTypes
		Implements IContentFinder

		Public Function TryFindContent(docRequest As PublishedContentRequest) As Boolean Implements IContentFinder.TryFindContent
			Dim route As String

			If docRequest.HasDomain = True Then
				' With a domain, the route is the domain's root content id followed by the path
				' relative to that domain, so the lookup is scoped to that root node.
				route = docRequest.UmbracoDomain.RootContentId.ToString() + DomainHelper.PathRelativeToDomain(docRequest.DomainUri, docRequest.Uri.GetAbsolutePathDecoded())
			Else
				route = docRequest.Uri.GetAbsolutePathDecoded()
			End If

			Return FindContent(docRequest, route)
		End Function


		Public Function FindContent(docRequest As PublishedContentRequest, route As String) As Boolean
			Dim doc As IPublishedContent = docRequest.RoutingContext.UmbracoContext.ContentCache.GetByRoute(route)
			If doc IsNot Nothing Then
				If WebsiteHelper.IsNonNavigatableDocumentType(doc.DocumentTypeAlias) = False Then
					docRequest.PublishedContent = doc
					LogHelper.Debug(Of ContentFinderByNiceUrlWithBlockedDocumentTypes)(String.Format("Got content, id={0}", doc.Id))
				Else
					'A 404 Document type, so set not found
					docRequest.SetIs404()
					LogHelper.Debug(Of ContentFinderByNiceUrlWithBlockedDocumentTypes)(String.Format("Got content, but is is not allowed to be viewed directly, sending 404, id={0}", doc.Id))
				End If

				' True in both branches: a blocked type still ends the search, as a 404, rather
				' than letting a later finder serve the page.
				Return True
			Else
				LogHelper.Debug(Of ContentFinderByNiceUrlWithBlockedDocumentTypes)("No match.")
				Return False
			End If
		End Function

	End Class
End Namespace

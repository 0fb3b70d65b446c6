' Serves the website's configured not-found page with a 404 status when WebsiteHelper returns a
' website whose notFoundPage property holds published content.
Imports Umbraco.Web.Routing
Imports Umbraco.Core
Imports Umbraco.Core.Models
Imports Umbraco.Web
Imports System.Web

Namespace ContentFinder
	Public Class NotFoundContentFinder
		Implements IContentFinder

		Public Function TryFindContent(docRequest As PublishedContentRequest) As Boolean Implements IContentFinder.TryFindContent
			Dim website As IPublishedContent = WebsiteHelper.GetWebsite()

			If website IsNot Nothing Then
				Dim notFoundPage As IPublishedProperty = website.GetProperty("notFoundPage")
				If notFoundPage IsNot Nothing AndAlso notFoundPage.HasValue = True AndAlso TypeOf notFoundPage.Value Is IPublishedContent Then
					docRequest.PublishedContent = TryCast(notFoundPage.Value, IPublishedContent)
					docRequest.SetResponseStatus(404)
				End If
			End If

			' Returns True even when no page was set, so no further finder runs after this one.
			Return True
		End Function
	End Class
End Namespace

Imports Umbraco.Web.Routing
Imports Umbraco.Web
Imports System.Web

Namespace ContentFinder
	Public Class SslRedirector
		Implements IContentFinder

		''' <summary>
		''' Only plain HTTP requests whose root node has requireSSL set to "1" are redirected. All
		''' other requests return False and routing continues.
		''' </summary>
		Public Function TryFindContent(request As PublishedContentRequest) As Boolean Implements IContentFinder.TryFindContent
			'Check if website has forced SSL enabled. If so, check if the current request is done through SSL. If not, redirect the user to a SSL page
			If HttpContext.Current.Request.Url.Scheme <> Uri.UriSchemeHttps Then
				Dim root = WebsiteHelper.GetRootNode(HttpContext.Current.Request.Url.Authority)
				If root IsNot Nothing AndAlso PublishedContentExtensions.GetPropertyValue(root, "requireSSL") = "1" Then
					Dim secureUri = New UriBuilder(HttpContext.Current.Request.Url)
					secureUri.Scheme = Uri.UriSchemeHttps
					secureUri.Port = -1
					request.SetRedirectPermanent(secureUri.ToString())
					Return True
				End If
			End If

			Return False
		End Function
	End Class
End Namespace

' Issues permanent redirects from a key/value table read from ~/Config/redirects.config. The
' Redirects property loads that table once, under a lock, into a shared dictionary that every
' request then reuses. TryFindContent matches the current URL against it and, when the request
' carries a query string, merges that query into the target.
Imports Umbraco.Web.Routing
Imports Umbraco.Core.Models
Imports Umbraco.Web
Imports System.Web
Imports Umbraco.Core
Imports Umbraco.Core.Logging
Imports System.IO
Imports System.Collections.Specialized

Namespace ContentFinder
	Public Class RedirectContentFinder
		Implements IContentFinder


#Region "Member variables"
		''' <summary>
		''' Shared by all instances and built only once; a missing file leaves it empty, and nothing
		''' in this class loads it again.
		''' </summary>
		Private Shared m_redirects As Dictionary(Of String, String)
		Private Shared m_syncLock As New Object
#End Region

		Public Shared ReadOnly Property Redirects() As Dictionary(Of String, String)
			Get
				' Double-checked: the outer test skips the lock once the table is loaded, and the
				' inner test stops a second waiting thread from loading it again.
				If m_redirects Is Nothing Then
					SyncLock m_syncLock
						'Wrote it like this and not as function, to keep all code simple and easy to understand
						If m_redirects Is Nothing Then
							LoadDictionary()
						End If
					End SyncLock
				End If

				Return m_redirects
			End Get
		End Property

		''' <summary>
		''' Loads the redirects-config into the internal dictionary
		''' </summary>
		Private Shared Sub LoadDictionary()
			' Filled before it is published, so a thread that skips the lock never reads it half-built.
			Dim redirects As New Dictionary(Of String, String)()
			Dim redirectsConfig As String = HttpContext.Current.Server.MapPath("~/Config/redirects.config")
			If File.Exists(redirectsConfig) = True Then
				Dim redirectsElement = XElement.Load(redirectsConfig)

				For Each element As XElement In redirectsElement.Elements()
					Dim [key] As XAttribute = element.Attribute("key")
					Dim value As XAttribute = element.Attribute("value")
					If [key] IsNot Nothing AndAlso value IsNot Nothing AndAlso Not String.IsNullOrEmpty([key].Value) AndAlso Not String.IsNullOrEmpty(value.Value) Then
						Dim keyLower As String = [key].Value.ToLower()
						' Keys are lowercased, so two entries that differ only in case collide and
						' the later one wins.
						If Not redirects.ContainsKey(keyLower) Then
							redirects.Add(keyLower, value.Value)
						Else
							redirects(keyLower) = value.Value
						End If
					End If
				Next
			End If
			m_redirects = redirects
		End Sub

		Public Function TryFindContent(contentRequest As PublishedContentRequest) As Boolean Implements IContentFinder.TryFindContent
			Dim requestUri As Uri = HttpContext.Current.Request.Url
			Dim leftPart = requestUri.GetLeftPart(UriPartial.Path)
			Dim pathLower = requestUri.AbsolutePath.ToLower()
			Dim query = requestUri.Query.ToLower()

			Dim found As String = Nothing
			If Not String.IsNullOrEmpty(query) AndAlso Redirects.ContainsKey(leftPart + query) Then
				found = Redirects(leftPart + query)
			ElseIf Not String.IsNullOrEmpty(query) AndAlso Redirects.ContainsKey(pathLower + query) Then
				found = Redirects(pathLower + query)
			ElseIf Redirects.ContainsKey(leftPart) Then
				found = Redirects(leftPart)
			ElseIf Redirects.ContainsKey(pathLower) Then
				found = Redirects(pathLower)
			End If

			If Not String.IsNullOrEmpty(found) Then
				If Not String.IsNullOrEmpty(query) Then
					Dim foundUri As New Uri(WebsiteHelper.ToAbsoluteUrl(found))
					If Not String.IsNullOrEmpty(foundUri.Query) Then
						Dim querystringCollection As NameValueCollection = HttpUtility.ParseQueryString(foundUri.Query)

						' Request parameters overwrite or extend the target's own: a target of
						' /new?b=2 with a request query of ?a=1&b=3 gives /new?b=3&a=1.
						For Each param As String In HttpContext.Current.Request.QueryString.AllKeys
							querystringCollection(param) = HttpContext.Current.Request.QueryString(param)
						Next

						found = foundUri.ToString().Replace(foundUri.Query, "?" & querystringCollection.ToString())

					Else
						' When the target has no query string, the request's query is appended as it
						' stands.
						found += requestUri.Query
					End If

				End If

				' Permanent redirect; returning True ends the search, while False lets later
				' finders handle the request.
				contentRequest.SetRedirectPermanent(found)

				Return True
			End If

			Return False
		End Function
	End Class
End Namespace

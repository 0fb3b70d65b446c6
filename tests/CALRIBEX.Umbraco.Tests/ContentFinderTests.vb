Imports CALRIBEX.Umbraco.ContentFinder

Public Class ContentFinderTests
    Private Shared Sub WriteRedirects(entries As String)
        Dim file As String = HttpRuntime.AppDomainAppPath & "Config/redirects.config"
        If entries Is Nothing Then System.IO.File.Delete(file) Else System.IO.File.WriteAllText(file, "<redirects>" & entries & "</redirects>")
        GetType(RedirectContentFinder).GetField("m_redirects", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    <Fact>
    Public Sub RoutesByUrlAndAnswers404ForABlockedType()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        ' The test expects this document type to be caught by the finder. Its request returns True
        ' and is marked 404 with no content, so the finders after it never run, since the module
        ' stops at the first finder that returns True.
        WebsiteHelper.RegisterNonNavigatableDocumentType("blocked")
        Dim finder As New ContentFinderByNiceUrlWithBlockedDocumentTypes

        Dim about = SiteHost.Route("http://localhost:8080/about/")
        Assert.True(finder.TryFindContent(about))
        Assert.Equal(1051, about.PublishedContent.Id)

        Dim blocked = SiteHost.Route("http://localhost:8080/blocked/")
        Assert.True(finder.TryFindContent(blocked))
        Assert.True(blocked.Is404)
        Assert.Null(blocked.PublishedContent)

        ' An unknown path returns False, which leaves the request to the finders that follow this
        ' one.
        Assert.False(finder.TryFindContent(SiteHost.Route("http://localhost:8080/nothing-here/")))
    End Sub

    <Fact>
    Public Sub RoutesUnderTheRequestsDomainOrWithoutOne()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        Dim finder As New ContentFinderByNiceUrlWithBlockedDocumentTypes

        Dim withoutDomain = SiteHost.Route("http://example.net/about/")
        Assert.True(finder.TryFindContent(withoutDomain))
        Assert.Equal(1051, withoutDomain.PublishedContent.Id)
        Assert.False(finder.TryFindContent(SiteHost.Route("http://127.0.0.1:8080/about/")))
    End Sub

    <Fact>
    Public Sub ServesTheNotFoundPageWith404()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        Dim request = SiteHost.Route("http://localhost:8080/nothing-here/")
        Assert.True(New NotFoundContentFinder().TryFindContent(request))
        Assert.Equal(1059, request.PublishedContent.Id)
        Assert.Equal(404, request.ResponseStatusCode)

        Dim withoutPage = SiteHost.Route("http://127.0.0.1:8080/nothing-here/")
        Assert.True(New NotFoundContentFinder().TryFindContent(withoutPage))
        Assert.Null(withoutPage.PublishedContent)
        Assert.Equal(0, withoutPage.ResponseStatusCode)
    End Sub

    <Fact>
    Public Sub RedirectsPermanentlyFromTheConfigFile()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        ' This is the simplest entry: a path key and a relative target, returned unchanged because
        ' the request has no query.
        WriteRedirects("<add key=""/old"" value=""/new/"" />")
        Dim request = SiteHost.Route("http://localhost:8080/old")
        Assert.True(New RedirectContentFinder().TryFindContent(request))
        Assert.Equal("/new/", request.RedirectUrl)
    End Sub

    <Fact>
    Public Sub LooksUpRedirectsInOrderAndMergesQueries()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        ' These four entries are tried in the order written.
        WriteRedirects("<add key=""http://localhost:8080/page?x=1"" value=""/first"" /><add key=""/PAGE?x=1"" value=""/second"" /><add key=""/page"" value=""/third"" /><add key=""/promo"" value=""/landing?a=1&amp;b=1"" />")
        Dim finder As New RedirectContentFinder
        ' The pairs fix how entries are chosen. The exact URL takes the absolute key. A
        ' differently cased URL skips it and takes /PAGE?x=1. Another query falls to the bare
        ' /page key. The request's query is appended to each target. For /promo it is merged with
        ' the target's own query (a=2 replaces a=1, b=1 stays, c=3 is added), and that target
        ' comes back absolute.
        For Each pair In {({"http://localhost:8080/page?x=1", "/first?x=1"}), ({"http://localhost:8080/Page?X=1", "/second?X=1"}), ({"http://localhost:8080/Page?y=2", "/third?y=2"}), ({"http://localhost:8080/promo?a=2&c=3", "http://localhost:8080/landing?a=2&b=1&c=3"})}
            Dim request = SiteHost.Route(pair(0))
            Assert.True(finder.TryFindContent(request))
            Assert.Equal(pair(1), request.RedirectUrl)
        Next

        ' The cache field was cleared after the file was deleted, so /page no longer matches.
        WriteRedirects(Nothing)
        Assert.False(finder.TryFindContent(SiteHost.Route("http://localhost:8080/page")))
    End Sub

    <Fact>
    Public Sub RedirectsToHttpsWhenTheRootRequiresSsl()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        Dim finder As New SslRedirector
        Dim request = SiteHost.Route("http://127.0.0.1:8080/some/page?a=1")
        Assert.True(finder.TryFindContent(request))
        ' The port 8080 is dropped while the path and query are kept.
        Assert.Equal("https://127.0.0.1/some/page?a=1", request.RedirectUrl)

        Assert.False(finder.TryFindContent(SiteHost.Route("https://127.0.0.1:8080/some/page")))
        ' An https request gives False, and so does a host whose root the test expects not to
        ' require SSL.
        Assert.False(finder.TryFindContent(SiteHost.Route("http://localhost:8080/some/page")))
    End Sub
End Class

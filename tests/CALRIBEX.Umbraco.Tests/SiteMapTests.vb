''' <summary>
''' Requests sitemap.xml through the full pipeline. With Standard, only the home, about, blocked and
''' not-found pages are listed. The folder, which has no template, and the page inside it are left
''' out, and so are the FAQ items and the page with geenIndexatie 1 together with its child. lastmod
''' is the date part of updateDate. A website with geenIndexatie 1 yields no url entries, even when
''' its page has 0.
''' </summary>
Public Class SiteMapTests
    <Fact>
    Public Sub ServesTheSitemapWithoutPagesThatHaveNoTemplateOrGeenIndexatie()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        Dim sitemap As String = SiteHost.Request("http://localhost:8080/sitemap.xml").Body
        Dim locations = XElement.Parse(sitemap).Descendants().Where(Function(e) e.Name.LocalName = "loc").Select(Function(e) e.Value)
        Assert.Equal({"http://localhost:8080/", "http://localhost:8080/about/", "http://localhost:8080/blocked/", "http://localhost:8080/not-found/"}, locations)
        Assert.Contains("<lastmod>2026-01-03</lastmod>", sitemap)
    End Sub

    <Fact>
    Public Sub ServesAnEmptySitemapWhenTheWebsiteHasGeenIndexatie()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load("<website id=""1"" nodeName=""Site"" isDoc=""""><geenIndexatie>1</geenIndexatie><page id=""2"" nodeName=""Start"" template=""1"" isDoc=""""><geenIndexatie>0</geenIndexatie></page></website><domains><domain name=""localhost:8080"" root=""2"" /></domains>")
        Assert.DoesNotContain("<url>", SiteHost.Request("http://localhost:8080/sitemap.xml").Body)
    End Sub
End Class

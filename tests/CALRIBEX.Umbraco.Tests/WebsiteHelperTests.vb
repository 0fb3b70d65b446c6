Imports Examine

''' <summary>
''' Tests for WebsiteHelper that each load a content tree with SiteHost.Load, where needed set the
''' request URL with SiteHost.Context, and then check the helper's results. Each test calls
''' RunInSite first and returns at once when it yields True, so loading and assertions run only when
''' it yields False.
''' </summary>
Public Class WebsiteHelperTests
    <Fact>
    Public Sub AddsTheSearchablePathToEveryIndexedNode()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        Dim fields As New Dictionary(Of String, String) From {{"path", "-1,1050,1100"}, {"searchablePath", "old"}}
        ExamineManager.Instance.IndexProviderCollection("ExternalIndexer").IndexNode(1100, fields)
        ' The comma-separated path becomes each id wrapped in pipes and joined by spaces, and the
        ' previous "old" value is replaced rather than kept.
        Assert.Equal("|-1| |1050| |1100|", fields("searchablePath"))
    End Sub

    <Fact>
    Public Sub FindsContentOfTheGivenTypesUnderANode()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        SiteHost.Context("http://localhost:8080/")
        Assert.Equal({1052, 1058}, WebsiteHelper.GetContent("faqItem").Select(Function(n) n.Id))
        Assert.Equal({1052}, WebsiteHelper.GetContent(WebsiteHelper.GetRootNode().Children.First(), "faqItem").Select(Function(n) n.Id))
        ' Passing a second type widens the match, so node 1053 now appears alongside the faqItem
        ' nodes.
        Assert.Equal({1052, 1053, 1058}, WebsiteHelper.GetContent("faqItem", "blocked").Select(Function(n) n.Id))
        SiteHost.Context("http://example.net/")
        ' A host with no matching domain finds no content at all.
        Assert.Empty(WebsiteHelper.GetContent("faqItem"))

        ' Without an HTTP context, even an explicit start node (1050) yields no matches.
        HttpContext.Current = Nothing
        Assert.Empty(WebsiteHelper.GetContent(New Global.Umbraco.Web.UmbracoHelper().TypedContent(1050), "faqItem"))
    End Sub

    <Fact>
    Public Sub FindsTheSiteOfTheRequestAndBuildsItsUrls()
        If SiteHost.RunInSite(Me) Then Return
        ' The domain points at page 1051, so the request root is 1051 while GetWebsite resolves to
        ' its parent website node, 1050.
        SiteHost.Load("<portal id=""1040"" nodeName=""Portal"" isDoc=""""><website id=""1050"" nodeName=""Home"" isDoc=""""><page id=""1051"" nodeName=""Sub"" isDoc="""" /></website></portal><domains><domain name=""localhost:8080"" root=""1051"" /></domains>")
        SiteHost.Context("http://localhost:8080/x")
        Assert.Equal(1051, WebsiteHelper.GetRootNode().Id)
        Assert.Equal(1050, WebsiteHelper.GetWebsite().Id)
        Assert.Equal("http://localhost:8080/a/b", WebsiteHelper.ToAbsoluteUrl("~/a/b"))
        Assert.Equal("https://other.org/", WebsiteHelper.ToAbsoluteUrl("https://other.org/"))
        Assert.True(WebsiteHelper.IsExternalUrl("http://other.org/"))
        ' Host comparison ignores case, scheme and port, and a relative URL never counts as
        ' external.
        Assert.False(WebsiteHelper.IsExternalUrl("https://LOCALHOST:9999/x"))
        Assert.False(WebsiteHelper.IsExternalUrl("/x"))
    End Sub

    <Fact>
    Public Sub ShowsInNavigationOnlyTemplatedUnhiddenPagesOfNavigatableTypes()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        ' Registering "blocked" must happen before the visibility checks.
        WebsiteHelper.RegisterNonNavigatableDocumentType("blocked")
        Dim helper As New Global.Umbraco.Web.UmbracoHelper
        Assert.Equal({True, False, False, True, False}, {1051, 1053, 1054, 1055, 1056}.Select(Function(id) WebsiteHelper.VisibleInNavigation(helper.TypedContent(id))))
    End Sub
End Class

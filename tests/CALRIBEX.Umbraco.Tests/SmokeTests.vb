Imports System.Web.UI
Imports CALRIBEX.Umbraco.Controls

Public Class SmokeTests
    <Fact>
    Public Sub Smoke()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load("<website id=""1050"" nodeName=""Home"" template=""1"" isDoc=""""><title>Hi</title></website><domains><domain name=""localhost:8080"" root=""1050"" /></domains>")
        SiteHost.Route("http://localhost:8080/", 1050)
        Dim html = SiteHost.Render(Sub(page, form)
                                       form.Controls.Add(New SpamProtector)
                                       page.Controls.Add(New SEOOptimizer With {.Title = "T", .Description = "D"})
                                   End Sub)
        Assert.Contains("ctlEmailAddress", html)
        Assert.Contains("<meta name=""description"" content=""D""", html)
        Dim r = SiteHost.Request("http://localhost:8080/sitemap.xml")
        Assert.Contains("<loc>http://localhost:8080/</loc>", r.Body)
    End Sub
End Class

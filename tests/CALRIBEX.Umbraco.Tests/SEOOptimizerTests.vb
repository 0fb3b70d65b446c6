Imports CALRIBEX.Umbraco.Controls
Imports CALRIBEX.Umbraco.Controls.StructuredData

Public Class SEOOptimizerTests
    ''' <summary>
    ''' Renders a page routed to the about node (1051) with seo added after the form. The whole page
    ''' is returned, not only its head.
    ''' </summary>
    Private Shared Function Head(seo As SEOOptimizer) As String
        SiteHost.Load(SiteHost.Standard)
        SiteHost.Route("http://localhost:8080/about/", 1051)
        Return SiteHost.Render(Sub(page, form) page.Controls.Add(seo))
    End Function

    <Fact>
    Public Sub WritesHeadMetadata()
        If SiteHost.RunInSite(Me) Then Return
        ' DontIndex produces the robots noindex tag. og:title falls back to Title, and og:url is
        ' the requested address, not CanonicalUrl.
        Dim seo As New SEOOptimizer With {.Title = "About", .Description = "Who", .Keywords = "a, b", .CanonicalUrl = "http://localhost:8080/canonical/", .DontIndex = True}
        seo.OpenGraph.Type = OpenGraphContentType.Website
        seo.OpenGraph.Image = "http://localhost:8080/a.jpg"
        Dim html As String = Head(seo)
        Assert.Matches("<title>\s*About\s*</title>", html)
        For Each tag In {"<meta name=""robots"" content=""noindex""", "<link rel=""canonical"" href=""http://localhost:8080/canonical/""", "<meta name=""description"" content=""Who""",
                         "<meta name=""keywords"" content=""a, b""", "<meta name=""og:title"" content=""About""", "<meta name=""og:type"" content=""website""",
                         "<meta name=""og:url"" content=""http://localhost:8080/about/""", "<meta name=""og:image"" content=""http://localhost:8080/a.jpg"""}
            Assert.Contains(tag, html)
        Next
    End Sub

    <Fact>
    Public Sub LeavesOutOpenGraphWithoutTypeAndCanonicalEqualToTheRequest()
        If SiteHost.RunInSite(Me) Then Return
        ' With no OpenGraph type, no og: tags are written. A canonical URL that matches the
        ' request apart from case is left out. With DontIndex unset there is no robots tag.
        Dim html As String = Head(New SEOOptimizer With {.Title = "About", .CanonicalUrl = "HTTP://LOCALHOST:8080/ABOUT/"})
        Assert.DoesNotContain("og:", html)
        Assert.DoesNotContain("canonical", html)
        Assert.DoesNotContain("robots", html)

        Dim seo As New SEOOptimizer With {.Title = "About"}
        seo.OpenGraph.Type = OpenGraphContentType.Website
        ' An explicit OpenGraph title takes precedence over Title.
        seo.OpenGraph.Title = "Shared"
        Assert.Contains("<meta name=""og:title"" content=""Shared""", Head(seo))
    End Sub

    <Fact>
    Public Sub RendersStructuredDataAsJsonLd()
        If SiteHost.RunInSite(Me) Then Return
        ' The name carries a closing script tag to show that the JSON-LD output cannot end its
        ' script element early.
        Dim business As New LocalBusiness With {.Type = LocalBusinessType.Hotel, .Name = "Inn</script>", .Coordinates = New Geo With {.Latitude = 52.1D, .Longitude = 4.3D},
            .Address = New PostalAddress With {.Street = "Quay 1", .City = "Seaside", .Region = "Coast", .PostalCode = "1234", .Country = "NL"}, .Rating = New Rating With {.Rating = 4.5D, .MaxRating = 5D}}
        Dim html As String = Head(New SEOOptimizer With {.StructuredDataObject = business})
        Assert.Contains("<script type=""application/ld+json"">{""@context"":""http://schema.org"",""@type"":""Hotel"",", html)
        Assert.Contains("""name"":""Inn\u003c/script\u003e""", html)
        Assert.Contains("""address"":{""@type"":""PostalAddress"",""streetAddress"":""Quay 1"",""addressLocality"":""Seaside"",""addressRegion"":""Coast"",""postalCode"":""1234"",""addressCountry"":""NL""}", html)
        Assert.Contains("""geo"":{""@type"":""GeoCoordinates"",""latitude"":52.1,""longitude"":4.3}", html)
        ' bestRating is written before ratingValue, and a whole value such as 5 is written as 5.0.
        Assert.Contains("""reviewRating"":{""@type"":""Rating"",""bestRating"":5.0,""ratingValue"":4.5}", html)
    End Sub

    <Fact>
    Public Sub WritesOneEventPerDateEndingADayLaterByDefault()
        If SiteHost.RunInSite(Me) Then Return
        Dim concert As New LocalEvent With {.Name = "Concert", .Location = "Quay", .Address = New PostalAddress With {.City = "Seaside"}}
        ' This date has no end, so its endDate is one day after its start, at the same time of
        ' day.
        concert.Dates.Add(New EventDate(New Date(2026, 6, 5, 10, 0, 0), Nothing))
        ' An end that is given is written unchanged.
        concert.Dates.Add(New EventDate(New Date(2026, 7, 1), New Date(2026, 7, 3)))
        Dim html As String = Head(New SEOOptimizer With {.StructuredDataObject = concert})
        Assert.Contains("""startDate"":""2026-06-05T10:00:00"",""endDate"":""2026-06-06T10:00:00""", html)
        Assert.Contains("""startDate"":""2026-07-01T00:00:00"",""endDate"":""2026-07-03T00:00:00""", html)
        Assert.Contains("""location"":{""@type"":""Place"",""name"":""Quay"",", html)

        ' An event with no dates still writes @graph, as an empty array.
        Assert.Contains("""@graph"":[]", Head(New SEOOptimizer With {.StructuredDataObject = New LocalEvent}))
    End Sub
End Class

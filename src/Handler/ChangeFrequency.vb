' Sitemap change frequencies; Unknown makes SiteMap leave out the changefreq element.
Namespace Handler
    Public Enum ChangeFrequency
        Unknown
        Always
        Hourly
        Daily
        Weekly
        Monthly
        Yearly
        Never
    End Enum
End Namespace

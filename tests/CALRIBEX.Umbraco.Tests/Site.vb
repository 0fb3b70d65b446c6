Imports Umbraco.Core
Imports Umbraco.Web
Imports Umbraco.Web.PublishedCache

''' <summary>
''' Content in the stand-in's file format, and a request for a URL on it.
''' </summary>
Public Module Site
    Public Sub Load(documents As String, Optional extra As String = "")
        Dim file As String = Path.GetTempFileName()
        System.IO.File.WriteAllText(file, "<root id=""-1"">" & documents & extra & "</root>")
        ApplicationContext.Current = New ApplicationContext(PublishedContentCache.Load(file))
    End Sub

    Public Function Request(url As String) As StringWriter
        Dim output As New StringWriter
        Dim uri As New Uri(url)
        HttpContext.Current = New HttpContext(New HttpRequest("", uri.GetLeftPart(UriPartial.Path), uri.Query.TrimStart("?"c)), New HttpResponse(output))
        UmbracoContext.EnsureContext(New HttpContextWrapper(HttpContext.Current), ApplicationContext.Current)
        Return output
    End Function
End Module

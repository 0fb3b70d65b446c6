''' <summary>
''' Checks how TemplateContext reads the fields of the page a request is routed to: text and its
''' formatting, lists, dates, colours, links, node pickers and media images. It also checks which
''' answers empty fields give and which exceptions missing fields or unsupported property editors
''' raise. Each test loads Fields and routes to page 1 through Page, then asserts on a context bound
''' to that page. Image URLs are checked for their crop, max and quality parameters and for srcset
''' widths.
''' </summary>
Public Class TemplateContextTests
    ''' <summary>
    ''' internal picks node 2, whose URL is /child/. nodes names 2, 99 and 3, and 99 matches no
    ''' node. photo picks media 10, a cropper with a square crop; banner is a cropper value itself;
    ''' gallery picks 10 and 11, and 11 is an upload field with no crops.
    ''' </summary>
    Private Const Fields As String = "
<page id=""1"" nodeName=""Page"" template=""1"" isDoc=""""><text>Plain</text><empty></empty><formatted>a [b]
c [b]</formatted><list>[""x"", """", ""y""]</list><date>2026-03-04</date><check>1</check><color>ffffff</color>
  <link>www.example.org</link><internal editor=""Umbraco.ContentPicker2"">2</internal><params>a=1</params><newWindow>1</newWindow><doc>/files/a.pdf</doc><tel>tel:1</tel><mail>MAILTO:a@b.c</mail><http>http://a.b</http><https>HTTPS://a.b</https><nodes>2,99,3</nodes>
  <photo editor=""Umbraco.MediaPicker2"">10</photo><banner editor=""Umbraco.ImageCropper"">{""src"": ""/m/c.jpg"", ""crops"": [{""alias"": ""wide"", ""width"": 300, ""height"": 100}]}</banner>
  <upload editor=""Umbraco.UploadField"">/m/d.jpg</upload><gallery editor=""Umbraco.MultipleMediaPicker"">10,11</gallery>
  <child id=""2"" nodeName=""Child"" urlName=""child"" isDoc="""" /><other id=""3"" nodeName=""Other"" isDoc="""" />
</page>
<media><Image id=""10"" isDoc=""""><umbracoFile editor=""Umbraco.ImageCropper"">{""src"": ""/m/a.jpg"", ""crops"": [{""alias"": ""square"", ""width"": 100, ""height"": 100}]}</umbracoFile></Image>
<Image id=""11"" isDoc=""""><umbracoFile editor=""Umbraco.UploadField"">/m/b.jpg</umbracoFile></Image></media>"

    Private Shared Function Page() As TemplateContext
        SiteHost.Load(Fields)
        SiteHost.Route("http://localhost:8080/", 1)
        ' A context created with no argument reads the page that Route assigned.
        Return New TemplateContext
    End Function

    <Fact>
    Public Sub ReadsTheFieldsOfTheAssignedPage()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        Assert.Equal("Plain", context.GetText("text"))
        Assert.Equal("none", context.GetText("empty", "none"))
        ' Square brackets become spans and the line break inside the value becomes a br tag.
        Assert.Equal("a <span>b</span><br>c <span>b</span>", CStr(context.GetFormattedText("formatted")))
        ' Empty entries of the JSON array are dropped, so three entries give two.
        Assert.Equal({"x", "y"}, context.GetTextArray("list"))
        Assert.Equal(New Date(2026, 3, 4), context.GetDate("date").Value)
        Assert.True(context.IsChecked("check"))
        Assert.Equal("#ffffff", context.GetColor("color"))
        ' The one-argument form answers a Boolean, true for white. The form that takes content
        ' returns the luminance itself, 1.0 for white.
        Assert.True(context.GetLuminance("color"))
        Assert.Equal(1.0, context.GetLuminance(context.Content, "color"), 3)
        ' A bare host gets an http prefix. When the link field is empty, the internal node's URL
        ' is used instead.
        Assert.Equal("http://www.example.org", context.GetLinkUrl("link", "internal"))
        Assert.Equal("/child/", context.GetLinkUrl("empty", "internal"))
        ' The params field is appended as the query string.
        Assert.Equal("/child/?a=1", context.GetInteralLinkUrl("internal", "params"))
        Assert.Equal("_blank", context.GetLinkTarget("newWindow"))
        Assert.Equal("/files/a.pdf", context.GetDocumentUrl("doc"))
        Assert.Equal(2, context.GetNode("internal").Id)
        ' Node 99 does not exist and is skipped, leaving 2 and 3 in their given order.
        Assert.Equal({2, 3}, context.GetNodes("nodes").Select(Function(n) n.Id))
        Assert.Equal(3, context.GetChildByDocumentType("other").Id)
        ' An empty element still counts as a field, but not as a value.
        Assert.True(context.HasValue("text") AndAlso context.HasField("empty") AndAlso Not context.HasValue("empty") AndAlso Not context.HasField("nope"))
        Assert.Equal(1, New TemplateContext(3).ItemIndex)
        Dim element As Controls.IPageElement = New TemplateContext
        ' Through the IPageElement interface, SetNode re-points the context's Content to node 2.
        element.SetNode(context.GetNode("internal"))
        Assert.Equal(2, DirectCast(element, TemplateContext).Content.Id)
    End Sub

    <Fact>
    Public Sub NamesTheAvailablePropertiesForAMissingField()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        Dim missing = Assert.Throws(Of Exception)(Function() context.GetText("nope"))
        ' The message names the field and the page address, then lists the page's properties in
        ' document order.
        Assert.StartsWith("Invalid fieldname nope in http://localhost:8080/. Available properties are text, empty, formatted, list,", missing.Message)
        Assert.Throws(Of Exception)(Function() context.GetColor("nope"))
        Assert.Throws(Of Exception)(Function() context.GetImageUrl("nope", 1, 1))
    End Sub

    <Fact>
    Public Sub AnswersEmptyFieldsWithTheirDefaults()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        Assert.Equal("", context.GetText("empty"))
        Assert.Equal("", context.GetColor("empty"))
        ' Document URLs fall back to a hash sign, while the other string readers fall back to an
        ' empty string.
        Assert.Equal("#", context.GetDocumentUrl("empty"))
        Assert.Equal("", context.GetInteralLinkUrl("empty"))
        Assert.Equal("", context.GetUrl("empty"))
        Assert.Null(context.GetDate("empty"))
        Assert.Empty(context.GetNodes("empty"))
        Assert.Empty(context.GetTextArray("empty"))
        Assert.Equal(0, context.GetImageCount("empty"))
    End Sub

    <Fact>
    Public Sub RejectsImagesFromAnUnknownPropertyEditor()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        ' A plain text field is not an image editor.
        Assert.Throws(Of NotImplementedException)(Function() context.GetOriginalImageUrl("text"))
        ' Max dimensions are refused for an upload field on the page itself, even though media 11,
        ' also an upload field, works through the gallery.
        Assert.Throws(Of NotImplementedException)(Function() context.GetImageUrlByMaxDimensions("upload", 10, 10))
        ' A multiple-image call on the single media picker is refused.
        Assert.Throws(Of NotImplementedException)(Function() context.GetImageUrls("photo", 10, 10))
    End Sub

    <Fact>
    Public Sub FormatsTextAndPrefixesUrls()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        ' An unmatched opening bracket is left as written.
        Assert.Equal("<span>a</span> and <span>a</span><br>[b", CStr(context.FormatText("[a] and [a]" & Environment.NewLine & "[b")))
        ' tel, mailto, http and https values are kept in their original case. Only the bare host
        ' gets http prepended.
        Assert.Equal({"tel:1", "MAILTO:a@b.c", "http://a.b", "HTTPS://a.b", "http://www.example.org"}, {"tel", "mail", "http", "https", "link"}.Select(AddressOf context.GetUrl))
    End Sub

    <Fact>
    Public Sub BuildsImageUrlsThroughTheCropperAndTheMediaPickers()
        If SiteHost.RunInSite(Me) Then Return
        Dim context = Page()
        Assert.Equal("/m/a.jpg", context.GetOriginalImageUrl("photo"))
        ' A cropper value gains quality=80 even for its original, while the media-picked original
        ' comes back bare.
        Assert.Equal("/m/c.jpg?quality=80", context.GetOriginalImageUrl("banner"))
        Assert.Equal("/m/a.jpg?mode=crop&width=100&height=100&quality=80", context.GetImageUrl("photo", "square"))
        Assert.Equal("/m/c.jpg?mode=crop&width=300&height=100&quality=80", context.GetImageUrl("banner", "wide"))
        Assert.Equal("/m/a.jpg?mode=crop&width=40&height=30&quality=80", context.GetImageUrl("photo", 40, 30))
        Assert.Equal("/m/c.jpg?mode=max&width=80&height=80&quality=80", context.GetImageUrlByMaxDimensions("banner", 80, 80))
        Assert.Equal("/m/a.jpg?mode=max&width=80&height=80&quality=80", context.GetImageUrlByMaxDimensions("photo", 80, 80))
        Assert.Equal({"/m/a.jpg", "/m/b.jpg"}, context.GetOriginalImageUrls("gallery"))
        Assert.Equal({"/m/a.jpg?mode=crop&width=20&height=20&quality=80", "/m/b.jpg?mode=crop&width=20&height=20&quality=80"}, context.GetImageUrls("gallery", 20, 20))
        ' Only media 10 has a square crop, so the upload-field image yields Nothing in its place.
        Assert.Equal({"/m/a.jpg?mode=crop&width=100&height=100&quality=80", Nothing}, context.GetImageUrls("gallery", "square"))
        Assert.Equal({"/m/a.jpg?mode=max&width=9&height=9&quality=80", "/m/b.jpg?mode=max&width=9&height=9&quality=80"}, context.GetImageUrlsByMaxDimensions("gallery", 9, 9))
        Assert.Equal(2, context.GetImageCount("gallery"))
    End Sub

    <Fact>
    Public Sub SizesTheImageSetByTheRatio()
        If SiteHost.RunInSite(Me) Then Return
        ' Each width keeps the 1200:800 ratio. For 500, 500 × 800 / 1200 = 333.3, written as 334,
        ' so the height is rounded up. Entries are joined by a comma and carry a w width
        ' descriptor.
        Assert.Equal("/m/c.jpg?mode=crop&width=1200&height=800&quality=80 1200w, /m/c.jpg?mode=crop&width=500&height=334&quality=80 500w",
                     Page().GetImageUrlSet("banner", 1200, 800, 500))
    End Sub
End Class

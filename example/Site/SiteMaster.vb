Imports System.Text
Imports System.Web.UI.WebControls
Imports CALRIBEX.Umbraco.Controls.StructuredData
Imports Umbraco.Core.Models

''' <summary>
''' The site's one master page: fills its controls from the page's content node.
''' </summary>
Public Class SiteMaster
    Inherits ContentMasterPage

    ''' <summary>
    ''' Sets every control's values first and calls the base DataBind last, so the controls bind
    ''' with them; each FindControl result is cast with DirectCast, so a missing or differently
    ''' typed control makes this method throw.
    ''' </summary>
    Public Overrides Sub DataBind()
        Dim seo = DirectCast(FindControl("Seo"), SEOOptimizer)
        seo.Title = TemplateContext.GetText("title", Model.Name)
        seo.Description = TemplateContext.GetText("description")
        seo.Keywords = TemplateContext.GetText("keywords")
        seo.CanonicalUrl = Model.UrlAbsolute()
        seo.DontIndex = TemplateContext.IsChecked("geenIndexatie")
        seo.OpenGraph.Type = OpenGraphContentType.Website
        ' The Open Graph image is set only when the page has an ogImage field, and it is made
        ' absolute from the image's original URL.
        If TemplateContext.HasField("ogImage") Then seo.OpenGraph.Image = WebsiteHelper.ToAbsoluteUrl(TemplateContext.GetOriginalImageUrl("ogImage"))
        If Model.DocumentTypeAlias = "website" Then
            ' The business entry has a fixed rating of 4.5 out of 5 and the price range "$".
            ' Coordinates are parsed with the invariant culture, so "52.37" gives 52.37 on any
            ' server. A comma counts as a group separator, so "52,37" gives 5237, and text that is
            ' not a number throws.
            seo.StructuredDataObject = New LocalBusiness With {.Type = LocalBusinessType.TouristAttraction, .Name = seo.Title, .Url = seo.CanonicalUrl,
                .Phone = TemplateContext.GetText("phone"), .PriceRange = "$",
                .Address = New PostalAddress With {.Street = TemplateContext.GetText("street"), .City = TemplateContext.GetText("city"), .PostalCode = TemplateContext.GetText("postalCode"), .Country = TemplateContext.GetText("country")},
                .Coordinates = New Geo With {.Latitude = Decimal.Parse(TemplateContext.GetText("latitude"), Globalization.CultureInfo.InvariantCulture), .Longitude = Decimal.Parse(TemplateContext.GetText("longitude"), Globalization.CultureInfo.InvariantCulture)},
                .Rating = New Rating With {.Rating = 4.5D, .MaxRating = 5D}}
        ElseIf Model.DocumentTypeAlias = "eventPage" Then
            Dim concert As New LocalEvent With {.Name = seo.Title, .Url = seo.CanonicalUrl, .Description = seo.Description, .Location = TemplateContext.GetText("location"),
                .Address = New PostalAddress With {.Street = TemplateContext.GetText("street"), .City = TemplateContext.GetText("city")}}
            ' Only the start date is unwrapped with .Value, so an event page without a start date
            ' throws here, while the end date may be left empty.
            concert.Dates.Add(New EventDate(TemplateContext.GetDate("startDate").Value, TemplateContext.GetDate("endDate")))
            seo.StructuredDataObject = concert
        End If

        If IsPostBack Then
            DirectCast(FindControl("PostResult"), Literal).Text = If(SpamProtector.Current.IsHumanPost, "Thank you, human.", "Not a human post.")
        End If

        DirectCast(FindControl("Json"), EmbeddedJsonObject).DataSource = New With {.id = Model.Id, .name = Model.Name, .url = Model.Url}

        Dim builder = DirectCast(FindControl("Builder"), DynamicContentBuilder)
        ' Banner nodes render through Banner.ascx, and the string given as DataSource is what each
        ' Banner shows beside its text.
        builder.RegisterPageElement("banner", "~/usercontrols/Banner.ascx")
        builder.DataSource = "Registered for banner"
        builder.SetContent(Model)

        Dim faq = WebsiteHelper.GetContent("faqItem").Select(Function(n) New FAQItem(TemplateContext.GetText(n, "question"), TemplateContext.GetText(n, "answer"))).ToList()
        DirectCast(FindControl("Faq"), TemplatedListControl).DataSource = faq
        Dim mixed = DirectCast(FindControl("Mixed"), DynamicTemplatedListControl)
        mixed.AddTemplate(GetType(FAQItem), "~/usercontrols/FaqTemplate.ascx")
        ' faq.First() throws when no faqItem content exists, so the mixed list needs at least one.
        ' The Teaser gets its template from the assembly's Template attribute in Templates.vb, and
        ' the 42 has no template registered here.
        mixed.DataSource = New Object() {faq.First(), New Teaser With {.Text = "Teaser from the template group"}, 42}

        If TemplateContext.HasField("featured") Then DirectCast(FindControl("Renderer"), PublishedContentRenderer).Model = TemplateContext.GetNode("featured")

        Dim navigation As New StringBuilder
        For Each node In WebsiteHelper.GetRootNode().Children.Where(AddressOf WebsiteHelper.VisibleInNavigation)
            ' Node names are HTML-encoded, but URLs are written as given.
            navigation.AppendFormat("<a href=""{0}"">{1}</a> ", node.Url, HttpUtility.HtmlEncode(node.Name))
        Next
        DirectCast(FindControl("Navigation"), Literal).Text = navigation.ToString()

        MyBase.DataBind()
    End Sub
End Class

''' <summary>
''' Shows the current page's title through its own TemplateContext.
''' </summary>
Public Class Footer
    Inherits ContentUserControl

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<footer>{0} &middot; <a href=""{1}"">home</a></footer>", HttpUtility.HtmlEncode(TemplateContext.GetText("title")), WebsiteHelper.ToAbsoluteUrl())
    End Sub
End Class

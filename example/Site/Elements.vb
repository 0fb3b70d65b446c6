Imports System.Web.UI.WebControls

''' <summary>
''' A text element: heading, formatted body, date, colour and a link.
''' </summary>
Public Class TextBlock
    Inherits PageElement

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<div class=""text-block"" data-index=""{0}"" data-light=""{1}"" style=""border-color:{2}"">", ItemIndex, TemplateContext.GetLuminance("color"), TemplateContext.GetColor("color"))
        writer.Write("<h2>{0}</h2><p>{1}</p>", HttpUtility.HtmlEncode(TemplateContext.GetText("heading")), TemplateContext.GetFormattedText("body"))
        writer.Write("<time>{0:yyyy-MM-dd}</time>", TemplateContext.GetDate("date"))
        writer.Write("<a href=""{0}"" target=""{1}"">link</a></div>", TemplateContext.GetLinkUrl("externalLink", "internalLink"), TemplateContext.GetLinkTarget("newWindow"))
    End Sub
End Class

''' <summary>
''' An image element: a media picker, an image cropper and a multiple media picker.
''' </summary>
Public Class ImageBlock
    Inherits PageElement

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<img src=""{0}"" data-original=""{1}"" srcset=""{2}"" alt="""">", TemplateContext.GetImageUrl("photo", 400, 300), TemplateContext.GetOriginalImageUrl("photo"), TemplateContext.GetImageUrlSet("photo", 1200, 800, 600, 300))
        writer.Write("<img src=""{0}"" data-max=""{1}"" data-original=""{2}"" alt="""">", TemplateContext.GetImageUrl("banner", "wide"), TemplateContext.GetImageUrlByMaxDimensions("banner", 800, 800), TemplateContext.GetOriginalImageUrl("banner"))
        writer.Write("<p class=""gallery"" data-count=""{0}"">", TemplateContext.GetImageCount("gallery"))
        For Each url In TemplateContext.GetImageUrls("gallery", 200, 200)
            writer.Write("<img src=""{0}"" alt="""">", url)
        Next
        writer.Write("</p>")
    End Sub
End Class

''' <summary>
''' Renders its child nodes through their macros.
''' </summary>
Public Class Section
    Inherits PageElementContainer

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<section><h3>{0}</h3>", HttpUtility.HtmlEncode(TemplateContext.Content.Name))
        MyBase.Render(writer)
        writer.Write("</section>")
    End Sub
End Class

''' <summary>
''' A section whose child nodes are not rendered.
''' </summary>
Public Class ClosedSection
    Inherits Section
    Implements IPageEndElement
End Class

''' <summary>
''' A section that renders the nodes picked in its items field.
''' </summary>
Public Class PickedSection
    Inherits PageElementContainerByNodePicker

    Protected Overrides ReadOnly Property SubNodesPropertyName As String
        Get
            Return "items"
        End Get
    End Property
End Class

''' <summary>
''' Registered for banner nodes; shows the builder's data source beside the node's text.
''' </summary>
Public Class Banner
    Inherits DataBoundPageElement(Of String)

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<aside class=""banner"">{0}: {1}</aside>", HttpUtility.HtmlEncode(TemplateContext.GetText("text")), HttpUtility.HtmlEncode(DataSource))
    End Sub
End Class

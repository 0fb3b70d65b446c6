Imports CALRIBEX.Umbraco.Attribute

<Assembly: Template("Teasers", GetType(Example.Teaser), "~/usercontrols/TeaserTemplate.ascx")>

''' <summary>
''' A list item shown through the Teasers template group.
''' </summary>
Public Class Teaser
    Public Property Text As String
End Class

Public Class FaqTemplate
    Inherits Template(Of FAQItem)

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' Question is encoded but Answer is written as is, so markup stored in an answer reaches
        ' the page as HTML.
        writer.Write("<dt data-index=""{0}"">{1}</dt><dd>{2}</dd>", ItemIndex, HttpUtility.HtmlEncode(DataSource.Question), DataSource.Answer)
    End Sub
End Class

Public Class TeaserTemplate
    Inherits Template(Of Teaser)

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        writer.Write("<p class=""teaser"">{0}</p>", HttpUtility.HtmlEncode(DataSource.Text))
    End Sub
End Class

Public Class DefaultTemplate
    Inherits Template

    Protected Overrides Sub Render(writer As HtmlTextWriter)
        ' DataSource is untyped here; HtmlEncode takes any object through its string form, so the
        ' integer 42 prints as 42.
        writer.Write("<p class=""default-template"">{0}</p>", HttpUtility.HtmlEncode(DataSource))
    End Sub
End Class

Imports CALRIBEX.Umbraco.Controls

Public Class PageElementTests
    Private Const Elements As String = "
<page id=""1"" nodeName=""Page"" template=""1"" isDoc=""""><pageContent id=""2"" nodeName=""Content"" isDoc="""">
  <el id=""3"" nodeName=""A"" isDoc="""" />
  <quote id=""4"" nodeName=""Q"" isDoc="""" />
  <box id=""5"" nodeName=""Box"" isDoc=""""><el id=""6"" nodeName=""B"" isDoc="""" /><el id=""16"" nodeName=""B2"" isDoc="""" /></box>
  <endBox id=""7"" nodeName=""End"" isDoc=""""><el id=""8"" nodeName=""Hidden"" isDoc="""" /></endBox>
  <picker id=""9"" nodeName=""Picker"" isDoc=""""><items>16,3</items></picker>
  <group id=""10"" nodeName=""Group"" isDoc=""""><el id=""11"" nodeName=""C"" isDoc="""" /></group>
  <boundBox id=""12"" nodeName=""BoundBox"" isDoc=""""><bound id=""13"" nodeName=""D"" isDoc="""" /></boundBox>
  <registered id=""14"" nodeName=""R"" isDoc="""" />
</pageContent></page>
<macros><macro alias=""el"" control=""CALRIBEX.Umbraco.Tests.TestElement, CALRIBEX.Umbraco.Tests"" /><macro alias=""box"" control=""CALRIBEX.Umbraco.Tests.TestContainer, CALRIBEX.Umbraco.Tests"" />
<macro alias=""endBox"" control=""CALRIBEX.Umbraco.Tests.TestEndContainer, CALRIBEX.Umbraco.Tests"" /><macro alias=""picker"" control=""CALRIBEX.Umbraco.Tests.TestPicker, CALRIBEX.Umbraco.Tests"" />
<macro alias=""boundBox"" control=""CALRIBEX.Umbraco.Tests.TestBoundContainer, CALRIBEX.Umbraco.Tests"" /><macro alias=""bound"" control=""CALRIBEX.Umbraco.Tests.TestBound, CALRIBEX.Umbraco.Tests"" /></macros>"

    ''' <summary>
    ''' Loads this content, routes the request to page 1 and renders a page. The builder and the
    ''' optional renderer go into the page after the form, so their output follows the closing form
    ''' tag that the assertions anchor on.
    ''' </summary>
    Private Shared Function Render(builder As DynamicContentBuilder, Optional renderer As PublishedContentRenderer = Nothing) As String
        SiteHost.Load(Elements)
        SiteHost.Route("http://localhost:8080/", 1)
        Return SiteHost.Render(Sub(page, form)
                                   ' The expected output holds the children of the node with this
                                   ' alias, not the page node itself.
                                   builder.RootNodeAlias = "pageContent"
                                   page.Controls.Add(builder)
                                   If renderer IsNot Nothing Then page.Controls.Add(renderer)
                               End Sub)
    End Function

    <Fact>
    Public Sub BuildsThePageFromItsContentNodes()
        ' Outside the site's domain, RunInSite has already run this same method inside that
        ' domain, so the outer call stops here.
        If SiteHost.RunInSite(Me) Then Return
        ' The data source reaches the data-bound elements, which show it as D:ds and R:ds.
        Dim builder As New DynamicContentBuilder With {.DataSource = "ds"}
        builder.RegisterPageElement("Registered", "~/tests/registered.ascx")
        Dim renderer As New PublishedContentRenderer
        Dim html As String = Render(builder, renderer)
        ' Set only after the page has rendered. Node 13, rendered alone, gets no data source, so
        ' nothing follows the colon in the asserted text.
        renderer.Model = New Global.Umbraco.Web.UmbracoHelper().TypedContent(13)
        Dim rendered As New StringWriter
        renderer.RenderControl(New Web.UI.HtmlTextWriter(rendered))

        ' The picker lists 16,3, so B2 renders before A. endBox, an end element, renders its box
        ' but none of its children. group has no macro, yet its child C still renders.
        Assert.Contains("</form><el A:0><span style=""color:red"">Cannot find template for quote</span><box Box><el B:0><el B2:1></box><box End></box><el B2:1><el A:0><el C:0><bound D:ds><bound R:ds>", html)
        Assert.Equal("<bound D:>", rendered.ToString())
        ' Eight direct children of pageContent are counted, including quote, which has no
        ' template.
        Assert.Equal(8, builder.ItemCount)
    End Sub

    <Fact>
    Public Sub StopsAtMaxAmountOfElementsAndAtAnEndElement()
        If SiteHost.RunInSite(Me) Then Return
        ' With a maximum of 3, the output stops after the third direct child, the box, whose own
        ' children B and B2 still render. A builder that is itself an end element builds nothing
        ' at all.
        Assert.EndsWith("</form><el A:0><span style=""color:red"">Cannot find template for quote</span><box Box><el B:0><el B2:1></box>", Render(New DynamicContentBuilder With {.MaxAmountOfElements = 3}))
        Assert.EndsWith("</form>", Render(New TestEndBuilder))
    End Sub

    <Fact>
    Public Sub MasterPagesBindOnceAndUserControlsReadTheirOwnContext()
        If SiteHost.RunInSite(Me) Then Return
        SiteHost.Load(SiteHost.Standard)
        ' Template 1 is Inner.master nested in Outer.master, both CountingMaster. One bind per
        ' master shows as bound 1, and the footer user control reads the title field of the about
        ' page.
        Dim html As String = SiteHost.Request("http://localhost:8080/about/").Body
        Assert.Contains("[About Us bound 1]", html)
        Assert.DoesNotContain("bound 2", html)
        Assert.Contains("<footer>About title &middot;", html)
    End Sub
End Class

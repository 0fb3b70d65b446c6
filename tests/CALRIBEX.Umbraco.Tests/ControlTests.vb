Imports CALRIBEX.Umbraco.Controls

Public Class ControlTests
    ''' <summary>
    ''' Each call reloads the standard site and builds a request for /about/ with the given method
    ''' and form body. It then returns the HTML of the page that the build callback filled.
    ''' </summary>
    Private Shared Function Render(build As Action(Of Web.UI.Page, Web.UI.Control), Optional method As String = "GET", Optional body As String = "") As String
        SiteHost.Load(SiteHost.Standard)
        SiteHost.Context("http://localhost:8080/about/", method, body)
        Return SiteHost.Render(build)
    End Function

    <Fact>
    Public Sub AddsAHoneypotThatTellsAFilledPostApart()
        If SiteHost.RunInSite(Me) Then Return
        Dim html As String = Render(Sub(page, form) form.Controls.Add(New SpamProtector))
        ' The honeypot field is placed 50 pixels above the top of the viewport.
        Assert.Contains("<input name=""ctlEmailAddress"" id=""ctlEmailAddress"" style=""position:fixed;top:-50px;"" />", html)

        ' The postback replays the __EVENTVALIDATION value from the first render, URL-encoded,
        ' with an empty __EVENTTARGET. The honeypot value is appended by each call below.
        Dim post As String = "__EVENTTARGET=&__EVENTVALIDATION=" & HttpUtility.UrlEncode(Text.RegularExpressions.Regex.Match(html, "__EVENTVALIDATION"" value=""([^""]*)").Groups(1).Value) & "&ctlEmailAddress="
        Render(Sub(page, form) form.Controls.Add(New SpamProtector), "POST", post & "bot%40example.org")
        Assert.False(SpamProtector.Current.IsHumanPost)
        Render(Sub(page, form) form.Controls.Add(New SpamProtector), "POST", post)
        Assert.True(SpamProtector.Current.IsHumanPost)
    End Sub

    <Fact>
    Public Sub EmbedsItsDataSourceAsJson()
        If SiteHost.RunInSite(Me) Then Return
        Dim html As String = Render(Sub(page, form) page.Controls.Add(New EmbeddedJsonObject With {.ID = "data", .DataSource = New With {.id = 1, .name = "a</script>"}}))
        Assert.Contains("<script type=""application/json"" id=""data"">{""id"":1,""name"":""a\u003c/script\u003e""}</script>", html)
    End Sub

    <Fact>
    Public Sub RendersEachItemThroughTheTemplate()
        If SiteHost.RunInSite(Me) Then Return
        Dim items = {New FAQItem("Open?", "Every <b>day</b>."), New FAQItem("Parking?", "At the station.")}
        Dim html As String = Render(Sub(page, form) page.Controls.Add(New TemplatedListControl With {.TemplateLocation = "~/usercontrols/FaqTemplate.ascx", .DataSource = items}))
        ' Each item goes through the same user control, and data-index counts from 0.
        Assert.Contains("<dt data-index=""0"">Open?</dt><dd>Every <b>day</b>.</dd><dt data-index=""1"">Parking?</dt><dd>At the station.</dd>", html)
    End Sub

    <Fact>
    Public Sub PicksATemplatePerItemTypeInOrder()
        If SiteHost.RunInSite(Me) Then Return
        Dim list As New DynamicTemplatedListControl With {.TemplateGroupName = "TESTGROUP", .DefaultTemplateLocation = "~/tests/default.ascx"}
        list.AddTemplate(GetType(TestTeaser), "~/tests/exact.ascx")
        list.AddTemplate(GetType(ValueType), "~/tests/base.ascx")
        ' The items are traced in order. TestTeaser has its exact template. 7 (Integer) takes the
        ' TESTGROUP template ahead of the ValueType entry. 8L (Long) falls to the ValueType entry.
        ' "text" gets the default template. Nothing renders nothing, which is why ItemCount is 4
        ' and not 5.
        list.DataSource = New Object() {New TestTeaser, 7, 8L, "text", Nothing}
        Dim inGroup As New DynamicTemplatedListControl With {.TemplateGroupName = "TESTGROUP", .DataSource = {New TestSubTeaser}}
        Dim html As String = Render(Sub(page, form)
                                        page.Controls.Add(list)
                                        page.Controls.Add(inGroup)
                                    End Sub)
        ' Both lists were added to the page, not the form, so their output follows </form>.
        Assert.Contains("</form>[exact=teaser][group=7][base=8][default=text][group=teaser]", html)
        Assert.Equal(4, list.ItemCount)
    End Sub

    <Fact>
    Public Sub MatchesTemplateGroupsRegardlessOfCaseKeepingTheFirstAttribute()
        If SiteHost.RunInSite(Me) Then Return
        Dim first = GetType(TestTeaser).Assembly.GetCustomAttributes(Of Attribute.TemplateAttribute).First()
        ' The group name matches regardless of case, and the first TemplateAttribute that the
        ' assembly lists for the type wins. An unknown group gives Nothing.
        Assert.Equal(first.Location, WebsiteHelper.GetTemplate("tEsTgRoUp", GetType(TestTeaser)))
        Assert.True(WebsiteHelper.HasTemplate("testgroup", GetType(TestTeaser), True))
        Assert.Null(WebsiteHelper.GetTemplate("othergroup", GetType(TestTeaser)))
    End Sub
End Class

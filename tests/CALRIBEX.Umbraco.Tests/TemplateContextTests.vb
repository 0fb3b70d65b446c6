Public Class TemplateContextTests
    <Fact>
    Public Sub ReadsFieldsOfANode()
        Site.Load("<page id=""1"" nodeName=""Home"" isDoc=""""><title>Hi [there]</title><color>ff0000</color><show>1</show></page>")
        Dim context As New TemplateContext(1)
        Assert.Equal("Hi <span>there</span>", context.GetFormattedText("title"))
        Assert.Equal("#ff0000", context.GetColor("color"))
        Assert.True(context.IsChecked("show"))
        Assert.Throws(Of Exception)(Function() context.GetText("subtitle"))
    End Sub
End Class

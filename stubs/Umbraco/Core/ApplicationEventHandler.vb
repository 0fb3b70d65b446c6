' Stand-in for the Umbraco 7 host: the start-up handlers that the application calls once started.
Namespace Umbraco.Core

    Public MustInherit Class ApplicationEventHandler
        Protected Overridable Sub ApplicationStarted(umbracoApplication As UmbracoApplicationBase, applicationContext As ApplicationContext)
        End Sub

        Friend Sub OnApplicationStarted(umbracoApplication As UmbracoApplicationBase, applicationContext As ApplicationContext)
            ApplicationStarted(umbracoApplication, applicationContext)
        End Sub
    End Class

    Public MustInherit Class UmbracoApplicationBase
        Inherits HttpApplication
    End Class

End Namespace

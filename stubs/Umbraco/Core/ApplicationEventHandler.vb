' Stand-in for the Umbraco 7 host: the application start, which loads the content, calls the
' start-up handlers of the site's assemblies and fills the search index.
Imports System.Reflection
Imports System.Web.Compilation
Imports Examine
Imports Umbraco.Web.PublishedCache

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

        Protected Sub Application_Start(sender As Object, e As EventArgs)
            Start(Server.MapPath("~/App_Data/umbraco.config"), BuildManager.GetReferencedAssemblies().Cast(Of Assembly)())
        End Sub

        ''' <summary>
        ''' Loads the content file, calls ApplicationStarted on each ApplicationEventHandler in the
        ''' assemblies that reference this one, then has the ExternalIndexer index every document.
        ''' </summary>
        Public Sub Start(contentFile As String, assemblies As IEnumerable(Of Assembly))
            Dim cache As PublishedContentCache = PublishedContentCache.Load(contentFile)
            ApplicationContext.Current = New ApplicationContext(cache)
            For Each assembly In assemblies.Where(Function(a) a.GetReferencedAssemblies().Any(Function(r) r.Name = GetType(ApplicationEventHandler).Assembly.GetName().Name))
                For Each handlerType In assembly.GetTypes().Where(Function(t) t.IsSubclassOf(GetType(ApplicationEventHandler)) AndAlso Not t.IsAbstract)
                    DirectCast(Activator.CreateInstance(handlerType), ApplicationEventHandler).OnApplicationStarted(Me, ApplicationContext.Current)
                Next
            Next
            Dim indexer As IndexProvider = ExamineManager.Instance.IndexProviderCollection("ExternalIndexer")
            indexer.Documents.Clear()
            For Each node In cache.Documents
                Dim fields As New Dictionary(Of String, String) From {{"id", node.Id.ToString()}, {"nodeName", node.Name}, {"nodeTypeAlias", node.DocumentTypeAlias}, {"path", node.Path}}
                For Each [property] In node.Properties
                    fields([property].PropertyTypeAlias) = CStr([property].DataValue)
                Next
                indexer.IndexNode(node.Id, fields)
            Next
        End Sub
    End Class

End Namespace

Namespace Umbraco.Web

    ''' <summary>
    ''' The base of the site's Global.asax.
    ''' </summary>
    Public Class UmbracoApplication
        Inherits Core.UmbracoApplicationBase
    End Class

End Namespace

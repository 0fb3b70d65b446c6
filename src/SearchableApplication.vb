' Hooks the ExternalIndexer at startup to add a searchablePath field to each indexed node. The
' field is built from the node's comma-separated path field.
Imports Examine
Imports System.Web
Imports Umbraco.Core
Imports Umbraco.Web
Public Class SearchableApplication
    Inherits ApplicationEventHandler

    Protected Overrides Sub ApplicationStarted(umbracoApplication As UmbracoApplicationBase, applicationContext As ApplicationContext)
        AddHandler ExamineManager.Instance.IndexProviderCollection("ExternalIndexer").GatheringNodeData, AddressOf IndexerOnGatheringNodeData
    End Sub

    Private Sub IndexerOnGatheringNodeData(sender As Object, e As IndexingNodeDataEventArgs)
        Dim path As String = e.Fields("path")
        ' Each id is wrapped in pipes so a search can match an exact id token. For example,
        ' "-1,1050,1062" becomes "|-1| |1050| |1062|".
        Dim searchablePath As String = String.Join(" ", path.Split(","c).Select(Function(id) String.Format("|{0}|", id.ToLower())))
        ' Overwrites any existing value instead of adding a duplicate field.
        If e.Fields.ContainsKey("searchablePath") Then
            e.Fields("searchablePath") = searchablePath
        Else
            e.Fields.Add("searchablePath", searchablePath)
        End If
    End Sub

End Class

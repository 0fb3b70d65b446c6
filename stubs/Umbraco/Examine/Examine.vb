' Stand-in for Examine, the search index of Umbraco 7: one in-memory index, filled through the
' ExternalIndexer and searched through the ExternalSearcher, matching whole space-separated terms.
Imports Examine.SearchCriteria

Namespace Examine

    Public Class ExamineManager
        Private Shared ReadOnly m_instance As New ExamineManager
        Private ReadOnly m_indexers As New Dictionary(Of String, IndexProvider)
        Private ReadOnly m_searchers As New Dictionary(Of String, SearchProvider)

        Private Sub New()
            Dim indexer As New IndexProvider
            m_indexers.Add("ExternalIndexer", indexer)
            m_searchers.Add("ExternalSearcher", New SearchProvider(indexer))
        End Sub

        Public Shared ReadOnly Property Instance As ExamineManager
            Get
                Return m_instance
            End Get
        End Property

        ''' <summary>
        ''' This is a plain dictionary holding only ExternalIndexer, so an unregistered name throws
        ''' KeyNotFoundException here; Examine's provider collection gives Nothing for an unknown
        ''' name.
        ''' </summary>
        Public ReadOnly Property IndexProviderCollection As Dictionary(Of String, IndexProvider)
            Get
                Return m_indexers
            End Get
        End Property

        Public ReadOnly Property SearchProviderCollection As Dictionary(Of String, SearchProvider)
            Get
                Return m_searchers
            End Get
        End Property
    End Class

    Public Class IndexingNodeDataEventArgs
        Inherits EventArgs

        Private ReadOnly m_fields As Dictionary(Of String, String)

        Public Sub New(fields As Dictionary(Of String, String))
            m_fields = fields
        End Sub

        Public ReadOnly Property Fields As Dictionary(Of String, String)
            Get
                Return m_fields
            End Get
        End Property
    End Class

    Public Class IndexProvider
        Friend ReadOnly Documents As New Dictionary(Of Integer, Dictionary(Of String, String))

        Public Event GatheringNodeData As EventHandler(Of IndexingNodeDataEventArgs)

        ''' <summary>
        ''' Lets the handlers of GatheringNodeData change the fields, then stores them in place of
        ''' the node's earlier entry.
        ''' </summary>
        Public Sub IndexNode(nodeId As Integer, fields As Dictionary(Of String, String))
            RaiseEvent GatheringNodeData(Me, New IndexingNodeDataEventArgs(fields))
            Documents(nodeId) = fields
        End Sub
    End Class

    Public Class SearchProvider
        Private ReadOnly m_indexer As IndexProvider

        Friend Sub New(indexer As IndexProvider)
            m_indexer = indexer
        End Sub

        Public Function CreateSearchCriteria() As QueryCriteria
            Return New QueryCriteria
        End Function

        Public Function Search(criteria As QueryCriteria) As IEnumerable(Of SearchResult)
            Return (From d In m_indexer.Documents Where criteria.IsMatch(d.Value) Select New SearchResult(d.Key)).ToList()
        End Function
    End Class

    ''' <summary>
    ''' Examine's SearchResult also carries Score and Fields; this stub keeps only the id, and
    ''' Search here returns its matches unscored.
    ''' </summary>
    Public Class SearchResult
        Private ReadOnly m_id As Integer

        Public Sub New(id As Integer)
            m_id = id
        End Sub

        Public ReadOnly Property Id As Integer
            Get
                Return m_id
            End Get
        End Property
    End Class

End Namespace

Namespace Examine.SearchCriteria

    Public Interface IBooleanOperation
        ReadOnly Property [And] As QueryCriteria
        Function Compile() As QueryCriteria
    End Interface

    ''' <summary>
    ''' Clauses that must all hold; a clause holds when one of its fields has one of its values as a
    ''' whole term, ignoring case.
    ''' </summary>
    Public Class QueryCriteria
        Implements IBooleanOperation

        Private ReadOnly m_clauses As New List(Of KeyValuePair(Of String(), String()))

        Public Function Field(fieldName As String, value As String) As IBooleanOperation
            Return GroupedOr({fieldName}, value)
        End Function

        Public Function GroupedOr(fields As IEnumerable(Of String), ParamArray query() As String) As IBooleanOperation
            m_clauses.Add(New KeyValuePair(Of String(), String())(fields.ToArray(), query))
            Return Me
        End Function

        Public ReadOnly Property [And] As QueryCriteria Implements IBooleanOperation.And
            Get
                Return Me
            End Get
        End Property

        Public Function Compile() As QueryCriteria Implements IBooleanOperation.Compile
            Return Me
        End Function

        Friend Function IsMatch(document As Dictionary(Of String, String)) As Boolean
            Return m_clauses.All(Function(clause) clause.Key.Any(Function(f) document.ContainsKey(f) AndAlso
                document(f).Split(" "c).Any(Function(term) clause.Value.Contains(term, StringComparer.OrdinalIgnoreCase))))
        End Function
    End Class

End Namespace

' Stand-in for the Umbraco 7 host: published content, its properties and its content type.
Imports Umbraco.Core.Models.PublishedContent

Namespace Umbraco.Core.Models

    ''' <summary>
    ''' Umbraco's IPublishedContent has many more members, such as Level, SortOrder and CreateDate;
    ''' this stub keeps only these, so code using the others does not compile against it.
    ''' </summary>
    Public Interface IPublishedContent
        ReadOnly Property Id As Integer
        ReadOnly Property Name As String
        ReadOnly Property DocumentTypeAlias As String
        ReadOnly Property TemplateId As Integer
        ReadOnly Property UpdateDate As DateTime
        ReadOnly Property Path As String
        ReadOnly Property Url As String
        ReadOnly Property Parent As IPublishedContent
        ReadOnly Property Children As IEnumerable(Of IPublishedContent)
        ReadOnly Property Properties As ICollection(Of IPublishedProperty)
        ReadOnly Property ContentType As PublishedContentType
        Function GetProperty([alias] As String) As IPublishedProperty
    End Interface

    Public Interface IPublishedProperty
        ReadOnly Property PropertyTypeAlias As String
        ReadOnly Property HasValue As Boolean
        ''' <summary>The stored text.</summary>
        ReadOnly Property DataValue As Object
        ''' <summary>The stored text, with pickers converted to the content or media they name.</summary>
        ReadOnly Property Value As Object
    End Interface

End Namespace

Namespace Umbraco.Core.Models.PublishedContent

    Public Class PublishedContentType
        Private ReadOnly m_propertyTypes As New Dictionary(Of String, PublishedPropertyType)

        Public Sub New(editorAliases As IDictionary(Of String, String))
            For Each pair In editorAliases
                m_propertyTypes.Add(pair.Key, New PublishedPropertyType(pair.Value))
            Next
        End Sub

        Public Function GetPropertyType([alias] As String) As PublishedPropertyType
            Dim propertyType As PublishedPropertyType = Nothing
            m_propertyTypes.TryGetValue([alias], propertyType)
            Return propertyType
        End Function
    End Class

    Public Class PublishedPropertyType
        Private ReadOnly m_editorAlias As String

        Public Sub New(editorAlias As String)
            m_editorAlias = editorAlias
        End Sub

        Public ReadOnly Property PropertyEditorAlias As String
            Get
                Return m_editorAlias
            End Get
        End Property
    End Class

End Namespace

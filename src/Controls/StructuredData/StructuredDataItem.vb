Namespace Controls.StructuredData
''' <summary>
''' Shared fields for structured data items. Images exists from construction and can only be filled,
''' not replaced.
''' </summary>
Public MustInherit Class StructuredDataItem
    ''' <summary>
    ''' Images returns this same list instance, so callers can add, remove or clear entries in
    ''' place.
    ''' </summary>
    Private m_images As New List(Of String)
    Private m_name As String
    Private m_id As Guid
    Private m_rating As Rating
    Private m_address As PostalAddress
    Private m_url As String

    Public Property ID As Guid
        Get
            Return m_id
        End Get
        Set(ByVal value As Guid)
            m_id = value
        End Set
    End Property

    ''' <summary>
    ''' The Url is stored as given, with no checks, and the converter writes it out unchanged.
    ''' </summary>
    Public Property Url As String
        Get
            Return m_url
        End Get
        Set(ByVal value As String)
            m_url = value
        End Set
    End Property

    Public ReadOnly Property Images() As List(Of String)
        Get
            Return m_images
        End Get
    End Property

    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal value As String)
            m_name = value
        End Set
    End Property


    ''' <summary>
    ''' The Rating is Nothing by default, and while it is Nothing the converter leaves out the
    ''' review block.
    ''' </summary>
    Public Property Rating As Rating
        Get
            Return m_rating
        End Get
        Set(ByVal value As Rating)
            m_rating = value
        End Set
    End Property

    Public Property Address As PostalAddress
        Get
            Return m_address
        End Get
        Set(ByVal value As PostalAddress)
            m_address = value
        End Set
    End Property

End Class
End Namespace

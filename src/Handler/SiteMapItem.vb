' Holds one sitemap entry: its URL plus an optional last-modified date, change frequency and
' priority, which SiteMap.WriteXml turns into a url element. Each optional value has a default
' that WriteXml leaves out of the output: no date, ChangeFrequency.Unknown and a priority of zero.
Namespace Handler
    Public Class SiteMapItem

        Private m_location As String
        Public Property Location() As String
            Get
                Return m_location
            End Get
            Set(ByVal value As String)
                m_location = value
            End Set
        End Property

        ''' <summary>
        ''' Nullable so that entries without a known date write no lastmod element; only the date
        ''' part reaches the output.
        ''' </summary>
        Private m_lastModified As Date?
        Public Property LastModified() As Date?
            Get
                Return m_lastModified
            End Get
            Set(ByVal value As Date?)
                m_lastModified = value
            End Set
        End Property

        ''' <summary>
        ''' Only values above zero are written, so 0 and any negative priority are left out; 0.5 is
        ''' written as 0.5 whatever the culture.
        ''' </summary>
        Private m_priority As Double
        Public Property Priority() As Double
            Get
                Return m_priority
            End Get
            Set(ByVal value As Double)
                m_priority = value
            End Set
        End Property

        Private m_changeFrequency As ChangeFrequency
        Public Property ChangeFrequency() As ChangeFrequency
            Get
                Return m_changeFrequency
            End Get
            Set(ByVal value As ChangeFrequency)
                m_changeFrequency = value
            End Set
        End Property


        ''' <summary>
        ''' The shorter constructors leave the remaining values at their defaults, which
        ''' SiteMap.WriteXml omits.
        ''' </summary>
        Public Sub New()

        End Sub

        Public Sub New(location As String)
            m_location = location
        End Sub

        Public Sub New(location As String, lastModified As Date?)
            m_location = location
            m_lastModified = lastModified
        End Sub

        Public Sub New(location As String, lastModified As Date?, changefrequency As ChangeFrequency)
            m_location = location
            m_lastModified = lastModified
            m_changeFrequency = changefrequency
        End Sub

        Public Sub New(location As String, lastModified As Date?, changefrequency As ChangeFrequency, priority As Double)
            m_location = location
            m_lastModified = lastModified
            m_changeFrequency = changefrequency
            m_priority = priority
        End Sub

    End Class
End Namespace

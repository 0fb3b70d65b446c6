' Stand-in for the Umbraco 7 host: the application context, with the domain service that
' answers from the content file's domains.
Imports Umbraco.Core.Models
Imports Umbraco.Web.PublishedCache

Namespace Umbraco.Core

    Public Class ApplicationContext
        Private ReadOnly m_contentCache As PublishedContentCache
        Private ReadOnly m_services As ServiceContext

        Public Shared Property Current As ApplicationContext

        Public Sub New(contentCache As PublishedContentCache)
            m_contentCache = contentCache
            m_services = New ServiceContext(contentCache)
        End Sub

        Public ReadOnly Property ContentCache As PublishedContentCache
            Get
                Return m_contentCache
            End Get
        End Property

        Public ReadOnly Property Services As ServiceContext
            Get
                Return m_services
            End Get
        End Property
    End Class

    Public Class ServiceContext
        Private ReadOnly m_domainService As DomainService

        Friend Sub New(contentCache As PublishedContentCache)
            m_domainService = New DomainService(contentCache)
        End Sub

        Public ReadOnly Property DomainService As DomainService
            Get
                Return m_domainService
            End Get
        End Property
    End Class

    Public Class DomainService
        Private ReadOnly m_contentCache As PublishedContentCache

        Friend Sub New(contentCache As PublishedContentCache)
            m_contentCache = contentCache
        End Sub

        ''' <summary>
        ''' The domain bound under exactly this name, ignoring case, or Nothing.
        ''' </summary>
        Public Function GetByName(name As String) As IDomain
            Dim rootId As Integer
            If name IsNot Nothing AndAlso m_contentCache.Domains.TryGetValue(name, rootId) Then
                Return New Domain(name, rootId)
            End If
            Return Nothing
        End Function
    End Class

End Namespace

Namespace Umbraco.Core.Models

    Public Interface IDomain
        ReadOnly Property DomainName As String
        ''' <summary>
        ''' Umbraco's IDomain declares RootContentId as a nullable Integer, so a domain there can
        ''' lack a root; this stub's read-only Integer always has one.
        ''' </summary>
        ReadOnly Property RootContentId As Integer
    End Interface

    Friend Class Domain
        Implements IDomain

        Private ReadOnly m_name As String
        Private ReadOnly m_rootContentId As Integer

        Public Sub New(name As String, rootContentId As Integer)
            m_name = name
            m_rootContentId = rootContentId
        End Sub

        Public ReadOnly Property DomainName As String Implements IDomain.DomainName
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property RootContentId As Integer Implements IDomain.RootContentId
            Get
                Return m_rootContentId
            End Get
        End Property
    End Class

End Namespace

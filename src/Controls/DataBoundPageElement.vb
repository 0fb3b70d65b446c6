' Page elements that carry an arbitrary DataSource object alongside their content node. The
' container variant hands that same object to every child it creates, so data set on an outer
' element reaches nested elements.
Imports System.Web.UI
Imports System.Web.UI.WebControls


Namespace Controls

#Region "Base classes"

Public Class DataBoundPageElement
    Inherits PageElement
    Implements IDataBoundPageElement

    Private m_datasource As Object

    Public Property DataSource() As Object Implements IDataBoundPageElement.DataSource
        Get
            Return m_datasource
        End Get
        Set(value As Object)
            m_datasource = value
        End Set
    End Property
End Class
''' <summary>
''' Typed view over the single stored object. CType throws if the stored value cannot be converted
''' to T.
''' </summary>
Public Class DataBoundPageElement(Of T)
    Inherits DataBoundPageElement
    Public Overloads Property DataSource() As T
        Get
            Return CType(MyBase.DataSource, T)
        End Get
        Set(value As T)
            MyBase.DataSource = value
        End Set
    End Property
End Class

Public Class DataBoundPageElementContainer
    Inherits PageElementContainer
    Implements IDataBoundPageElement

    Private m_datasource As Object

    Public Property DataSource() As Object Implements IDataBoundPageElement.DataSource
        Get
            Return m_datasource
        End Get
        Set(value As Object)
            m_datasource = value
        End Set
    End Property

    ''' <summary>
    ''' Each sub node is built through PageElementContainer.Create with this container's DataSource
    ''' passed down. Unlike the base container, no macro check or no-macro warning is done here
    ''' directly.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Dim container As Control = GetChildNodesContainer()

        If TypeOf Me Is IPageEndElement Then
            'Do not resolve any child nodes automatically if the parent node is an IPageEndElement
            Return
        End If
        For Each item In SubNodes
            PageElementContainer.Create(container, item, Me.DataSource)
        Next
    End Sub
End Class
#End Region

End Namespace

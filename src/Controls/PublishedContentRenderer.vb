Imports Umbraco.Core.Models
Imports Umbraco.Web
Imports System.Web.UI

Namespace Controls
    ''' <summary>
    ''' A Web Forms control that builds its child controls from one Umbraco content item by passing
    ''' itself and the item to PageElementContainer.Create.
    ''' </summary>
    Public Class PublishedContentRenderer
        Inherits Control

#Region "Member variables"
        Private m_model As IPublishedContent
#End Region

        Public Property Model() As IPublishedContent
            Get
                Return m_model
            End Get
            Set(ByVal value As IPublishedContent)
                ' The setter does not compare the new value with the current one, so assigning the
                ' same item again still clears and rebuilds the children.
                m_model = value
                ' Setting the model rebuilds the child controls immediately. Setting Nothing
                ' leaves the control empty.
                Me.Controls.Clear()
                If m_model IsNot Nothing Then
                    PageElementContainer.Create(Me, m_model, Nothing)
                End If
            End Set
        End Property
    End Class
End Namespace

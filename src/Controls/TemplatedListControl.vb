' Repeater-like control: DataBind loads the user control at TemplateLocation once per item in
' DataSource. It hands each instance its item, adds it as a child and binds it. Templates can read
' their item and their position through ItemIndex.
Imports System.Web.UI

Namespace Controls
Public Class TemplatedListControl
    Inherits Control

    Private m_datasource As IEnumerable
    Private m_templateLocation As String

#Region "API"
    Public Property TemplateLocation As String
        Get
            Return m_templateLocation
        End Get
        Set(ByVal value As String)
            m_templateLocation = value
        End Set
    End Property

    Public Overloads Property DataSource As IEnumerable
        Get
            Return m_datasource
        End Get
        Set(ByVal value As IEnumerable)
            m_datasource = value
        End Set
    End Property

    Public Overrides Sub DataBind()
        ' Clearing first keeps repeated DataBind calls from stacking duplicate item controls.
        Me.Controls.Clear()
        ' With no data source or no template path, no items are created and only the base binding
        ' runs.
        If DataSource IsNot Nothing And Not String.IsNullOrEmpty(TemplateLocation) Then
            For Each item In DataSource
                'Create new instance of control, load template in control.
                Dim control = DirectCast(TemplateControl.LoadControl(TemplateLocation), Template)
                control.DataSource = item

                ' Added before binding so the template is already in the control tree, and
                ' Parent-based ItemIndex works during its DataBind.
                Me.Controls.Add(control)

                'Perform databind
                control.DataBind()
            Next
        End If
        MyBase.DataBind()
    End Sub

#End Region

End Class

Public Class Template
    Inherits UserControl

    Private m_datasource As Object

#Region "API"
    Public Overloads Property DataSource As Object
        Get
            Return m_datasource
        End Get
        Set(ByVal value As Object)
            m_datasource = value
        End Set
    End Property

    ''' <summary>
    ''' Position among the parent's child controls, or -1 when unparented. Because the list clears
    ''' its children before adding templates, this equals the item's index in DataSource.
    ''' </summary>
    Public ReadOnly Property ItemIndex As Integer
        Get
            If Me.Parent IsNot Nothing Then
                Return Me.Parent.Controls.IndexOf(Me)
            End If
            Return -1
        End Get
    End Property
#End Region
End Class

Public Class Template(Of T)
    Inherits Template
    Public Overloads Property DataSource As T
        Get
            ' The stored Object is converted to T implicitly on read.
            Return MyBase.DataSource
        End Get
        Set(ByVal value As T)
            MyBase.DataSource = value
        End Set
    End Property
End Class
End Namespace

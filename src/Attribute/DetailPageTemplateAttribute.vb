Imports System

Namespace Attribute
    ''' <summary>
    ''' template (layout or view) assembly level attribute
    ''' </summary>
    ''' <remarks></remarks>
    <System.AttributeUsage(System.AttributeTargets.Assembly, AllowMultiple:=True)> _
    Public Class DetailPageTemplateAttribute
        Inherits System.Attribute


        ''' <summary>
        ''' constructor
        ''' </summary>
        ''' <param name="type">the type of the template model</param>
        ''' <param name="location">the location of the cshtml template file</param>
        ''' <remarks></remarks>
        Public Sub New(type As Type, location As String)
            ' This works like TemplateAttribute but has no group name. It may be applied several
            ' times to one assembly.
            m_type = type
            ' The location is stored as given, and nothing here checks that the file exists.
            m_location = location
        End Sub


        Private m_type As Type
        ''' <summary>
        ''' the type of the template's model
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Type() As Type
            Get
                Return m_type
            End Get
        End Property

        Private m_location As String
        ''' <summary>
        ''' the location of the template file
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property Location() As String
            Get
                Return m_location
            End Get
        End Property

    End Class

End Namespace

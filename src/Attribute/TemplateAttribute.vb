Imports System

Namespace Attribute
    ''' <summary>
    ''' Template (layout or view) assembly level attribute
    ''' </summary>
    ''' <remarks></remarks>
    <AttributeUsage(AttributeTargets.Assembly, AllowMultiple:=True)> _
    Public Class TemplateAttribute
        Inherits System.Attribute


        ''' <summary>
        ''' constructor
        ''' </summary>
        ''' <param name="groupName">the name used in the backoffice to pic a layout or view</param>
        ''' <param name="type">the type of the template model</param>
        ''' <param name="location">the location of the cshtml template file</param>
        ''' <remarks></remarks>
        Public Sub New(groupName As String, type As Type, location As String)
            ' WebsiteHelper lowers the group name when it builds its lookup, so groups match
            ' regardless of case.
            m_groupName = groupName
            ' If several attributes name the same group and type, WebsiteHelper keeps the first
            ' one it reads and ignores the rest.
            m_type = type
            ' The location is stored as given, and nothing here checks that the file exists.
            m_location = location
        End Sub

        Private m_groupName As String
        ''' <summary>
        ''' the group name
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property GroupName() As String
            Get
                Return m_groupName
            End Get
        End Property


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

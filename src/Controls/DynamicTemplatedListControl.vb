Imports Umbraco.Web
Imports System.Web.UI

Namespace Controls
    Public Class DynamicTemplatedListControl
        Inherits Control

#Region "Member variables"
		Private m_itemCount As Integer
        Private m_datasource As IEnumerable
        Private m_templates As New Dictionary(Of Type, String)
        Private m_templateGroupName As String
        Private m_defaultTemplateLocation As String
#End Region

		''' <summary>
		''' Returns the number of items that have been added to the list
		''' </summary>
		Public ReadOnly Property ItemCount As Integer
			Get
				Return m_itemCount
			End Get
		End Property

		''' <summary>
		''' Gets or sets the name of the default template set to be used
		''' </summary>
		Public Property TemplateGroupName() As String
            Get
                Return m_templateGroupName
            End Get
            Set(value As String)
                m_templateGroupName = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the specific file that should be used, if none of the other designated templates are found
        ''' </summary>
        Public Property DefaultTemplateLocation() As String
            Get
                Return m_defaultTemplateLocation
            End Get
            Set(value As String)
                m_defaultTemplateLocation = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the datasource that contains the content for this list
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property DataSource() As IEnumerable
            Get
                Return m_datasource
            End Get
            Set(value As IEnumerable)
                m_datasource = value
            End Set
        End Property


        ''' <summary>
        '''   Adds a specific template to the list
        ''' </summary>
        Public Sub AddTemplate(ByRef type As Type, location As String)
            ' Registering the same type again replaces its location.
            If Not m_templates.ContainsKey(type) Then
                m_templates.Add(type, location)
            Else
                m_templates(type) = location
            End If
        End Sub

        ''' <summary>
        ''' Gets the type of template
        ''' </summary>
        ''' <param name="dataItem"></param>
        ''' <returns></returns>
        Private Function GetTemplate(ByRef dataItem As Object) As Object
            ' Nothing items get no control and are skipped by DataBind.
            If dataItem Is Nothing Then
                Return Nothing
            Else
                Dim objType As Type = dataItem.GetType()
                Dim templateLocation As String = Nothing

				' Resolution order: an exact type registered with AddTemplate, then the template
				' group, then a registered base type or interface, then a base type in the template
				' group, and finally DefaultTemplateLocation. The first non-empty location wins.
				If m_templates.ContainsKey(objType) = True Then
					'The template for this datasource type is specified
					templateLocation = m_templates(objType)
				ElseIf (String.IsNullOrEmpty(TemplateGroupName) = False AndAlso WebsiteHelper.HasTemplate(TemplateGroupName, objType, True) = True) Then
					'A template is found in the templateGroup
					templateLocation = WebsiteHelper.GetTemplate(TemplateGroupName, objType)
                Else
                    'Get the first available template available (which is thus not within the templategroup at a higher level
                    'Otherwise check for an inherited object ....
                    templateLocation = (From registered In m_templates Where registered.Key.IsAssignableFrom(objType) Select registered).FirstOrDefault().Value

                    'If no registered template is found, try to use the one in the TemplateGroupName
                    If String.IsNullOrEmpty(templateLocation) AndAlso String.IsNullOrEmpty(TemplateGroupName) = False Then
                        templateLocation = WebsiteHelper.GetTemplate(TemplateGroupName, objType)
                    End If
                End If

                'If not, use the default location (if applicable)
                If String.IsNullOrEmpty(templateLocation) Then
                    ' Used only when every earlier lookup produced an empty location.
                    templateLocation = DefaultTemplateLocation
                End If

                If String.IsNullOrEmpty(templateLocation) = False Then
                    ' LoadControl needs this control to sit inside a page or user control. The
                    ' loaded control must be a Template, or DirectCast throws.
                    Dim templateItem As Template = DirectCast(TemplateControl.LoadControl(templateLocation), Template)
                    templateItem.DataSource = dataItem
                    Return templateItem
                Else
                    Return Nothing
                End If
            End If
        End Function

        Public Overrides Sub DataBind()
            ' Rebinding discards earlier item controls and restarts the count, so repeated
            ' DataBind calls do not add duplicates.
            Me.Controls.Clear()
			m_itemCount = 0

			If DataSource IsNot Nothing Then
				For Each val In DataSource
					Dim itemControl = GetTemplate(val)
					If itemControl IsNot Nothing Then
						Me.Controls.Add(itemControl)
						' Only items that produced a control are counted, so ItemCount can be
						' lower than the number of items in DataSource.
						m_itemCount += 1
					End If
				Next
			End If

			MyBase.DataBind()
        End Sub
    End Class
End Namespace

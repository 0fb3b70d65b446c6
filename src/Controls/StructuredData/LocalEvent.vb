Imports Newtonsoft.Json
Imports CALRIBEX.Umbraco.Controls.StructuredData.Serialization

Namespace Controls.StructuredData
	''' <summary>
	''' Serialized through EventConverter, which writes one schema.org Event per date.
	''' </summary>
	<JsonConverter(GetType(EventConverter))> _
	Public Class LocalEvent
		Inherits StructuredDataItem

#Region "Member variables"
		Private m_dates As List(Of EventDate)
		Private m_location As String
		Private m_description As String
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="LocalEvent" />
		''' </summary>
		Public Sub New()
			MyBase.New()
			' Dates is never Nothing, so callers add to this list directly.
			m_dates = New List(Of EventDate)()
		End Sub

		''' <summary>
		''' Gets the various locations and dates of the event
		''' </summary>
		Public ReadOnly Property Dates As List(Of EventDate)
			Get
				Return m_dates
			End Get
		End Property

		''' <summary>
		''' Gets or sets a textual description of the event
		''' </summary>
		Public Property Description As String
			Get
				Return m_description
			End Get
			Set(value As String)
				m_description = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the location(s) of the event
		''' </summary>
		Public Property Location() As String
			Get
				' A plain place name that is output only when an address is also set.
				Return m_location
			End Get
			Set(value As String)
				m_location = value
			End Set
		End Property

	End Class
End Namespace

Imports Newtonsoft.Json
Imports CALRIBEX.Umbraco.Controls.StructuredData.Serialization

Namespace Controls.StructuredData
	''' <summary>
	''' Serialized through LocalBusinessConverter, so the JSON shape is set by that converter and
	''' not by these property names.
	''' </summary>
	<JsonConverter(GetType(LocalBusinessConverter))> _
	Public Class LocalBusiness
		Inherits StructuredDataItem

#Region "Member variables"
		''' <summary>
		''' Nothing until set; no default coordinates are created.
		''' </summary>
		Private m_coordinates As Geo
		''' <summary>
		''' Holds the default enum value until set.
		''' </summary>
		Private m_type As LocalBusinessType
		Private m_phone As String
		Private m_priceRange As String
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="LocalBusiness" />
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Gets or sets the type of the local businesses
		''' </summary>
		Public Property Type() As LocalBusinessType
			Get
				Return m_type
			End Get
			Set(value As LocalBusinessType)
				m_type = value
			End Set
		End Property

		''' <summary>
		''' Gets or set the coordinates of the location
		''' </summary>
		Public Property Coordinates() As Geo
			Get
				Return m_coordinates
			End Get
			Set(value As Geo)
				m_coordinates = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the phone number
		''' </summary>
		Public Property Phone() As String
			Get
				Return m_phone
			End Get
			Set(value As String)
				m_phone = value
			End Set
		End Property

		''' <summary>
		''' Free text with no format check in this class.
		''' </summary>
		Public Property PriceRange() As String
			Get
				Return m_priceRange
			End Get
			Set(value As String)
				m_priceRange = value
			End Set
		End Property

	End Class
End Namespace

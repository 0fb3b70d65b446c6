Namespace Controls.StructuredData
	Public Class PostalAddress

#Region "Member variables"
		Private m_street As String
		Private m_city As String
		Private m_region As String
		Private m_postalCode As String
		Private m_country As String
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="PostalAddress" />
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Gets or sets the street and house number
		''' </summary>
		Public Property Street() As String
			Get
				Return m_street
			End Get
			Set(value As String)
				m_street = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the city
		''' </summary>
		Public Property City() As String
			Get
				Return m_city
			End Get
			Set(value As String)
				m_city = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the region
		''' </summary>
		Public Property Region() As String
			Get
				Return m_region
			End Get
			Set(value As String)
				m_region = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the postal code
		''' </summary>
		Public Property PostalCode() As String
			Get
				Return m_postalCode
			End Get
			Set(value As String)
				m_postalCode = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the country
		''' </summary>
		Public Property Country() As String
			Get
				Return m_country
			End Get
			Set(value As String)
				m_country = value
			End Set
		End Property

	End Class
End Namespace

Namespace Controls.StructuredData
	Public Class Geo

#Region "Member variables"
		Private m_latitude As Decimal
		Private m_longitude As Decimal
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="Geo" />
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Gets or sets the latitude
		''' </summary>
		Public Property Latitude() As Decimal
			Get
				Return m_latitude
			End Get
			Set(value As Decimal)
				m_latitude = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the longitude
		''' </summary>
		Public Property Longitude() As Decimal
			Get
				Return m_longitude
			End Get
			Set(value As Decimal)
				m_longitude = value
			End Set
		End Property

	End Class
End Namespace

Namespace Controls.StructuredData
	Public Class Rating

#Region "Member variables"
		''' <summary>
		''' Both values start at 0. Nothing checks that Rating stays within MaxRating.
		''' </summary>
		Private m_rating As Decimal
		Private m_maxRating As Decimal
#End Region

		''' <summary>
		''' Create a new instance of <see cref="Rating" />
		''' </summary>
		Public Sub New()
		End Sub

		''' <summary>
		''' Gets or sets the rating number
		''' </summary>
		Public Property Rating() As Decimal
			Get
				Return m_rating
			End Get
			Set(value As Decimal)
				m_rating = value
			End Set
		End Property

		''' <summary>
		''' Gets or sets the maximum number that one can give, i.e. the best rating.
		''' </summary>
		Public Property MaxRating() As Decimal
			Get
				' Written as "bestRating" next to Rating's "ratingValue".
				Return m_maxRating
			End Get
			Set(value As Decimal)
				m_maxRating = value
			End Set
		End Property

	End Class
End Namespace

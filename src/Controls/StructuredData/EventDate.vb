Namespace Controls.StructuredData
	Public Class EventDate

#Region "Member variables"
		Private m_startDate As DateTime
		Private m_endDate As Nullable(Of DateTime)
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="EventDate" />
		''' </summary>
		''' <param name="startDate">The start date</param>
		''' <param name="endDate">The end date (null if not applicable)</param>
		Public Sub New(startDate As DateTime, endDate As Nullable(Of DateTime))
			m_startDate = startDate
			' A Nothing end date means none was given. EventConverter then uses one day after the
			' start.
			m_endDate = endDate
		End Sub

		''' <summary>
		''' Gets or sets the starting date
		''' </summary>
		Public Property StartDate As DateTime
			Get
				Return m_startDate
			End Get
			Set(value As DateTime)
				' No check keeps the start date before the end date.
				m_startDate = value
			End Set
		End Property

		''' <summary>
		''' gets or sets the end date
		''' </summary>
		Public Property EndDate As Nullable(Of DateTime)
			Get
				Return m_endDate
			End Get
			Set(value As Nullable(Of DateTime))
				m_endDate = value
			End Set
		End Property
	End Class
End Namespace

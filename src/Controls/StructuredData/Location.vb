Namespace Controls.StructuredData
	Public Class Location

#Region "Member variables"
		Private m_name As String
		Private m_address As PostalAddress
#End Region

		''' <summary>
		''' Creates a new instance of <see cref="Location" />
		''' </summary>
		Public Sub New()
			' Address is created here and is read-only, so it is never Nothing. Callers fill in
			' its fields instead.
			m_address = New PostalAddress()
		End Sub

		''' <summary>
		''' Gets or sets the name of the location
		''' </summary>
		Public Property Name As String
			Get
				Return m_name
			End Get
			Set(value As String)
				m_name = value
			End Set
		End Property

		''' <summary>
		''' Gets a postal address for the location
		''' </summary>
		Public ReadOnly Property Address As PostalAddress
			Get
				Return m_address
			End Get
		End Property
	End Class
End Namespace

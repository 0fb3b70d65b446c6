''' <summary>
''' Entries are immutable; fields are set only in the constructor.
''' </summary>
Public Class FAQItem

    Private m_question As String
    Private m_answer As String

    ''' <summary>
    ''' Null or empty values are not rejected; properties return them unchanged.
    ''' </summary>
    Public Sub New(question As String, answer As String)
        m_question = question
        m_answer = answer
    End Sub

    ''' <summary>
    ''' Gets the text of the question.
    ''' </summary>
    ''' <value>PlainText</value>
    Public ReadOnly Property Question As String
        Get
            Return m_question
        End Get
    End Property

    ''' <summary>
    ''' Gets the answer.
    ''' </summary>
    ''' <value>Html</value>
    Public ReadOnly Property Answer As String
        Get
            Return m_answer
        End Get
    End Property

End Class

' Honeypot for form posts: it adds an email text box moved off-screen. Visitors do not see it,
' while automated form fillers may fill it in. Other code in the request reaches the instance
' through Current and checks IsHumanPost.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Controls
Public Class SpamProtector
    Inherits Control

    Private m_textBox As New TextBox

#Region "public API"
    ''' <summary>
    ''' Provides a reference to the current instance of the SpamProtector. 
    ''' </summary>
    ''' <returns>SpamProtector</returns>
    Public Shared ReadOnly Property Current As SpamProtector
        Get
            Return DirectCast(HttpContext.Current.Items(GetType(SpamProtector)), SpamProtector)
        End Get
    End Property


#End Region


#Region "Protected API"
    Protected Overrides Sub OnInit(e As EventArgs)
        m_textBox.TextMode = TextBoxMode.Email
        m_textBox.ID = "ctlEmailAddress"
        ' Fixed positioning above the viewport hides the box visually while keeping it in the
        ' posted form.
        m_textBox.Style.Add("position", "fixed")
        m_textBox.Style.Add("top", "-50px")
        HttpContext.Current.Items(GetType(SpamProtector)) = Me
        Me.Controls.Add(m_textBox)

        MyBase.OnInit(e)
    End Sub

#End Region

    Public ReadOnly Property IsHumanPost As Boolean
        Get
            ' True whenever the box is empty, including requests that are not postbacks.
            Return String.IsNullOrEmpty(m_textBox.Text)
        End Get
    End Property

End Class
End Namespace

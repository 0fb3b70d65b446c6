' Stand-in for the Umbraco 7 host: macros, each rendering the control that the content file names
' for its alias (a user control path, or a control type).
Imports Umbraco.Core

Namespace umbraco

    Public Class macro
        Private ReadOnly m_alias As String
        Private ReadOnly m_control As String

        Private Sub New([alias] As String, control As String)
            m_alias = [alias]
            m_control = control
        End Sub

        ''' <summary>
        ''' The macro with this alias; one with an empty Alias when there is none.
        ''' </summary>
        Public Shared Function GetMacro([alias] As String) As macro
            Dim control As String = Nothing
            If ApplicationContext.Current.ContentCache.Macros.TryGetValue([alias], control) Then
                Return New macro([alias], control)
            End If
            Return New macro(String.Empty, Nothing)
        End Function

        Public ReadOnly Property [Alias] As String
            Get
                Return m_alias
            End Get
        End Property

        ''' <summary>
        ''' Loads the macro's control for the page pageId, whose fields are in pageElements.
        ''' </summary>
        Public Function renderMacro(pageElements As Hashtable, pageId As Integer) As Control
            If m_control.EndsWith(".ascx", StringComparison.OrdinalIgnoreCase) Then
                Return New UserControl().LoadControl(m_control)
            End If
            Return DirectCast(Activator.CreateInstance(Type.GetType(m_control, True)), Control)
        End Function
    End Class

End Namespace

' User control base that holds its own new, unset TemplateContext.
Imports System.Web.UI

Namespace Controls
Public Class ContentUserControl
    Inherits UserControl

    Public ReadOnly Property TemplateContext As New TemplateContext

End Class
End Namespace

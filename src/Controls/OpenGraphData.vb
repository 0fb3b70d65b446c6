Namespace Controls
''' <summary>
''' Open Graph values; they are written only when Type is not Unknown.
''' </summary>
Public Class OpenGraphData
    Public Property Image As String
    Public Property Title As String
    Public Property Type As OpenGraphContentType
End Class

End Namespace

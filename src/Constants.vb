''' <summary>
''' Application-wide constant values, currently a single image quality setting of 80.
''' </summary>
Public Class Constants
    
    Public Const IMAGE_QUALITY As Integer = 80
    
End Class

' Stand-in for the Umbraco 7 host: the Uri and Type extensions and the debug log.
Imports System.Runtime.CompilerServices

Namespace Umbraco.Core

    Public Module UriExtensions
        ''' <summary>
        ''' The absolute path with its escaped characters decoded.
        ''' </summary>
        <Extension()>
        Public Function GetAbsolutePathDecoded(uri As Uri) As String
            Return System.Uri.UnescapeDataString(uri.AbsolutePath)
        End Function
    End Module

    Public Module TypeExtensions
        ''' <summary>
        ''' True when type derives from or implements baseType, and is not baseType itself.
        ''' </summary>
        <Extension()>
        Public Function [Inherits](type As Type, baseType As Type) As Boolean
            Return type IsNot baseType AndAlso baseType.IsAssignableFrom(type)
        End Function
    End Module

End Namespace

Namespace Umbraco.Core.Logging

    Public Class LogHelper
        Public Shared Sub Debug(Of T)(message As String)
            Trace.WriteLine(message, GetType(T).FullName)
        End Sub
    End Class

End Namespace

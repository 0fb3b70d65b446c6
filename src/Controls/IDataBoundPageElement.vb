Imports Umbraco.Core.Models

Namespace Controls

    ''' <summary>
    ''' control that is used to generate the page based on content site configuration
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IDataBoundPageElement
        Inherits IPageElement

        ''' <summary>
        ''' Typed as Object, so implementers cast it to the type they expect.
        ''' </summary>
        Property DataSource() As Object

    End Interface

End Namespace

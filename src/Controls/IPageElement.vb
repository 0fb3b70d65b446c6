Imports Umbraco.Core.Models

Namespace Controls

    ''' <summary>
    ''' control that is used to generate the page based on content site configuration
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPageElement

        ''' <summary>
        ''' Gives the element the content node that it renders from.
        ''' </summary>
        Sub SetNode(value As IPublishedContent)

    End Interface

End Namespace

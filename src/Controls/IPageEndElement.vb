Namespace Controls

    ''' <summary>
    ''' Marks a page element whose child nodes are not resolved automatically.
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IPageEndElement

    End Interface

End Namespace

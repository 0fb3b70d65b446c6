' Kinds of Open Graph content a page can declare, Unknown being the default.
Namespace Controls

    Public Enum OpenGraphContentType
        Unknown
        Website
    End Enum

End Namespace

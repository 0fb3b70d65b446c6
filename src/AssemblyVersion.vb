''' <summary>
''' Major, minor and revision numbers and the release type, kept as string constants.
''' </summary>
Module AssemblyVersion
    Public Const MAJOR_VERSION As String = "1"
    Public Const MINOR_VERSION As String = "2"
    Public Const REVISION_VERSION As String = "42"
    Public Const RELEASE_TYPE As String = ""
End Module

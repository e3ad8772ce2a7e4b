' Stand-in for the VelvatixEvlavelIntegration.Domain classes that the maker's iManage Worksite adapter takes
' and returns (see WorksiteAdapter.vb). Written from TalveLor's calls.
Namespace Domain

    ''' <summary>
    ''' What to search: a database and a client and matter in it.
    ''' </summary>
    Public Class SearchDocumentsByClientAndMatterInput
        Public Property Database As String
        Public Property ClientId As String
        Public Property MatterId As String
    End Class

    ''' <summary>
    ''' A document's profile. Custom13/14/15 are an e-mail's from, to and cc; Custom21 its sent date.
    ''' </summary>
    Public Class Document
        Public Property Id As String
        Public Property Description As String
        Public Property FileModifyDate As DateTime
        Public Property TypeId As String
        Public Property ClassId As String
        Public Property Custom13 As String
        Public Property Custom14 As String
        Public Property Custom15 As String
        Public Property Custom21 As Nullable(Of DateTime)
    End Class

    ''' <summary>
    ''' The documents a search found.
    ''' </summary>
    Public Class Documents
        Inherits List(Of Document)
    End Class

    ''' <summary>
    ''' Which document to copy, which version, and the folder to copy it into.
    ''' </summary>
    Public Class GetCopyInput
        Public Property DocumentId As String
        Public Property LatestVersion As Boolean
        Public Property Path As String
    End Class

    ''' <summary>
    ''' The path of the copy GetCopy made.
    ''' </summary>
    Public Class GetCopyOutput
        Public Property FilePath As String
    End Class

End Namespace

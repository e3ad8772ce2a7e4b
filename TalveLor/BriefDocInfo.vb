' Holds one document's details as plain settable properties with no logic of its own.
' System.Windows is imported only for the Visibility type of the move-button flag.
Imports System.Windows

Public Class BriefDocInfo
    Public Property recordid As Int32
    Public Property DocumentName As String
    ''' <summary>
    ''' Kept as a string beside DocumentDateTime, and nothing here keeps the two in step.
    ''' </summary>
    Public Property DocumentDate As String
    Public Property DocumentDateTime As DateTime
    Public Property TrackReference As Integer
    Public Property IMDocID As String
    Public Property FileLocation As String
    Public Property DocumentType As String
    Public Property DocumentClass As String
    ''' <summary>
    ''' Starts as Visible, so the move buttons show unless a caller sets it otherwise.
    ''' </summary>
    Public Property ShowDocMoveButtons As Visibility = Visibility.Visible

    Public Property SectionID As Integer
    Public Property MirrorOriginal As String
    Public Property MirrorPath As String
    ''' <summary>
    ''' Both mirror flags are independent Booleans, and nothing here stops both from being True.
    ''' </summary>
    Public Property MirrorUpToDate As Boolean
    Public Property MirrorRegenerate As Boolean
    Public Property SortOrder As Integer
    Public Property LocalCopy As String
    Public Property BriefPageNumber As Integer
    Public Property BriefTOCPageNumber As Integer
    Public Property BriefBookmark As String
    Public Property TotalDocPages As Integer

End Class

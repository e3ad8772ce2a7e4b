' Holds one section's settings and its list of BriefDocInfo entries, with WPF Visibility flags for
' display, as plain properties.
Imports System.Windows

Public Class BriefSectionItem

    Public Property SectionID As Integer
    Public Property bTypeNormal As Visibility
    Public Property bTypeCover As Visibility
    Public Property Sequence As Integer
    Public Property Section As String
    Public Property BriefID As Integer
    Public Property BriefTitle As String
    ''' <summary>
    ''' Has no initializer, so it is Nothing until a caller assigns a list.
    ''' </summary>
    Public Property SectionDocuments As List(Of BriefDocInfo)
    Public Property ShowDocuments As Visibility
    Public Property CanExpand As Visibility
    Public Property CanCollapse As Visibility
    Public Property ShowSectionMoveButtons As Visibility
    Public Property SectionTOC As String


    ''' <summary>
    ''' The two page counters start at zero explicitly.
    ''' </summary>
    Public Property FirstSectionPage As Integer = 0
    Public Property TotalSectionPages As Integer = 0

End Class

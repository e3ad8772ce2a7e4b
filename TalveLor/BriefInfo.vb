' Holds one record's details as plain properties with no logic of its own.
Imports System.Windows

Public Class BriefInfo
    Public Property ID As Int32
    Public Property TITLE As String
    Public Property DESCRIPTION As String
    Public Property Finalised As Int32
    Public Property CreationDate As Date
    Public Property PublishDate As Date
    Public Property Location As String
    Public Property Author As String
    ''' <summary>
    ''' Both flags start Collapsed, so neither shows until a caller sets one, and nothing here keeps
    ''' them exclusive.
    ''' </summary>
    Public Property ShowAsOpen As Visibility = Visibility.Collapsed
    Public Property ShowAsClosed As Visibility = Visibility.Collapsed
End Class

' Holds one document's data for display in a WPF list: Visibility flags choose which type icon and
' optional fields show, and the other properties carry text, dates and identifiers. It has only
' auto-properties and no logic.
Imports System.Windows

Public Class DocumentListItem
    ''' <summary>
    ''' These flags are Visibility rather than Boolean, so they can bind straight to an element's
    ''' Visibility without a converter.
    ''' </summary>
    Public Property bTypeAudio As Visibility
    Public Property bTypeExcel As Visibility
    Public Property bTypeImage As Visibility
    Public Property bTypeHTML As Visibility
    Public Property bTypeMail As Visibility
    Public Property bTypeMovie As Visibility
    Public Property bTypePDF As Visibility
    Public Property bTypePowerPoint As Visibility
    Public Property bTypeUnknown As Visibility
    Public Property bTypeWord As Visibility
    Public Property OriginalOrder As Integer
    Public Property sType As String

    Public Property DocumentClassDescription As String
    Public Property DocumentDescription As String

    Public Property bShowSubject As Visibility
    Public Property Subject As String
    Public Property SortSubject As String
    Public Property bShowSource As Visibility
    Public Property DocSource As String
    Public Property FilePath As String
    Public Property IMDocID As String
    ''' <summary>
    ''' The display text is a separate string from the Date value below, and this class does not
    ''' keep the two in sync.
    ''' </summary>
    Public Property DocumentDisplayDate As String
    Public Property DocumentDate As Date
    Public Property bShowAttachedTo As Visibility
    Public Property AttachedTo As String
    Public Property ActionID As Integer
    Public Property TrackReference As Integer
    Public Property EMAIL As String
    Public Property EMAILFROM As String
    Public Property EMAILTO As String
    Public Property ActionType As String
    Public Property ActionTypeDescription As String
    Public Property ProcessType As String

End Class

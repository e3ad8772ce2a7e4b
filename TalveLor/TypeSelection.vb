''' <summary>
''' Holds a selection flag, a description and a filter string.
''' </summary>
Public Class TypeSelection


    Public Property IsSelected As Boolean
    Public Property Description As String
    Public Property Filter As String

End Class

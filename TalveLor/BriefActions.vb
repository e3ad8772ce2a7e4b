''' <summary>
''' Plain data holder pairing a flag for whether to act with a string naming the action.
''' </summary>
Public Class BriefActions
    Public Property DoAction As Boolean
    Public Property Action As String

End Class

''' <summary>
''' Plain data holder with four settable properties and no behaviour.
''' </summary>
Public Class BriefTemplateItem

    Public Property ID As Integer
    Public Property Title As String
    Public Property Author As String
    Public Property Description As String

End Class

' Loads SQL text, error messages and images from the executing assembly's embedded resources. Each
' call derives the assembly's short name and builds a ResourceManager for the base name
' "<name>.SQL", "<name>.Errors" or "<name>.<sResource>". It then fetches the entry by identifier.
' The two text getters fill the numbered placeholders %01 to %99 from their arguments. Every
' failure returns an empty string or Nothing instead of throwing.
Imports System.Resources
Imports System.Drawing

Class ResCode
    'MODULE:    ResCode.vb
    'PURPOSE:   Resources handling (SQL statements, errors, images)
    '       - replaces %01-99 with passed-in values
    '---------------------------------------------------------------------------------------
    '
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sIdentifier) Then Return ""

        Dim rm As ResourceManager
        Dim sResult As String
        Dim sName As String = ""

        Try
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
            sName = sName.Substring(0, sName.IndexOf(","))
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(sName) Then
            Return ""
        End If

        Try
            rm = New ResourceManager(sName & ".SQL", System.Reflection.Assembly.GetExecutingAssembly())
        Catch exrm As Exception
            Return ""
        End Try

        Try
            ' GetString returns Nothing for an unknown identifier and throws when the resource
            ' file itself is missing; both cases become an empty string.
            sResult = (rm.GetString(sIdentifier))
            If sResult Is Nothing Then Return ""
        Catch exrm As Exception
            Return ""
        End Try

        Dim iPos As Integer
        Dim iFull As Integer = sValues.Length
        ' Placeholders are filled from the last argument down, so text inserted for a higher
        ' number is then scanned for lower placeholders. With no arguments the template is
        ' returned unchanged.
        For iPos = iFull To 1 Step -1
            Dim sPos As String
            Dim sReplace As String
            sReplace = sValues(iPos - 1)
            If String.IsNullOrEmpty(sReplace) Then sReplace = ""
            ' Doubling the quotes keeps a value inside a quoted SQL literal, so O'Brien becomes
            ' O''Brien.
            sReplace = sReplace.Replace("'", "''")
            ' For iPos 3, "00" & "3" is "003", and its right two characters give the tag "%03".
            ' Every occurrence of that tag is replaced.
            sPos = Right$("00" & iPos.ToString, 2)
            sResult = sResult.Replace("%" + sPos, sReplace)
        Next

        Return sResult

    End Function

    ''' <summary>
    ''' Works like GetSQLStatement but reads "&lt;assembly name&gt;.Errors", and values are put in
    ''' as they are.
    ''' </summary>
    Friend Shared Function GetError(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String
        If String.IsNullOrEmpty(sIdentifier) Then Return ""

        Dim rm As ResourceManager
        Dim sResult As String
        Dim sName As String = ""

        Try
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
            sName = sName.Substring(0, sName.IndexOf(","))
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(sName) Then
            Return ""
        End If

        Try
            rm = New ResourceManager(sName & ".Errors", System.Reflection.Assembly.GetExecutingAssembly())
        Catch exrm As Exception
            Return ""
        End Try

        Try
            sResult = (rm.GetString(sIdentifier))
            If sResult Is Nothing Then Return ""
        Catch exrm As Exception
            Return ""
        End Try

        Dim iPos As Integer
        Dim iFull As Integer = sValues.Length
        For iPos = iFull To 1 Step -1
            Dim sPos As String
            Dim sReplace As String
            sReplace = sValues(iPos - 1)
            ' A Nothing argument is treated as empty, which removes its placeholder from the
            ' message.
            If String.IsNullOrEmpty(sReplace) Then sReplace = ""
            sPos = Right$("00" & iPos.ToString, 2)
            sResult = sResult.Replace("%" + sPos, sReplace)
        Next

        Return sResult


    End Function

    Friend Shared Function GetImage(ByVal sIdentifier As String, ByVal sResource As String) As System.Drawing.Bitmap
        If String.IsNullOrEmpty(sIdentifier) Then Return Nothing

        Dim rm As ResourceManager
        Dim oResult As System.Drawing.Bitmap
        Dim sName As String = ""

        Try
            sName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
            sName = sName.Substring(0, sName.IndexOf(","))
        Catch ex As Exception

        End Try

        If String.IsNullOrEmpty(sName) Then
            Return Nothing
        End If

        Try
            ' sResource picks the resource file, so "X" gives the base name "<assembly name>.X".
            rm = New ResourceManager(sName & "." & sResource, System.Reflection.Assembly.GetExecutingAssembly())
        Catch exrm As Exception
            Return Nothing
        End Try

        Try
            ' A missing entry is Nothing, which DirectCast passes through. An entry of another
            ' type throws InvalidCastException and also yields Nothing.
            oResult = DirectCast(rm.GetObject(sIdentifier), System.Drawing.Bitmap)
        Catch exrm As Exception
            oResult = Nothing
        End Try

        Return oResult
    End Function

End Class

Imports System.Reflection
Imports System.Resources

''' <summary>
''' Reads texts from the embedded .SQL and .Errors resources of this assembly and fills their
''' numbered placeholders.
''' </summary>
Friend Class ResCode

    'Returns the SQL statement with the placeholders replaced with the given values
    Friend Shared Function GetSQLStatement(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String

        ' Every failure path returns an empty string, so callers check for "" rather than
        ' catching.
        If String.IsNullOrEmpty(sIdentifier) Then Return ""

        'Find the SQL statement in the resource file that corresponds
        'to the given identifier
        Dim rm As ResourceManager
        Dim sFullyQualifiedNamespace As String = ""
        Try
            sFullyQualifiedNamespace = Assembly.GetExecutingAssembly.GetName.ToString
            ' The full name starts with "Name, Version=…"; the text before the first comma is the
            ' resource base name.
            sFullyQualifiedNamespace = sFullyQualifiedNamespace.Substring(0, sFullyQualifiedNamespace.IndexOf(","))
        Catch ex As Exception
            'if we cannot retrieve it, then go on
        End Try
        If String.IsNullOrEmpty(sFullyQualifiedNamespace) Then Return ""

        Try
            rm = New ResourceManager(sFullyQualifiedNamespace & ".SQL", Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try

        Dim sSQL As String
        Try
            sSQL = rm.GetString(sIdentifier)
            If sSQL Is Nothing Then Return ""
        Catch ex As Exception
            Return ""
        End Try

        'Replace the place holders with the values
        Dim iVar As Integer
        Dim sFind As String
        Dim sReplace As String

        ' Value n fills placeholder %0n, always written with two digits: the third value replaces
        ' "%03", the twelfth "%12".
        For iVar = sValues.Length To 1 Step -1

            sReplace = sValues(iVar - 1)
            ' A Nothing value becomes "", so its placeholder is removed instead of Replace
            ' throwing.
            If String.IsNullOrEmpty(sReplace) Then sReplace = ""
            ' Single quotes are doubled for SQL string literals: it's becomes it''s.
            sReplace = sReplace.Replace("'", "''")

            ' Only the last two digits are kept, so a 100th value would target "%00".
            sFind = Right("00" + iVar.ToString, 2)
            sSQL = sSQL.Replace("%" & sFind, sReplace)
        Next


        Return sSQL

    End Function


    'Returns the Error Message with the placeholders replaced with the given values
    Friend Shared Function GetError(ByVal sIdentifier As String, ByVal ParamArray sValues() As String) As String

        If String.IsNullOrEmpty(sIdentifier) Then Return ""

        'Find the error message in the resource file that corresponds
        'to the given identifier
        Dim rm As ResourceManager
        Dim sFullyQualifiedNamespace As String = ""
        Try
            sFullyQualifiedNamespace = Assembly.GetExecutingAssembly.GetName.ToString
            sFullyQualifiedNamespace = sFullyQualifiedNamespace.Substring(0, sFullyQualifiedNamespace.IndexOf(","))
        Catch ex As Exception
            'if we cannot retrieve it, then go on
        End Try
        If String.IsNullOrEmpty(sFullyQualifiedNamespace) Then Return ""

        Try
            rm = New ResourceManager(sFullyQualifiedNamespace & ".Errors", Assembly.GetExecutingAssembly)
        Catch ex As Exception
            Return ""
        End Try

        Dim sError As String
        Try
            sError = rm.GetString(sIdentifier)
            If sError Is Nothing Then Return ""
        Catch ex As Exception
            Return ""
        End Try

        'Replace the place holders with the values
        Dim iVar As Integer
        Dim sFind As String
        Dim sReplace As String

        For iVar = sValues.Length To 1 Step -1

            sReplace = sValues(iVar - 1)
            If String.IsNullOrEmpty(sReplace) Then sReplace = ""

            sFind = Right("00" + iVar.ToString, 2)
            sError = sError.Replace("%" & sFind, sReplace)
        Next


        Return sError

    End Function


End Class

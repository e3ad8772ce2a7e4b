Imports System.IO
Imports Microsoft.SqlServer.TransactSql.ScriptDom
Imports Xunit

''' <summary>
''' The SQL and image resources of TalveLor, read through its own ResCode: every statement a caller
''' names is there, takes its values as the callers pass them, parses as T-SQL and returns the
''' columns the caller reads.
''' </summary>
Public Class SqlResourceTests

    ''' <summary>
    ''' Statement name, number of values its callers pass, columns its callers read ("" none).
    ''' GetClientFolder is named by SQL.Designer.vb only. GetIMReference builds its SELECT as
    ''' dynamic SQL, so its IMReference column is not seen by the parser.
    ''' </summary>
    Private Shared ReadOnly masStatements As String(,) = {
        {"AddASection", "1", ""}, {"AddToDAIMList", "10", ""}, {"BriefTemplates", "1", "ID Title"},
        {"BriefTemplateSections", "1", "ID CoverPage Sequence Section"},
        {"CaseBriefs", "1", "ID TITLE DESCRIPTION Finalised CreationDate PublishDate Location Author"},
        {"CheckBDIMDocColumn", "0", ""}, {"CheckBriefTemplate", "1", "TOTAL"}, {"CheckMapField", "1", ""},
        {"CheckSQLExistence", "2", "TOTAL"}, {"ClearDAIMList", "1", ""}, {"CreateProcedureDocIM", "0", ""},
        {"CreateTableDAIMList", "0", ""}, {"CreateTableIManage", "0", ""}, {"CreateTableIManageCfg", "0", ""},
        {"DeleteBrief", "1", ""}, {"DeleteBriefTemplate", "1", ""}, {"DeleteSection", "1", ""},
        {"DocumentsNotInBrief", "3", "DocumentName IMDOCID TrackReference FileLocation FileDate DocumentType DocumentClass"},
        {"GenerateBrief", "13", ""}, {"GetBriefSections", "2", "SectionID CoverPage Sequence Section ID Title"},
        {"GetClientFolder", "1", "ClientFolder UNCClientFolder"},
        {"GetControl", "0", "USERPROMPT1 USERPROMPT2 USERPROMPT3"},
        {"GetDocumentsPage", "8", "ClassCode ClassDescription Type Filter totaldocs TYPE DocumentClassDescription " &
            "Document EMAIL SUBJECT ACTIONTYPE ActionTypeDescription PROCESSTYPE DOCUMENTSOURCE FILEPATH IMDocID " &
            "DocumentDate ACTIONID TRACKREFERENCE EMAILADDRESS ADDRESSTO"},
        {"GetFileLocations", "2", "Continue Error DocumentFolder UNCDocumentFolder UNCSCWPFolder UNCClientFolder"},
        {"GetIManageActivation", "0", "ACTIVE"}, {"GetIManageCfg", "0", "IManageInstance IManageDatabase MatterField"},
        {"GetIMReference", "2", ""}, {"GetEvlavelDocumentClasses", "0", "CLASSCODE CLASSDESCRIPTION"},
        {"GetLogon", "1", "CODE EMAIL NAME TEAM"}, {"GetSubjectLine", "3", "SubjectLine"},
        {"ListAllBriefTemplates", "0", "ID Title Author Description"},
        {"MatterTyping", "1", "MatterDescription ClientAddress ClientCode DepartmentCode Department FeeEarnerCode " &
            "FeeEarner MatterCode ClientName OldRef FeeEarnerTeam TeamName User1 User2 User3"},
        {"MoveBriefDocuments", "1", ""}, {"MoveBriefDocumentWithinSection", "3", ""}, {"MoveSectionBottom", "1", ""},
        {"MoveSectionDown", "1", ""}, {"MoveSectionTop", "1", ""}, {"MoveSectionUp", "1", ""},
        {"ReorderAllBriefDocuments", "1", ""}, {"SaveBriefTemplate", "4", ""},
        {"SectionDocuments", "1", "DocumentName recordid SortOrder IMDOCID TrackReference FileLocation Filedate DocumentType DocumentClass"},
        {"SetIManageActivation", "1", ""}, {"SetImanageCfg", "3", ""}, {"ToggleBriefLock", "1", ""},
        {"ToggleSectionType", "1", ""}, {"UpdateBriefDocumentDate", "2", ""}, {"UpdateBriefDocumentName", "2", ""},
        {"UpdateBriefSectionName", "2", ""}, {"UpdateBriefSettings", "4", ""}, {"UpdateDocumentClass", "2", ""}}

    ''' <summary>
    ''' Each value holds a quote, so a placeholder left outside a string literal breaks the parse.
    ''' </summary>
    <Fact>
    Public Sub EveryStatementIsThereParsesAndReturnsTheCallersColumns()
        ' Failures from every statement are gathered here rather than asserted one by one, so a
        ' single run reports each missing, unfilled, unparsable or column-short statement, and the
        ' one Assert.Empty at the end shows them all.
        Dim oErrors As New List(Of String)

        ' GetUpperBound(0) is the last row index of the two-dimensional table, so each statement
        ' row is visited once: column 0 is the name, column 1 the value count and column 2 the
        ' space-separated columns.
        For nRow As Integer = 0 To masStatements.GetUpperBound(0)
            Dim sName As String = masStatements(nRow, 0)
            ' VB array bounds are upper bounds, so a count of "3" gives three slots, asValues(0)
            ' to asValues(2), and "0" gives asValues(-1), an empty array, so statements that take
            ' no values get none.
            Dim asValues(CInt(masStatements(nRow, 1)) - 1) As String
            For nValue As Integer = 0 To asValues.Length - 1
                ' Each value is numbered and holds an apostrophe, e.g. the third is "O'Neil 3", so
                ' a placeholder outside quotes, or one whose quote is not doubled, leaves an
                ' unbalanced literal that the parser rejects.
                asValues(nValue) = "O'Neil " & (nValue + 1).ToString
            Next

            ' The array fills the same parameter that the other tests pass as separate arguments.
            Dim sSQL As String = TalveLor.ResCode.GetSQLStatement(sName, asValues)
            ' A missing name comes back empty, and an empty script would parse with no errors, so
            ' the row is recorded as missing and skipped.
            If String.IsNullOrEmpty(sSQL) Then
                oErrors.Add(sName & ": missing")
                Continue For
            End If
            ' A placeholder is % and two digits, like %01; one left after filling means the
            ' statement expects more values than its callers pass.
            If System.Text.RegularExpressions.Regex.IsMatch(sSQL, "%\d\d") Then oErrors.Add(sName & ": placeholder left")

            ' Parse reports problems through the out list rather than throwing; True turns quoted
            ' identifiers on for the 160 grammar.
            Dim oParseErrors As IList(Of ParseError) = Nothing
            Dim oScript As TSqlFragment = New TSql160Parser(True).Parse(New StringReader(sSQL), oParseErrors)
            ' Each error names the statement and the line inside it, so the fault can be found in
            ' a multi-line resource.
            For Each oError As ParseError In oParseErrors
                oErrors.Add(sName & ": line " & oError.Line.ToString & ": " & oError.Message)
            Next

            ' The visitor walks every node of the script, so a column can come from any SELECT
            ' statement in it, e.g. one inside a batch or a procedure body.
            Dim oFacts As New ScriptFacts
            oScript.Accept(oFacts)
            ' RemoveEmptyEntries turns the "" of statements whose callers read nothing into no
            ' names, so those rows only check presence and parsing; the Columns set ignores case,
            ' so CLASSCODE and ClassCode both match.
            For Each sColumn As String In masStatements(nRow, 2).Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                If Not oFacts.Columns.Contains(sColumn) Then oErrors.Add(sName & ": no column " & sColumn)
            Next
        Next

        Assert.Empty(oErrors)
    End Sub

    ''' <summary>
    ''' IManageHandler.CheckIManage runs each Create statement when CheckSQLExistence does not find
    ''' the object, so each must create exactly the dbo object that is looked for.
    ''' </summary>
    <Fact>
    Public Sub CreateStatementsMakeTheObjectsCheckIManageLooksFor()
        ' Each row pairs a Create statement with the object it must create, named without its
        ' schema.
        Dim asCreates As String(,) = {{"CreateTableIManage", "IManage"}, {"CreateProcedureDocIM", "ky_GetDocumentsIM"},
                                      {"CreateTableIManageCfg", "IManageCfg"}, {"CreateTableDAIMList", "DAIMList"}}
        For nRow As Integer = 0 To asCreates.GetUpperBound(0)
            Dim oFacts As New ScriptFacts
            Dim oParseErrors As IList(Of ParseError) = Nothing
            ' Create statements take no values, so only the name is passed; parse errors are
            ' collected but not asserted, and the check rests on what the visitor finds.
            Dim oScript As TSqlFragment = New TSql160Parser(True).Parse(
                New StringReader(TalveLor.ResCode.GetSQLStatement(asCreates(nRow, 0))), oParseErrors)
            oScript.Accept(oFacts)
            ' Comparing the whole Created list with one element means the script must create
            ' exactly one table or procedure, named with the dbo schema: an unqualified CREATE
            ' TABLE IManage gives "IManage" and fails.
            Assert.Equal({"dbo." & asCreates(nRow, 1)}, oFacts.Created.ToArray)
        Next
    End Sub

    <Fact>
    Public Sub ValuesFillThePlaceholdersInOrderWithQuotesDoubled()
        ' Thirteen values, the count the table gives GenerateBrief; the third holds two
        ' apostrophes to show how quotes are doubled.
        Dim sSQL As String = TalveLor.ResCode.GetSQLStatement("GenerateBrief", "H1", "C2", "O'Neil's brief", "D4", "A5",
                                                              "L6", "20240101", "20240102", "1", "42", "0", "1", "0")

        ' H1 is the first value, the date the eighth and 42 the tenth, so the fill keeps order;
        ' text goes in as N'...', dates through CONVERT style 112 (yyyymmdd) and numbers through
        ' CONVERT(int, '...').
        Assert.Contains("SET @sHandler = N'H1';", sSQL)
        ' Each single quote is doubled, the T-SQL escape inside a literal, so O'Neil's brief
        ' becomes O''Neil''s brief.
        Assert.Contains("SET @sTitle = N'O''Neil''s brief';", sSQL)
        Assert.Contains("SET @dPublished = CONVERT(datetime, '20240102', 112);", sSQL)
        Assert.Contains("SET @nCopyFromBrief = CONVERT(int, '42');", sSQL)
        Assert.Contains("SET @nCopyAll = CONVERT(int, '0');", sSQL)
    End Sub

    <Fact>
    Public Sub MissingStatementGivesNothingToRun()
        ' A missing name gives "" rather than Nothing or an exception, even when values are
        ' passed.
        Assert.Equal("", TalveLor.ResCode.GetSQLStatement("NoSuchStatement", "x"))
    End Sub

    <Fact>
    Public Sub PreviewWarningImageIsABitmapThatSavesAsPng()
        ' The Using disposes both the bitmap and the stream; GetImage takes the image name and a
        ' second name argument.
        Using oImage As System.Drawing.Bitmap = TalveLor.ResCode.GetImage("HTMLWarningPreview", "MyImages"),
              oStream As New MemoryStream
            ' Saving as PNG makes the bitmap's pixels be read, so a resource that is not a usable
            ' image fails here.
            oImage.Save(oStream, System.Drawing.Imaging.ImageFormat.Png)
            ' Only that something was written is checked, not its size or pixels.
            Assert.True(oStream.Length > 0)
        End Using
    End Sub

    ''' <summary>
    ''' Collects the column names of every SELECT that returns rows (not those that set variables)
    ''' and the tables and procedures a script creates.
    ''' </summary>
    Private Class ScriptFacts
        Inherits TSqlFragmentVisitor

        ''' <summary>
        ''' Case-insensitive, so a caller's column name matches whatever case the SQL uses.
        ''' </summary>
        Public ReadOnly Property Columns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>
        ''' A list rather than a set, so a script that creates the same object twice shows two
        ''' entries.
        ''' </summary>
        Public ReadOnly Property Created As New List(Of String)

        Public Overrides Sub Visit(oCreate As CreateTableStatement)
            ' The name's parts are joined as written: dbo.IManage gives "dbo.IManage", an
            ' unqualified name just "IManage".
            Created.Add(String.Join(".", oCreate.SchemaObjectName.Identifiers.Select(Function(o) o.Value)))
        End Sub

        Public Overrides Sub Visit(oCreate As CreateProcedureStatement)
            Created.Add(String.Join(".", oCreate.ProcedureReference.Name.Identifiers.Select(Function(o) o.Value)))
        End Sub

        Public Overrides Sub Visit(oSelect As SelectStatement)
            ' Only a plain query specification is read; a UNION or a parenthesised query gives
            ' Nothing and its columns are not collected.
            Dim oQuery As QuerySpecification = TryCast(oSelect.QueryExpression, QuerySpecification)
            If oQuery Is Nothing Then Return
            For Each oElement As SelectElement In oQuery.SelectElements
                Dim oScalar As SelectScalarExpression = TryCast(oElement, SelectScalarExpression)
                ' SELECT * and variable assignments such as SELECT @x = ... are other
                ' SelectElement types, so they add nothing; this is how selects that set variables
                ' are left out.
                If oScalar Is Nothing Then Continue For
                ' An alias wins, so COUNT(*) AS TOTAL adds TOTAL; without one, only a bare column
                ' reference counts, by its last part, so t.ClassCode adds ClassCode and an
                ' unaliased expression adds nothing.
                If oScalar.ColumnName IsNot Nothing Then
                    Columns.Add(oScalar.ColumnName.Value)
                ElseIf TypeOf oScalar.Expression Is ColumnReferenceExpression Then
                    Columns.Add(DirectCast(oScalar.Expression, ColumnReferenceExpression).MultiPartIdentifier.Identifiers.Last.Value)
                End If
            Next
        End Sub
    End Class

End Class

Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' The advanced matter search: a dialog that finds the matters of the practice by code, description,
''' client or old reference, and hands back the one the user picks.
''' </summary>
Public Class MatSearch

    ''' <summary>
    ''' The matters whose code, description, client name, client code or old reference contain the text (?1-?5),
    ''' limited to one fee earner when ?6 is not empty (?7 is the same code), with the columns the matter
    ''' lists read.
    ''' </summary>
    Private Const SQL_FIND_MATTERS As String =
        "SELECT TOP 500 c.CaseCode AS MatterCode, c.Description AS MatterDescription, k.Name AS ClientName, k.Address AS ClientAddress, " &
        "c.ClientCode, c.Department AS DepartmentCode, d.Description AS Department, c.FeeEarner AS FeeEarnerCode, h.Name AS FeeEarner, " &
        "c.OldRef, h.Team AS FeeEarnerTeam, t.Description AS TeamName, c.User1, c.User2, c.User3 " &
        "FROM dbo.Cases c LEFT JOIN dbo.Clients k ON k.ClientCode = c.ClientCode " &
        "LEFT JOIN dbo.Departments d ON d.Code = c.Department LEFT JOIN dbo.Handlers h ON h.Code = c.FeeEarner " &
        "LEFT JOIN dbo.Teams t ON t.Code = h.Team " &
        "WHERE (c.CaseCode LIKE ? OR c.Description LIKE ? OR k.Name LIKE ? OR c.ClientCode LIKE ? OR c.OldRef LIKE ?) " &
        "AND (? = '' OR c.FeeEarner = ?) " &
        "ORDER BY c.CaseCode"

    ''' <summary>The Evlavel connection the search runs on; the caller sets and closes it.</summary>
    Public Property oConn As GalvoNix.KHData

    ''' <summary>
    ''' Shows the search dialog, starting with sSearch (searched at once when not empty).
    ''' </summary>
    ''' <param name="sHandler">The current fee earner: "Only my matters" limits the search to the matters of this code.</param>
    ''' <param name="sSearch">The text to start with.</param>
    ''' <param name="bCancelled">True unless a matter was chosen.</param>
    ''' <param name="oOwner">The window the dialog belongs to, or Nothing.</param>
    ''' <param name="oSelected">The chosen matter; Nothing when cancelled.</param>
    ''' <param name="bMyMattersOnly">The starting state of "Only my matters".</param>
    ''' <param name="bAutoSelect">When sSearch finds exactly one matter, it is chosen without showing the dialog.</param>
    ''' <returns>True when a matter was chosen.</returns>
    Public Function AdvancedMatterSearch(sHandler As String, sSearch As String, ByRef bCancelled As Boolean, oOwner As Window,
                                         ByRef oSelected As MatterListEntry, bMyMattersOnly As Boolean, bAutoSelect As Boolean) As Boolean
        Dim oWindow As MatterSearchWindow

        bCancelled = True
        oSelected = Nothing

        If bAutoSelect AndAlso sSearch <> "" Then
            Dim colFound As List(Of MatterListEntry) = FindMatters(sSearch, If(bMyMattersOnly, sHandler, ""))
            If colFound.Count = 1 Then
                oSelected = colFound(0)
                bCancelled = False
                Return True
            End If
        End If

        oWindow = New MatterSearchWindow(Me, sHandler, sSearch, bMyMattersOnly)
        If oOwner IsNot Nothing Then oWindow.Owner = oOwner
        If oWindow.ShowDialog() = True AndAlso oWindow.SelectedMatter IsNot Nothing Then
            oSelected = oWindow.SelectedMatter
            bCancelled = False
        End If
        Return Not bCancelled
    End Function

    ''' <summary>
    ''' The matters that contain sSearch, of the fee earner sHandler ("" for all). Throws when the database
    ''' cannot be reached or the query fails.
    ''' </summary>
    Friend Function FindMatters(sSearch As String, sHandler As String) As List(Of MatterListEntry)
        Dim colMatters As New List(Of MatterListEntry)
        Dim oDbConn As OleDbConnection = oConn.EvlavelConnection()
        Dim sLike As String = "%" & sSearch & "%"

        If oDbConn Is Nothing Then Throw New InvalidOperationException(oConn.KHError())

        Using oCmd As New OleDbCommand(SQL_FIND_MATTERS, oDbConn)
            ' OLE DB parameters are positional: one for each ? in the order they stand.
            For nParam As Integer = 1 To 5
                oCmd.Parameters.AddWithValue("?" & nParam, sLike)
            Next
            oCmd.Parameters.AddWithValue("?6", sHandler)
            oCmd.Parameters.AddWithValue("?7", sHandler)

            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                While oReader.Read()
                    ' ToString gives "" for a NULL column.
                    colMatters.Add(New MatterListEntry With {
                        .Matter = oReader("MatterCode").ToString(),
                        .Description = oReader("MatterDescription").ToString(),
                        .Name = oReader("ClientName").ToString(),
                        .Address = oReader("ClientAddress").ToString(),
                        .ClientCode = oReader("ClientCode").ToString(),
                        .Dept = oReader("DepartmentCode").ToString(),
                        .DeptDescription = oReader("Department").ToString(),
                        .FE = oReader("FeeEarnerCode").ToString(),
                        .FEDescription = oReader("FeeEarner").ToString(),
                        .OldRef = oReader("OldRef").ToString(),
                        .Team = oReader("FeeEarnerTeam").ToString(),
                        .TeamDescription = oReader("TeamName").ToString(),
                        .User1 = oReader("User1").ToString(),
                        .User2 = oReader("User2").ToString(),
                        .User3 = oReader("User3").ToString()})
                End While
            End Using
        End Using
        Return colMatters
    End Function

End Class

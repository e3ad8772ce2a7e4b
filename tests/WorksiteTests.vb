Imports System.IO
Imports TalveLor
Imports Xunit

''' <summary>
''' Fetching iManage documents through IManageHandler.GetIMDocument, against the Worksite stand-in's folder store
''' (stubs/Worksite): the server is a folder, documents of client C and matter M sit in &lt;database&gt;/C/M/.
''' </summary>
Public Class WorksiteTests

    ''' <summary>
    ''' Builds a store with one document, DB/C1/M1/letter.txt, points IManageHandler at it and returns its root.
    ''' </summary>
    Private Function MakeStore() As String
        Dim sRoot As String = Path.Combine(Path.GetTempPath(), "wstest" & Guid.NewGuid.ToString("N"))
        Dim sMatter As String = Path.Combine(sRoot, "server", "DB", "C1", "M1")
        Directory.CreateDirectory(sMatter)
        Directory.CreateDirectory(Path.Combine(sRoot, "out"))
        File.WriteAllText(Path.Combine(sMatter, "letter.txt"), "Dear Sir")
        File.WriteAllText(Path.Combine(sMatter, "letter.txt.meta"), "description=Letter to client" & vbLf)
        IManageHandler.IManageServer = Path.Combine(sRoot, "server")
        Return sRoot
    End Function

    <Fact>
    Public Sub GetIMDocumentCopiesDocumentAndRetriesIntoNewFolder()
        Dim sRoot As String = MakeStore()
        Dim sOut As String = Path.Combine(sRoot, "out")
        Try
            Dim sFirst As String = IManageHandler.GetIMDocument("DB/C1/M1/letter.txt", sOut)
            Assert.Equal(Path.Combine(sOut, "letter.txt"), sFirst)
            Assert.Equal("Dear Sir", File.ReadAllText(sFirst))
            ' The copy is already there: the first GetCopy fails and the handler retries into a new folder.
            Dim sSecond As String = IManageHandler.GetIMDocument("DB/C1/M1/letter.txt", sOut)
            Assert.NotEqual(sFirst, sSecond)
            Assert.Equal("Dear Sir", File.ReadAllText(sSecond))
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub

    <Fact>
    Public Sub GetIMDocumentOfUnknownDocumentIsEmpty()
        Dim sRoot As String = MakeStore()
        Try
            Assert.Equal("", IManageHandler.GetIMDocument("DB/C1/M1/missing.txt", Path.Combine(sRoot, "out")))
        Finally
            Directory.Delete(sRoot, True)
        End Try
    End Sub
End Class

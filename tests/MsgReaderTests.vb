Imports System.IO
Imports OpenMcdf
Imports Xunit

''' <summary>
''' MsgReader.LoadFile on .msg files that the tests write with OpenMcdf ([MS-OXMSG] layout). MsgReader builds its
''' paths with "\" and takes the file's leaf name after the last "\", so the tests pass "folder\x.msg" and run with
''' MONO_IOMAP=all. Attachments and converted bodies go to %TEMP%\TempGuid\.
''' </summary>
Public Class MsgReaderTests
    Implements IDisposable

    Private ReadOnly msGuid As String = "MsgReaderTests-" & Guid.NewGuid().ToString("N")
    Private ReadOnly msTempFolder As String = Path.Combine(Path.GetTempPath(), msGuid)
    Private ReadOnly msMsgFolder As String = Path.Combine(Path.GetTempPath(), msGuid & "-in")
    ''' <summary>2024-03-05 10:30 UTC as a FILETIME.</summary>
    Private ReadOnly mnSent As Long = New DateTime(2024, 3, 5, 10, 30, 0, DateTimeKind.Utc).ToFileTimeUtc()

    Public Sub New()
        Directory.CreateDirectory(msMsgFolder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each sPath As String In {msTempFolder, msMsgFolder}
            If Directory.Exists(sPath) Then Directory.Delete(sPath, True)
        Next
    End Sub

#Region " Helpers "

    ''' <summary>
    ''' Writes x.msg with oFill and returns a reader (TempGuid set) that has loaded it.
    ''' </summary>
    Private Function Load(ByVal oFill As Action(Of RootStorage), Optional ByVal bHeader As Boolean = False) As MsgReader.MsgReader
        Using oRoot As RootStorage = RootStorage.Create(Path.Combine(msMsgFolder, "x.msg"), OpenMcdf.Version.V3, StorageModeFlags.None)
            AddFixed(oRoot, 32, &H390040UI, mnSent)
            oFill(oRoot)
        End Using
        Dim oReader As New MsgReader.MsgReader
        oReader.TempGuid = msGuid
        oReader.IncludeHeader = bHeader
        oReader.LoadFile(msMsgFolder & "\x.msg")
        Return oReader
    End Function

    Private Shared Sub AddStream(ByVal oStorage As Storage, ByVal sName As String, ByVal aData As Byte())
        Using oStream As CfbStream = oStorage.CreateStream(sName)
            oStream.Write(aData, 0, aData.Length)
        End Using
    End Sub

    ''' <summary>A PT_UNICODE property.</summary>
    Private Shared Sub AddString(ByVal oStorage As Storage, ByVal nId As Integer, ByVal sValue As String)
        AddStream(oStorage, "__substg1.0_" & nId.ToString("X4") & "001F", System.Text.Encoding.Unicode.GetBytes(sValue))
    End Sub

    ''' <summary>A PT_BINARY property.</summary>
    Private Shared Sub AddBinary(ByVal oStorage As Storage, ByVal nId As Integer, ByVal aData As Byte())
        AddStream(oStorage, "__substg1.0_" & nId.ToString("X4") & "0102", aData)
    End Sub

    ''' <summary>The property stream: a header of nHeader bytes and one fixed-length property (tag, 8-byte value).</summary>
    Private Shared Sub AddFixed(ByVal oStorage As Storage, ByVal nHeader As Integer, ByVal nTag As UInteger, ByVal nValue As Long)
        Dim aData(nHeader + 15) As Byte
        BitConverter.GetBytes(nTag).CopyTo(aData, nHeader)
        BitConverter.GetBytes(nValue).CopyTo(aData, nHeader + 8)
        AddStream(oStorage, "__properties_version1.0", aData)
    End Sub

    Private Shared Sub AddRecipient(ByVal oRoot As RootStorage, ByVal nIndex As Integer, ByVal nType As Integer, ByVal sName As String, ByVal sEmail As String)
        Dim oStorage As Storage = oRoot.CreateStorage("__recip_version1.0_#" & nIndex.ToString("X8"))
        AddFixed(oStorage, 8, &HC150003UI, nType)
        AddString(oStorage, &H3001, sName)
        AddString(oStorage, &H3003, sEmail)
    End Sub

    Private Shared Sub AddAttachment(ByVal oRoot As RootStorage, ByVal nIndex As Integer, ByVal sName As String, ByVal aData As Byte(), ByVal sContentId As String)
        Dim oStorage As Storage = oRoot.CreateStorage("__attach_version1.0_#" & nIndex.ToString("X8"))
        AddFixed(oStorage, 8, &H37050003UI, 1)
        AddString(oStorage, &H3707, sName)
        AddBinary(oStorage, &H3701, aData)
        If sContentId IsNot Nothing Then AddString(oStorage, &H3712, sContentId)
    End Sub

    ''' <summary>PR_RTF_COMPRESSED in the uncompressed form ("MELA"); the CRC is 0 there.</summary>
    Private Shared Function MelaRtf(ByVal sRtf As String) As Byte()
        Dim aRaw As Byte() = System.Text.Encoding.ASCII.GetBytes(sRtf)
        Dim aData(15 + aRaw.Length) As Byte
        BitConverter.GetBytes(aRaw.Length + 12).CopyTo(aData, 0)
        BitConverter.GetBytes(aRaw.Length).CopyTo(aData, 4)
        System.Text.Encoding.ASCII.GetBytes("MELA").CopyTo(aData, 8)
        aRaw.CopyTo(aData, 16)
        Return aData
    End Function

    Private Shared Sub FillSample(ByVal oRoot As RootStorage)
        AddString(oRoot, &H37, "Quarterly report")
        AddString(oRoot, &H1000, "See the figures.")
        AddString(oRoot, &H1013, "<html xmlns:o=""urn:x""><body>See the figures.</body></html>")
        AddString(oRoot, &HC1A, "Ann Smith")
        AddString(oRoot, &HC1F, "ann@example.com")
        AddRecipient(oRoot, 0, 1, "Bob Jones", "bob@example.com")
        AddRecipient(oRoot, 1, 2, "Carol White", "carol@example.com")
        AddRecipient(oRoot, 2, 3, "Dave Brown", "dave@example.com")
        AddAttachment(oRoot, 0, "a.pdf", {1, 2, 3}, Nothing)
    End Sub

#End Region

    <Fact>
    Public Sub LoadFile_ReadsFieldsAndRecipients()
        Dim oReader As MsgReader.MsgReader = Load(AddressOf FillSample)

        Assert.Equal("Quarterly report", oReader.Subject)
        Assert.Equal("See the figures.", oReader.Body)
        ' An HTML body with "<html " is kept as it is, with no conversion.
        Assert.Equal("<html xmlns:o=""urn:x""><body>See the figures.</body></html>", oReader.HTMLBody)
        Assert.Equal("Ann Smith", oReader.Sender())
        Assert.Equal("ann@example.com", oReader.SenderAddress())
        Assert.Equal(DateTime.FromFileTime(mnSent).ToString(), oReader.SentOn)
        Assert.Equal(3L, oReader.RecipientCount)
        Assert.Equal({"To", "CC", "BCC"}, {oReader.RecipientType(0), oReader.RecipientType(1), oReader.RecipientType(2)})
        Assert.Equal({"Bob Jones", "Carol White", "Dave Brown"}, {oReader.RecipientName(0), oReader.RecipientName(1), oReader.RecipientName(2)})
        Assert.Equal("carol@example.com", oReader.RecipientEmail(1))
    End Sub

    <Fact>
    Public Sub RtfBody_ConvertedToHtmlWithHeader()
        ' [MS-OXRTFCP]'s "LZFu" example with a back-reference: {\rtf1 WXYZWXYZWXYZWXYZWXYZ}. A Word HTML body is
        ' dropped (AllowWordHTML is off), so the RTF is converted.
        Dim aLzfu As Byte() = {&H1A, 0, 0, 0, &H1C, 0, 0, 0, &H4C, &H5A, &H46, &H75, &HE2, &HD4, &H4B, &H51,
                               &H41, 0, &H4, &H20, &H57, &H58, &H59, &H5A, &HD, &H6E, &H7D, &H1, &HE, &HB0}
        Dim oReader As MsgReader.MsgReader = Load(Sub(oRoot)
                                                      AddString(oRoot, &H37, "Re: plan Ω")
                                                      AddString(oRoot, &H1013, "<html xmlns:w=""urn:schemas-microsoft-com:office:word""><body>Word</body></html>")
                                                      AddBinary(oRoot, &H1009, aLzfu)
                                                  End Sub, True)

        Assert.Equal("{\rtf1 WXYZWXYZWXYZWXYZWXYZ}", oReader.RTFBody)
        Dim sHtml As String = oReader.HTMLBody
        Assert.Contains("WXYZWXYZWXYZWXYZWXYZ", sHtml)
        Assert.DoesNotContain("Word<", sHtml)
        ' The header table goes right after the opening body tag, its text as numeric entities.
        Assert.True(sHtml.IndexOf("<!-- [[ Fields-->") > sHtml.IndexOf("<body", StringComparison.OrdinalIgnoreCase))
        Assert.Contains("Re&#58; plan &#937;", sHtml)
        ' The RTF handed to the converter and the HTML are left in the TempGuid folder for the caller.
        Assert.Equal({"000001_x.msg.rtf", "000002_x.msg.html"}, Directory.GetFiles(msTempFolder).Select(Function(s) Path.GetFileName(s)).OrderBy(Function(s) s).ToArray())
        Assert.Contains("<!-- [[ Fields-->", File.ReadAllText(Path.Combine(msTempFolder, "000002_x.msg.html")))
    End Sub

    <Fact>
    Public Sub Attachments_WrittenAndCidReferencesRewritten()
        Dim sRtf As String = "{\rtf1\ansi\fromhtml1 {\*\htmltag64 <html><body>}{\*\htmltag84 <img src=""cid:img1@x"">}" &
                             "{\*\htmltag84 <img src=""cid:image002.png@01D2.5"">}{\*\htmltag </body></html>}}"
        Dim oReader As MsgReader.MsgReader = Load(Sub(oRoot)
                                                      AddBinary(oRoot, &H1009, MelaRtf(sRtf))
                                                      AddAttachment(oRoot, 0, "image001.png", {1, 2, 3}, "img1@x")
                                                      AddAttachment(oRoot, 1, "image002.png", {4, 5}, Nothing)
                                                      AddAttachment(oRoot, 2, "C:\docs\notes.txt", {6}, Nothing)
                                                  End Sub)

        ' Numbered by the count of files already in the folder; a path in the name is cut to its leaf.
        Assert.Equal(3L, oReader.AttachmentCount)
        Assert.Equal({"000001_image001.png", "000002_image002.png", "000003_notes.txt"}, {oReader.AttachmentFile(0), oReader.AttachmentFile(1), oReader.AttachmentFile(2)})
        Assert.Equal(New Byte() {4, 5}, File.ReadAllBytes(Path.Combine(msTempFolder, "000002_image002.png")))
        Assert.Equal(New Byte() {6}, File.ReadAllBytes(Path.Combine(msTempFolder, "000003_notes.txt")))
        ' By content id, and by cid:<filename>@... up to the closing quote.
        Dim sHtml As String = oReader.HTMLBody
        Assert.DoesNotContain("cid:", sHtml)
        Assert.Matches("src=""[^""]*/000001_image001.png""", sHtml)
        Assert.Matches("src=""[^""]*/000002_image002.png""", sHtml)
        ' The saved HTML names the files relative to its folder.
        Assert.Contains("src=""000001_image001.png""", File.ReadAllText(Directory.GetFiles(msTempFolder, "*.html").Single()))
    End Sub

    <Fact>
    Public Sub LoadFile_NotAMsg_ClearsFieldsAndCounts()
        Dim oReader As MsgReader.MsgReader = Load(AddressOf FillSample)
        File.WriteAllText(Path.Combine(msMsgFolder, "x.msg"), "not a compound file")

        oReader.LoadFile(msMsgFolder & "\x.msg")

        Assert.Equal("", oReader.Subject)
        Assert.Equal("", oReader.HTMLBody)
        Assert.Equal("", oReader.SenderAddress())
        Assert.Equal(0L, oReader.RecipientCount)
        Assert.Equal(0L, oReader.AttachmentCount)
        Assert.Equal("", oReader.RecipientName(0))
    End Sub

End Class

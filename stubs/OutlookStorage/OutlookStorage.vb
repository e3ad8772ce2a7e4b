' Replacement of iwantedue.OutlookStorage, the third-party Outlook .msg reader that MsgReader calls, written from
' MsgReader's calls only. It opens the .msg compound file through OpenMcdf and reads the MAPI properties as laid
' out by [MS-OXMSG]; the compressed RTF body is decompressed per [MS-OXRTFCP]. No directory (LDAP) lookup is made:
' FromAddress and FromAddressNOLDAP both give the address stored in the message.

Imports OpenMcdf

Public Class OutlookStorage

    ''' <summary>
    ''' PR_RECIPIENT_TYPE values; 3 (BCC) is left unnamed, MsgReader treats every other value as BCC.
    ''' </summary>
    Public Enum RecipientType
        Recipient_To = 1
        Recipient_CC = 2
    End Enum

    ''' <summary>
    ''' A message read from a .msg stream. The stream is copied, so the caller may close it once the constructor returns.
    ''' </summary>
    Public Class Message
        Implements IDisposable

        Private moRoot As RootStorage
        Private moProps As PropertyReader
        Private moRecipients As List(Of Recipient)
        Private moAttachments As List(Of Attachment)

        ''' <summary>
        ''' Throws when the stream is not a compound file.
        ''' </summary>
        Public Sub New(ByVal oStream As System.IO.Stream)
            Dim oCopy As New System.IO.MemoryStream()
            oStream.CopyTo(oCopy)
            oCopy.Position = 0
            moRoot = RootStorage.Open(oCopy, StorageModeFlags.None)
            moProps = New PropertyReader(moRoot, 32)
            moRecipients = New List(Of Recipient)
            moAttachments = New List(Of Attachment)
            For Each oEntry As EntryInfo In moRoot.EnumerateEntries()
                If oEntry.Type = EntryType.Storage Then
                    If oEntry.Name.StartsWith("__recip_version1.0_", StringComparison.OrdinalIgnoreCase) Then
                        moRecipients.Add(New Recipient(New PropertyReader(moRoot.OpenStorage(oEntry.Name), 8)))
                    ElseIf oEntry.Name.StartsWith("__attach_version1.0_", StringComparison.OrdinalIgnoreCase) Then
                        moAttachments.Add(New Attachment(New PropertyReader(moRoot.OpenStorage(oEntry.Name), 8)))
                    End If
                End If
            Next
            ' Storages are named by number (#00000000, #00000001 ...); keep that order.
            moRecipients.Sort(Function(a, b) String.CompareOrdinal(a.msName, b.msName))
            moAttachments.Sort(Function(a, b) String.CompareOrdinal(a.msName, b.msName))
        End Sub

        ''' <summary>PR_SUBJECT.</summary>
        Public ReadOnly Property Subject() As String
            Get
                Return moProps.GetString(&H37)
            End Get
        End Property

        ''' <summary>PR_BODY.</summary>
        Public ReadOnly Property BodyText() As String
            Get
                Return moProps.GetString(&H1000)
            End Get
        End Property

        ''' <summary>PR_RTF_COMPRESSED, decompressed; Nothing when the message has none.</summary>
        Public ReadOnly Property BodyRTF() As String
            Get
                Dim aData As Byte() = moProps.GetBinary(&H1009)
                If aData Is Nothing Then Return Nothing
                Return System.Text.Encoding.GetEncoding(28591).GetString(DecompressRTF(aData))
            End Get
        End Property

        ''' <summary>PR_HTML, as binary in the message's internet code page (PR_INTERNET_CPID) or as a string.</summary>
        Public ReadOnly Property BodyHTML() As String
            Get
                Dim aData As Byte() = moProps.GetBinary(&H1013)
                If aData Is Nothing Then Return moProps.GetString(&H1013)
                Dim nCodePage As Integer? = moProps.GetInt32(&H3FDE)
                If nCodePage.HasValue Then Return System.Text.Encoding.GetEncoding(nCodePage.Value).GetString(aData)
                Return System.Text.Encoding.UTF8.GetString(aData)
            End Get
        End Property

        ''' <summary>PR_SENDER_NAME.</summary>
        Public ReadOnly Property From() As String
            Get
                Return moProps.GetString(&HC1A)
            End Get
        End Property

        ''' <summary>PR_SENDER_SMTP_ADDRESS, else PR_SENDER_EMAIL_ADDRESS.</summary>
        Public ReadOnly Property FromAddress() As String
            Get
                Return FromAddressNOLDAP
            End Get
        End Property

        Public ReadOnly Property FromAddressNOLDAP() As String
            Get
                Dim sAddress As String = moProps.GetString(&H5D01)
                If String.IsNullOrEmpty(sAddress) Then sAddress = moProps.GetString(&HC1F)
                Return sAddress
            End Get
        End Property

        ''' <summary>PR_MESSAGE_DELIVERY_TIME, else PR_CLIENT_SUBMIT_TIME, as local time; Nothing when neither is set.</summary>
        Public ReadOnly Property ReceivedOrSentTime() As DateTime?
            Get
                Dim dTime As DateTime? = moProps.GetTime(&HE06)
                If Not dTime.HasValue Then dTime = moProps.GetTime(&H39)
                Return dTime
            End Get
        End Property

        Public ReadOnly Property Recipients() As List(Of Recipient)
            Get
                Return moRecipients
            End Get
        End Property

        Public ReadOnly Property Attachments() As List(Of Attachment)
            Get
                Return moAttachments
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            moRoot.Dispose()
        End Sub
    End Class

    Public Class Recipient
        Private moProps As PropertyReader
        Friend msName As String

        Friend Sub New(ByVal oProps As PropertyReader)
            moProps = oProps
            msName = oProps.msName
        End Sub

        ''' <summary>PR_RECIPIENT_TYPE.</summary>
        Public ReadOnly Property Type() As RecipientType
            Get
                Return CType(moProps.GetInt32(&HC15).GetValueOrDefault(), RecipientType)
            End Get
        End Property

        ''' <summary>PR_DISPLAY_NAME.</summary>
        Public ReadOnly Property DisplayName() As String
            Get
                Return moProps.GetString(&H3001)
            End Get
        End Property

        ''' <summary>PR_SMTP_ADDRESS, else PR_EMAIL_ADDRESS.</summary>
        Public ReadOnly Property Email() As String
            Get
                Return EmailNOLDAP
            End Get
        End Property

        Public ReadOnly Property EmailNOLDAP() As String
            Get
                Dim sAddress As String = moProps.GetString(&H39FE)
                If String.IsNullOrEmpty(sAddress) Then sAddress = moProps.GetString(&H3003)
                Return sAddress
            End Get
        End Property
    End Class

    Public Class Attachment
        Private moProps As PropertyReader
        Friend msName As String

        Friend Sub New(ByVal oProps As PropertyReader)
            moProps = oProps
            msName = oProps.msName
        End Sub

        ''' <summary>PR_ATTACH_LONG_FILENAME, else PR_ATTACH_FILENAME, else PR_DISPLAY_NAME.</summary>
        Public ReadOnly Property Filename() As String
            Get
                Dim sName As String = moProps.GetString(&H3707)
                If String.IsNullOrEmpty(sName) Then sName = moProps.GetString(&H3704)
                If String.IsNullOrEmpty(sName) Then sName = moProps.GetString(&H3001)
                Return sName
            End Get
        End Property

        ''' <summary>PR_ATTACH_DATA_BIN; Nothing for an attachment that holds no bytes (e.g. an embedded message).</summary>
        Public ReadOnly Property Data() As Byte()
            Get
                Return moProps.GetBinary(&H3701)
            End Get
        End Property

        ''' <summary>PR_ATTACH_CONTENT_ID; Nothing when not set.</summary>
        Public ReadOnly Property ContentId() As String
            Get
                Return moProps.GetString(&H3712)
            End Get
        End Property
    End Class

#Region "Helper Functions"

    ''' <summary>
    ''' Reads the properties of one storage (message, recipient or attachment): variable-length values from their
    ''' __substg1.0_IIIITTTT streams, fixed-length ones from the __properties_version1.0 stream, whose header is
    ''' 32 bytes for the message and 8 for a recipient or attachment, followed by 16-byte entries.
    ''' </summary>
    Friend Class PropertyReader
        Private moStorage As Storage
        Private mnHeaderSize As Integer
        Friend msName As String

        Friend Sub New(ByVal oStorage As Storage, ByVal nHeaderSize As Integer)
            moStorage = oStorage
            mnHeaderSize = nHeaderSize
            msName = oStorage.EntryInfo.Name
        End Sub

        Private Function ReadStream(ByVal sName As String) As Byte()
            Dim oStream As CfbStream = Nothing
            If Not moStorage.TryOpenStream(sName, oStream) Then Return Nothing
            Using oStream
                Dim oCopy As New System.IO.MemoryStream()
                oStream.CopyTo(oCopy)
                Return oCopy.ToArray()
            End Using
        End Function

        Private Function StreamName(ByVal nId As Integer, ByVal nType As Integer) As String
            Return "__substg1.0_" & nId.ToString("X4") & nType.ToString("X4")
        End Function

        ''' <summary>PT_UNICODE, else PT_STRING8 (in the default ANSI code page); trailing nulls removed.</summary>
        Friend Function GetString(ByVal nId As Integer) As String
            Dim aData As Byte() = ReadStream(StreamName(nId, &H1F))
            If aData IsNot Nothing Then Return System.Text.Encoding.Unicode.GetString(aData).TrimEnd(ChrW(0))
            aData = ReadStream(StreamName(nId, &H1E))
            If aData IsNot Nothing Then Return System.Text.Encoding.Default.GetString(aData).TrimEnd(ChrW(0))
            Return Nothing
        End Function

        ''' <summary>PT_BINARY.</summary>
        Friend Function GetBinary(ByVal nId As Integer) As Byte()
            Return ReadStream(StreamName(nId, &H102))
        End Function

        ''' <summary>The 8-byte value field of the fixed-length property nId of type nType, or Nothing.</summary>
        Private Function GetFixed(ByVal nId As Integer, ByVal nType As Integer) As Byte()
            Dim aData As Byte() = ReadStream("__properties_version1.0")
            If aData Is Nothing Then Return Nothing
            Dim nTag As UInteger = (CUInt(nId) << 16) Or CUInt(nType)
            For nPos As Integer = mnHeaderSize To aData.Length - 16 Step 16
                If BitConverter.ToUInt32(aData, nPos) = nTag Then
                    Dim aValue(7) As Byte
                    Array.Copy(aData, nPos + 8, aValue, 0, 8)
                    Return aValue
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>PT_LONG.</summary>
        Friend Function GetInt32(ByVal nId As Integer) As Integer?
            Dim aValue As Byte() = GetFixed(nId, &H3)
            If aValue Is Nothing Then Return Nothing
            Return BitConverter.ToInt32(aValue, 0)
        End Function

        ''' <summary>PT_SYSTIME (a FILETIME), as local time.</summary>
        Friend Function GetTime(ByVal nId As Integer) As DateTime?
            Dim aValue As Byte() = GetFixed(nId, &H40)
            If aValue Is Nothing Then Return Nothing
            Return DateTime.FromFileTime(BitConverter.ToInt64(aValue, 0))
        End Function
    End Class

    ''' <summary>
    ''' [MS-OXRTFCP]: a 16-byte header (COMPSIZE, RAWSIZE, COMPTYPE, CRC) and then, for "MELA", RAWSIZE bytes as they
    ''' are; for "LZFu", runs of a control byte whose bits (lowest first) mark a literal byte (0) or a big-endian
    ''' 16-bit reference (1) of a 12-bit offset into a 4096-byte dictionary and a 4-bit length (plus 2). The
    ''' dictionary starts with the spec's 207-byte preset text; a reference to the current write position ends the
    ''' data. The CRC is not checked.
    ''' </summary>
    Friend Shared Function DecompressRTF(ByVal aData As Byte()) As Byte()
        Const sPreset As String = "{\rtf1\ansi\mac\deff0\deftab720{\fonttbl;}{\f0\fnil \froman \fswiss \fmodern \fscript \fdecor MS Sans SerifSymbolArialTimes New RomanCourier{\colortbl\red0\green0\blue0" & vbCrLf & "\par \pard\plain\f0\fs20\b\i\u\tab\tx"
        Dim nCompSize As Integer = BitConverter.ToInt32(aData, 0)
        Dim nRawSize As Integer = BitConverter.ToInt32(aData, 4)
        Dim sCompType As String = System.Text.Encoding.ASCII.GetString(aData, 8, 4)
        Dim nEnd As Integer = Math.Min(aData.Length, nCompSize + 4)

        If sCompType = "MELA" Then
            Dim aRaw(nRawSize - 1) As Byte
            Array.Copy(aData, 16, aRaw, 0, nRawSize)
            Return aRaw
        End If
        If sCompType <> "LZFu" Then Throw New System.IO.InvalidDataException("Unknown compressed RTF type " & sCompType)

        Dim aDict(4095) As Byte
        Dim nWrite As Integer = System.Text.Encoding.ASCII.GetBytes(sPreset, 0, sPreset.Length, aDict, 0)
        Dim oOut As New System.IO.MemoryStream(nRawSize)
        Dim nPos As Integer = 16
        While nPos < nEnd
            Dim nControl As Integer = aData(nPos)
            nPos += 1
            For nBit As Integer = 0 To 7
                If nPos >= nEnd Then Exit For
                If (nControl And (1 << nBit)) = 0 Then
                    oOut.WriteByte(aData(nPos))
                    aDict(nWrite) = aData(nPos)
                    nWrite = (nWrite + 1) Mod 4096
                    nPos += 1
                Else
                    Dim nRef As Integer = (CInt(aData(nPos)) << 8) Or aData(nPos + 1)
                    nPos += 2
                    Dim nOffset As Integer = nRef >> 4
                    Dim nLength As Integer = (nRef And &HF) + 2
                    If nOffset = nWrite Then Return oOut.ToArray()
                    For i As Integer = 0 To nLength - 1
                        Dim nByte As Byte = aDict((nOffset + i) Mod 4096)
                        oOut.WriteByte(nByte)
                        aDict(nWrite) = nByte
                        nWrite = (nWrite + 1) Mod 4096
                    Next
                End If
            Next
        End While
        Return oOut.ToArray()
    End Function

#End Region

End Class

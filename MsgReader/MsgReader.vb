' Reads an Outlook .msg file through the OutlookStorage parser and keeps its subject, bodies,
' sender, sent time, recipients and attachments in private fields that callers read back through
' properties and index functions. LoadFile drives the work: it parses the file, then calls
' ProcessAttachments to write each attachment to a temp folder, then calls SetHTMLBody. When the
' message has no usable HTML body, SetHTMLBody converts the RTF or plain body to HTML, rewrites
' embedded image references to the saved attachment files and can insert a header table. TempGuid,
' AllowWordHTML, IncludeHeader, NoLDAP and OverrideFromAddress must be set before LoadFile to take
' effect.
Imports System.Windows.Forms

Public Class MsgReader
    Private mstrSubject As String
    Private mstrBody As String
    Private mstrRTFBody As String
    Private mstrHTMLBody As String
    Private mstrRecipientTypes() As String
    Private mstrRecipientNames() As String
    Private mstrRecipientEmails() As String
    Private mblnAllowWordHTML As Boolean
    Private mstrFileName As String
    ''' <summary>
    ''' Name of a subfolder under the system temp path where attachments and converted bodies are
    ''' written; empty means the temp path itself.
    ''' </summary>
    Private mstrTempGuid As String
    ''' <summary>
    ''' File names of the saved attachments, in the parser's attachment order: "prefix_leafname" on
    ''' success, or a full path ending in ".txt" when saving failed.
    ''' </summary>
    Private mstrAttachments() As String
    ''' <summary>
    ''' Content IDs matching mstrAttachments by index.
    ''' </summary>
    Private mstrAttachmentContentIDs() As String
    ''' <summary>
    ''' Temp folder as a Windows path ending in a backslash; set only by the TempGuid setter.
    ''' </summary>
    Private mstrTempLocation As String
    ''' <summary>
    ''' The same folder as a file URL with forward slashes, prefixed to attachment names when image
    ''' references in the HTML body are rewritten.
    ''' </summary>
    Private mstrHTMLTempLocation As String
    Private mstrFrom As String
    ''' <summary>
    ''' Not cleared at the start of LoadFile, so a value from OverrideFromAddress or a previous load
    ''' is kept unless NoLDAP is on.
    ''' </summary>
    Private mstrFromAddress As String
    Private msSent As String
    Private mblnIncludeMSGHeader As Boolean
    ''' <summary>
    ''' When True, sender and recipient addresses come from the parser's NOLDAP properties instead
    ''' of the normal ones.
    ''' </summary>
    Private mblnNoLDAP As Boolean
    ''' <summary>
    ''' Parses the file into the fields; on any failure all text fields are empty, the arrays stay
    ''' erased (counts return 0) and SentOn holds the current time.
    ''' </summary>
    Public Sub LoadFile(ByVal sFileName As String)
        Dim lngItem As Long
        Dim lngAlt As Long
        Dim oMsg As iwantedue.OutlookStorage.Message = Nothing
        Dim oRecipient As iwantedue.OutlookStorage.Recipient
        Dim lngSlash As Long
        Dim boolError As Boolean
        Dim oStream As System.IO.Stream
        Dim strAddress As String

        mstrSubject = ""
        mstrBody = ""
        mstrRTFBody = ""
        mstrHTMLBody = ""
        mstrFileName = ""
        mstrFrom = ""
        msSent = ""

        ' Keeps only the leaf name for naming temp files; for "C:\mail\a.msg" the last backslash
        ' is at 8 of 13, so Right takes 5 characters, "a.msg".
        lngSlash = InStrRev(sFileName, "\")
        If lngSlash > 0 Then
            mstrFileName = Right(sFileName, Len(sFileName) - lngSlash)
        Else
            mstrFileName = sFileName

        End If

        ' Erase sets each array to Nothing, which the count properties and index functions treat
        ' as empty if parsing fails.
        Erase mstrRecipientTypes
        Erase mstrRecipientNames
        Erase mstrRecipientEmails
        Erase mstrAttachments
        Erase mstrAttachmentContentIDs


        boolError = False
        ' The stream is disposed right after the Message is built, so the parser must have read
        ' what it needs by then.
        Try
            oStream = System.IO.File.OpenRead(sFileName)
            oMsg = New iwantedue.OutlookStorage.Message(oStream)
            oStream.Dispose()
        Catch ex As Exception
            If oStream IsNot Nothing Then oStream.Dispose()
            boolError = True
        End Try

        ' A second attempt reads a copy in the temp folder, which lets a file that could not be
        ' opened in place still load; the copy is deleted whether or not parsing succeeds.
        If boolError Then
            boolError = False
            'Errors in reading msg, try copying to temp and then process
            'If error, quit
            Dim strTempFile As String = ""
            Try
                strTempFile = System.IO.Path.GetTempFileName()
                System.IO.File.Copy(sFileName, strTempFile, True)
                oStream = System.IO.File.OpenRead(strTempFile)
                oMsg = New iwantedue.OutlookStorage.Message(oStream)
                oStream.Dispose()
                System.IO.File.Delete(strTempFile)
            Catch ex As Exception
                If oStream IsNot Nothing Then oStream.Dispose()
                If strTempFile <> "" Then System.IO.File.Delete(strTempFile)
                boolError = True
            End Try
        End If

        If boolError = False Then

            mstrSubject = RemoveChr0(oMsg.Subject)
            mstrBody = RemoveChr0(oMsg.BodyText)
            mstrRTFBody = RemoveChr0(oMsg.BodyRTF)
            mstrHTMLBody = RemoveChr0(oMsg.BodyHTML)
            mstrFrom = RemoveChr0(oMsg.From)
            ' Normalises Nothing to "" so the ElseIf test below works.
            If String.IsNullOrEmpty(mstrFromAddress) Then mstrFromAddress = ""
            If mblnNoLDAP Then
                mstrFromAddress = RemoveChr0(oMsg.FromAddressNOLDAP)
            ElseIf mstrFromAddress = "" Then
                ' Reads FromAddress up to two times, 200 ms apart, keeping the first result that
                ' contains "@"; after two misses the last value read is kept even without "@".
                lngAlt = 2
                While lngAlt > 0
                    mstrFromAddress = RemoveChr0(oMsg.FromAddress)
                    If InStr(mstrFromAddress, "@") Then Exit While
                    lngAlt = lngAlt - 1
                    System.Threading.Thread.Sleep(200)
                    ' DoEvents keeps a calling form responsive during the wait.
                    Application.DoEvents()
                End While
            End If

            ' Formatted with the current culture's date and time rules.
            msSent = oMsg.ReceivedOrSentTime.ToString

            If String.IsNullOrEmpty(mstrHTMLBody) Then mstrHTMLBody = ""
            ' An HTML body without an "<html " tag is dropped, which sends SetHTMLBody down the
            ' conversion path.
            If InStr(mstrHTMLBody, "<html ", CompareMethod.Text) = 0 Then
                mstrHTMLBody = ""
            End If
            ' Word-generated HTML is recognised by its Office Word schema namespace and dropped
            ' unless AllowWordHTML is set.
            If mblnAllowWordHTML = False Then
                If InStr(mstrHTMLBody, "urn:schemas-microsoft-com:office:word", CompareMethod.Text) > 0 Then
                    mstrHTMLBody = ""
                End If
            End If

            ' Count - 1 sizes each array to exactly Count elements; for zero recipients or
            ' attachments ReDim(-1) gives an empty array, not Nothing.
            ReDim mstrRecipientTypes(oMsg.Recipients.Count - 1)
            ReDim mstrRecipientNames(oMsg.Recipients.Count - 1)
            ReDim mstrRecipientEmails(oMsg.Recipients.Count - 1)
            ReDim mstrAttachments(oMsg.Attachments.Count - 1)
            ReDim mstrAttachmentContentIDs(oMsg.Attachments.Count - 1)

            ' Must run after the ReDims, since it fills mstrAttachments by index, and before
            ' SetHTMLBody, whose image rewriting reads those names.
            Call ProcessAttachments(oMsg)

            For lngItem = 0 To oMsg.Recipients.Count - 1
                oRecipient = oMsg.Recipients.Item(lngItem)
                ' Any type other than To or CC is recorded as "BCC".
                Select Case oRecipient.Type
                    Case iwantedue.OutlookStorage.RecipientType.Recipient_To
                        mstrRecipientTypes(lngItem) = "To"
                    Case iwantedue.OutlookStorage.RecipientType.Recipient_CC
                        mstrRecipientTypes(lngItem) = "CC"
                    Case Else
                        mstrRecipientTypes(lngItem) = "BCC"
                End Select
                mstrRecipientNames(lngItem) = RemoveChr0(oRecipient.DisplayName)

                ' A failing NOLDAP lookup shows a message box and leaves that recipient's address
                ' empty rather than stopping the load.
                If mblnNoLDAP Then
                    strAddress = ""
                    Try
                        strAddress = RemoveChr0(oRecipient.EmailNOLDAP)
                    Catch ex As Exception
                        MsgBox(ex.ToString & ": " & ex.Message)
                    End Try
                Else
                    strAddress = RemoveChr0(oRecipient.Email)
                End If
                If String.IsNullOrEmpty(strAddress) Then
                    mstrRecipientEmails(lngItem) = ""
                Else
                    mstrRecipientEmails(lngItem) = strAddress
                End If
            Next
            ' Runs while oMsg is still open because image rewriting reads each attachment's
            ' ContentId and Filename from it.
            Call SetHTMLBody(oMsg)
            oMsg.Dispose()
        Else
            'Error opening file, return empty strings
            mstrSubject = ""
            mstrBody = ""
            mstrRTFBody = ""
            mstrHTMLBody = ""
            mstrFrom = ""
            mstrFromAddress = ""
            ' Here SentOn gets the time of the failed load rather than a message time.
            msSent = Date.Now.ToString
        End If

    End Sub
    ''' <summary>
    ''' Setting this creates the temp subfolder if needed and recomputes both temp locations; it
    ''' must be set before LoadFile, since attachments and converted bodies are written there.
    ''' </summary>
    Public Property TempGuid() As String
        Get
            Return mstrTempGuid
        End Get
        Set(ByVal sNew As String)
            ' Records the step in progress so the error message box can show where the setter
            ' failed.
            Dim sProcessingStep As String = ""
            Try
                sProcessingStep = "Set mstrTempGuid"
                mstrTempGuid = sNew
                sProcessingStep = "Check Temp Path"
                ' For an empty value the tested path is the temp folder itself, so nothing new is
                ' created.
                If Not System.IO.Directory.Exists(System.IO.Path.GetTempPath & "\" & mstrTempGuid) Then
                    sProcessingStep = "Create Temp Path"
                    Call System.IO.Directory.CreateDirectory(System.IO.Path.GetTempPath & "\" & mstrTempGuid)
                End If
                sProcessingStep = "set location"
                If mstrTempGuid = "" Then
                    mstrTempLocation = System.IO.Path.GetTempPath() & "\"
                Else
                    mstrTempLocation = System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\"
                End If
                sProcessingStep = "check location"
                If Mid(mstrTempLocation, 2, 1) = ":" Then
                    sProcessingStep = "local location"
                    mstrHTMLTempLocation = "file://" & Replace(mstrTempLocation, "\", "/")
                Else
                    sProcessingStep = "UNC Path"
                    mstrHTMLTempLocation = "file:///" & Replace(mstrTempLocation, "\", "/")
                End If
            Catch ex As Exception
                MsgBox(sProcessingStep & " - " & ex.ToString & ": " & ex.Message)
            End Try

        End Set
    End Property
    Public ReadOnly Property SentOn() As String
        Get
            If String.IsNullOrEmpty(msSent) Then
                Return ""
            Else
                Return msSent
            End If
        End Get
    End Property
    Public Property AllowWordHTML() As Boolean
        Get
            Return mblnAllowWordHTML
        End Get
        Set(ByVal bAllow As Boolean)
            mblnAllowWordHTML = bAllow
        End Set
    End Property
    Public Property IncludeHeader() As Boolean
        Get
            Return mblnIncludeMSGHeader
        End Get
        Set(ByVal bYes As Boolean)
            mblnIncludeMSGHeader = bYes
        End Set
    End Property

    ''' <summary>
    ''' These getters turn Nothing into "", so callers always get a string.
    ''' </summary>
    Public ReadOnly Property Subject() As String
        Get
            If String.IsNullOrEmpty(mstrSubject) Then
                Return ""
            Else
                Return mstrSubject
            End If
        End Get
    End Property
    Public ReadOnly Property Body() As String
        Get
            If String.IsNullOrEmpty(mstrBody) Then
                Return ""
            Else
                Return mstrBody
            End If
        End Get
    End Property
    Public ReadOnly Property RTFBody() As String
        Get
            If String.IsNullOrEmpty(mstrRTFBody) Then
                Return ""
            Else
                Return mstrRTFBody
            End If
        End Get
    End Property
    Public ReadOnly Property HTMLBody() As String
        Get
            If String.IsNullOrEmpty(mstrHTMLBody) Then
                Return ""
            Else
                Return mstrHTMLBody
            End If
        End Get
    End Property
    ''' <summary>
    ''' Zero both before any load and after a failed one, since the array is erased.
    ''' </summary>
    Public ReadOnly Property AttachmentCount() As Long
        Get
            If mstrAttachments Is Nothing Then Return 0
            Return mstrAttachments.Length
        End Get
    End Property
    ''' <summary>
    ''' Returns "" for a negative or out-of-range index instead of throwing; the recipient functions
    ''' below follow the same pattern.
    ''' </summary>
    Public Function AttachmentFile(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If mstrAttachments IsNot Nothing AndAlso lItem < mstrAttachments.Length Then
            If String.IsNullOrEmpty(mstrAttachments(lItem)) Then Return ""
            Return mstrAttachments(lItem)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Counted from the email array, which LoadFile sizes the same as the type and name arrays.
    ''' </summary>
    Public ReadOnly Property RecipientCount() As Long
        Get
            If mstrRecipientEmails Is Nothing Then Return 0
            Return mstrRecipientEmails.Length
        End Get
    End Property
    Public Function RecipientType(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If mstrRecipientTypes IsNot Nothing AndAlso lItem < mstrRecipientTypes.Length Then
            If String.IsNullOrEmpty(mstrRecipientTypes(lItem)) Then Return ""
            Return mstrRecipientTypes(lItem)
        End If
        Return ""
    End Function
    Public Function RecipientName(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If mstrRecipientNames IsNot Nothing AndAlso lItem < mstrRecipientNames.Length Then
            If String.IsNullOrEmpty(mstrRecipientNames(lItem)) Then Return ""
            Return mstrRecipientNames(lItem)
        End If
        Return ""
    End Function
    Public Function RecipientEmail(ByVal lItem As Long) As String
        If lItem < 0 Then Return ""
        If mstrRecipientEmails IsNot Nothing AndAlso lItem < mstrRecipientEmails.Length Then
            If String.IsNullOrEmpty(mstrRecipientEmails(lItem)) Then Return ""
            Return mstrRecipientEmails(lItem)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Unlike the properties above, these two return the field as it stands.
    ''' </summary>
    Public Function Sender() As String
        Return mstrFrom
    End Function
    Public Function SenderAddress() As String
        Return mstrFromAddress
    End Function

    ''' <summary>
    ''' Writes each attachment's data to the temp folder under a numbered name and records that name
    ''' and its content ID; a failure on one attachment is handled inside the loop and does not stop
    ''' the rest.
    ''' </summary>
    Private Sub ProcessAttachments(ByVal oMsg As iwantedue.OutlookStorage.Message)
        Dim lngItem As Integer
        Dim oAttach As iwantedue.OutlookStorage.Attachment = Nothing
        Dim fs As System.IO.FileStream
        Dim strItemPrefix As String
        Dim strFullPath As String = ""
        Dim strAttachName As String = ""

        For lngItem = 0 To oMsg.Attachments.Count - 1
            Try
                oAttach = oMsg.Attachments.Item(lngItem)
                ' Only the leaf of the stored file name is used, so the file is written directly
                ' into the chosen temp folder.
                strAttachName = AttachmentLeafName(oAttach.Filename)
                'Get Last File
                If mstrTempGuid = "" Then
                    ' The prefix comes from the number of files already in the folder: with 42
                    ' files, 1000001 + 42 = 1000043 and Right(..., 6) gives "000043". Each write
                    ' adds a file, so the next attachment gets the next number.
                    strItemPrefix = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\").Length).ToString, 6)
                    strFullPath = System.IO.Path.GetTempPath()
                    If Right(strFullPath, 1) <> "\" Then strFullPath &= "\"
                    strFullPath &= strItemPrefix & "_" & strAttachName
                Else
                    strItemPrefix = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\").Length).ToString, 6)
                    strFullPath = System.IO.Path.GetTempPath()
                    If Right(strFullPath, 1) <> "\" Then strFullPath &= "\"
                    strFullPath &= mstrTempGuid & "\" & strItemPrefix & "_" & strAttachName
                End If

                ' Cuts the path at an embedded NUL character so File.Open gets a usable name.
                If (strFullPath.IndexOf(CChar(vbNullChar)) >= 0) Then strFullPath = strFullPath.Substring(0, strFullPath.IndexOf(CChar(vbNullChar)))
                fs = System.IO.File.Open(strFullPath, IO.FileMode.Create, IO.FileAccess.Write)
                fs.Write(oAttach.Data, 0, oAttach.Data.Length)
                fs.Close()
                fs.Dispose()
                ' Stored relative to the temp folder; SetHTMLImages prepends mstrHTMLTempLocation
                ' to build the image URL.
                mstrAttachments(lngItem) = strItemPrefix & "_" & strAttachName
                mstrAttachmentContentIDs(lngItem) = oAttach.ContentId
            Catch ex As Exception
                If fs IsNot Nothing Then fs.Dispose()
                ' On failure a small text file with a notice replaces the attachment, and its full
                ' path, not a relative name, is recorded.
                strFullPath = strFullPath & ".txt"
                mstrAttachments(lngItem) = strFullPath
                mstrAttachmentContentIDs(lngItem) = oAttach.ContentId
                'Attach error info
                System.IO.File.WriteAllText(strFullPath, "Attachment could not be processed")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns the text after the last "\", "/" or ":"; for "C:\x\y.png" this is "y.png", and a
    ''' name with none of them comes back unchanged.
    ''' </summary>
    Private Function AttachmentLeafName(ByVal strName As String) As String
        If String.IsNullOrEmpty(strName) Then Return ""
        Dim intPos As Integer = strName.LastIndexOfAny(New Char() {"\"c, "/"c, ":"c})
        If intPos >= 0 Then strName = strName.Substring(intPos + 1)
        Return strName
    End Function

    ''' <summary>
    ''' Points image references in the HTML body at the saved attachment files, matching first by
    ''' content ID and then by "cid:filename@" references.
    ''' </summary>
    Private Sub SetHTMLImages(ByVal oMsg As iwantedue.OutlookStorage.Message)
        Dim lngItem As Long

        For lngItem = 0 To oMsg.Attachments.Count - 1
            Dim oItem As iwantedue.OutlookStorage.Attachment
            oItem = oMsg.Attachments(lngItem)

            ' Every "cid:<ContentId>" occurrence is replaced by the file URL, for example
            ' "cid:abc" becomes the temp URL followed by "000043_logo.png".
            If oItem.ContentId IsNot Nothing Then
                If Trim(oItem.ContentId) <> "" Then
                    mstrHTMLBody = Replace(mstrHTMLBody, "cid:" & oItem.ContentId, mstrHTMLTempLocation & mstrAttachments(lngItem))


                End If
            End If

            Dim lngStart As Long
            Dim lngEnd As Long
            ' The second pass catches references built as "cid:" plus the attachment file name
            ' plus "@..." and is case-insensitive because of CompareMethod.Text.
            lngStart = InStr(mstrHTMLBody, "cid:" & oItem.Filename & "@", CompareMethod.Text)
            While lngStart > 0
                lngEnd = InStr(lngStart, mstrHTMLBody, """", CompareMethod.Text)
                If lngEnd > 0 Then
                    ' Replaces from "cid:" up to, but not including, the next double quote; Right
                    ' keeps the closing quote, so src="cid:a.png@x" becomes src="<url>" with the
                    ' quote intact.
                    mstrHTMLBody = Left(mstrHTMLBody, lngStart - 1) & mstrHTMLTempLocation & mstrAttachments(lngItem) & Right(mstrHTMLBody, Len(mstrHTMLBody) - lngEnd + 1)

                    ' The search restarts at the replaced text, so after a replacement the loop
                    ' moves on to the next occurrence; without a closing quote the loop ends.
                    lngStart = InStr(lngStart, mstrHTMLBody, "cid:" & oItem.Filename & "@", CompareMethod.Text)
                Else
                    lngStart = 0
                End If
            End While
        Next
    End Sub

    ''' <summary>
    ''' Only acts when no HTML body survived LoadFile's checks, so image rewriting and the optional
    ''' header apply only to converted bodies.
    ''' </summary>
    Private Sub SetHTMLBody(ByVal oMsg As iwantedue.OutlookStorage.Message)
        Dim lngStart As Long
        Dim lngEnd As Long

        If mstrHTMLBody <> "" Then
            Exit Sub
        End If

        ' The converter reads an input file, so the RTF or plain body is first written to the temp
        ' folder.
        Dim oConvert As New dtSearch.Engine.FileConverter
        Dim fs As System.IO.StreamWriter
        Dim strSubName As String
        Dim strTempFile As String

        ' RTF is preferred over plain text when both are present; the temp file is named with the
        ' same numbered prefix scheme as attachments plus the message file name.
        If Not String.IsNullOrEmpty(mstrRTFBody) Then
            'Save RTF to temp location
            If String.IsNullOrEmpty(mstrTempGuid) Then
                strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\").Length).ToString, 6)
                strTempFile = System.IO.Path.GetTempPath()
                Try
                    ' Adds a trailing backslash when the temp path lacks one; the empty Catch
                    ' covers a path too short for Substring.
                    If strTempFile.Substring(strTempFile.Length - 1) <> "\" Then strTempFile &= "\"
                Catch ex As Exception
                End Try
                strTempFile = strTempFile & strSubName & "_" & mstrFileName & ".rtf"
            Else
                strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\").Length).ToString, 6)
                strTempFile = System.IO.Path.GetTempPath()
                Try
                    If strTempFile.Substring(strTempFile.Length - 1) <> "\" Then strTempFile &= "\"
                Catch ex As Exception
                End Try
                strTempFile = strTempFile & mstrTempGuid & "\" & strSubName & "_" & mstrFileName & ".rtf"
            End If

            fs = New System.IO.StreamWriter(strTempFile)
            fs.Write(mstrRTFBody)
            fs.Dispose()
            oConvert.InputFile = strTempFile
        Else
            If Not String.IsNullOrEmpty(mstrBody) Then
                'Save Body to temp location
                'if Body is not empty create a text doc with body and convert to html.
                If String.IsNullOrEmpty(mstrTempGuid) Then
                    strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\").Length).ToString, 6)
                    strTempFile = System.IO.Path.GetTempPath()
                    Try
                        If strTempFile.Substring(strTempFile.Length - 1) <> "\" Then strTempFile &= "\"
                    Catch ex As Exception
                    End Try
                    strTempFile = strTempFile & strSubName & "_" & mstrFileName & ".txt"
                Else
                    strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\").Length).ToString, 6)
                    strTempFile = System.IO.Path.GetTempPath()
                    Try
                        If strTempFile.Substring(strTempFile.Length - 1) <> "\" Then strTempFile &= "\"
                    Catch ex As Exception
                    End Try
                    strTempFile = strTempFile & mstrTempGuid & "\" & strSubName & "_" & mstrFileName & ".txt"
                End If

                fs = New System.IO.StreamWriter(strTempFile)
                fs.Write(mstrBody)
                fs.Dispose()
                oConvert.InputFile = strTempFile
            End If
        End If

        oConvert.OutputFormat = dtSearch.Engine.OutputFormats.itHTML
        ' Output is returned as a string rather than written to a file.
        oConvert.OutputToString = True

        oConvert.Execute()
        mstrHTMLBody = oConvert.OutputString
        oConvert = Nothing

        'Save html to temp location
        If mstrTempGuid = "" Then
            ' The .html file name is chosen before image rewriting, using the same numbered prefix
            ' scheme.
            strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\").Length).ToString, 6)
            strTempFile = System.IO.Path.GetTempPath() & "\" & strSubName & "_" & mstrFileName & ".html"
        Else
            strSubName = Right((1000001 + System.IO.Directory.GetFiles(System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\").Length).ToString, 6)
            strTempFile = System.IO.Path.GetTempPath() & "\" & mstrTempGuid & "\" & strSubName & "_" & mstrFileName & ".html"
        End If

        ' Rewriting happens after conversion so that references in the converted HTML are the ones
        ' replaced.
        Call SetHTMLImages(oMsg)

        'Determine if Word prints useless table of properties
        lngStart = InStr(mstrHTMLBody, "<!-- field: Filename -->", CompareMethod.Text)
        ' The converter can emit a table of document properties; it is found by its "field:
        ' Filename" comment, backing up to the nearest "<table " before it.
        If lngStart > 0 Then
            lngStart = InStrRev(mstrHTMLBody, "<table ", lngStart, CompareMethod.Text)
            If lngStart > 0 Then
                lngEnd = InStr(lngStart, mstrHTMLBody, "</table>", CompareMethod.Text)
                ' Removes the table through its "</table>" tag: with length 100 and the tag
                ' starting at 50, it covers 50 to 57 and Right keeps the 43 characters from 58 on.
                If lngEnd > 0 Then
                    'Depending how file is created it might be table + tr, or table + tbody+tr
                    mstrHTMLBody = Left(mstrHTMLBody, lngStart - 1) & Right(mstrHTMLBody, Len(mstrHTMLBody) - lngEnd - 7)
                End If
            End If
        End If

        ' The header is inserted after image rewriting and table removal, so it is not affected by
        ' either.
        If mblnIncludeMSGHeader Then Call SetHTMLHeader(oMsg)

        'Remove Temp Dir
        fs = New System.IO.StreamWriter(strTempFile)
        ' Writes the HTML with the temp folder URL removed, leaving bare attachment names that
        ' resolve against the folder holding the .html file; mstrHTMLBody itself keeps the full
        ' URLs.
        fs.Write(Replace(mstrHTMLBody, mstrHTMLTempLocation, ""))
        fs.Dispose()

    End Sub

#Region "Helper Functions"

    ''' <summary>
    ''' Builds a table of sender, subject, recipients, sent date and a fixed type, with every value
    ''' escaped through ConvertPlaintextToHTML, and inserts it right after the opening BODY tag.
    ''' </summary>
    Private Sub SetHTMLHeader(ByVal oMsg As iwantedue.OutlookStorage.Message)
        Dim intCount As Integer
        Dim strWork As String
        Dim intPos As Integer
        ' Needs mstrRecipientNames to be sized, which LoadFile does before calling SetHTMLBody.
        If mstrHTMLBody = "" Then Exit Sub

        strWork = "<!-- [[ Fields-->"
        strWork += vbCrLf


        strWork += vbCrLf & "<TABLE border=1 cellspacing=0 cellpadding=2 bgcolor=""#ffffcc"" bordercolor=""#eeeecc"" style=""{margin-top: 2.53mm; margin-bottom: 2.53mm; }"">"
        strWork += vbCrLf & "    <TR>"
        strWork += vbCrLf & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Sender: </span></TD>"
        strWork += vbCrLf & "        <TD><!-- field: Sender --><span style=""font-size: 8pt; font-family: Tahoma; "">" & ConvertPlaintextToHTML(mstrFrom) & "<!-- field: --></span></TD>"
        strWork += vbCrLf & "    </TR>"
        strWork += vbCrLf

        'NOTE:  1. Insert Subject field, convert For HTML
        strWork += vbCrLf & "    <TR>"
        strWork += vbCrLf & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Subject: </span></TD>"

        strWork += vbCrLf & "        <TD><!-- field: Subject --><span style=""font-size: 8pt; font-family: Tahoma; "">" + ConvertPlaintextToHTML(mstrSubject) & "<!-- field: --></span></TD>"
        strWork += vbCrLf & "    </TR>"
        strWork += vbCrLf

        'NOTE:  2. Insert Recipient field
        'Need to convert For HTML
        strWork += vbCrLf & "    <TR>"
        strWork += vbCrLf & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Recipient: </span></TD>"

        strWork += vbCrLf & "        <TD><!-- field: Recipient --><span style=""font-size: 8pt; font-family: Tahoma; "">"
        ' Names are separated by "<br>", with none after the last one.
        For intCount = 0 To mstrRecipientNames.Length - 1
            strWork += ConvertPlaintextToHTML(mstrRecipientNames(intCount))
            If intCount < mstrRecipientNames.Length - 1 Then
                strWork += "<br>"
            End If
        Next

        strWork += vbCrLf & "        </TD>"
        strWork += vbCrLf & "    </TR>"
        strWork += vbCrLf

        'NOTE:  3. Insert Sent Date field, convert For HTML
        strWork += vbCrLf & "    <TR>"
        strWork += vbCrLf & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Sent Date: </span></TD>"

        strWork += vbCrLf & "        <TD><!-- field: Sent Date --><span style=""font-size: 8pt; font-family: Tahoma; "">" + ConvertPlaintextToHTML(msSent) & "<!-- field: --></span></TD>"
        strWork += vbCrLf & "    </TR>"
        strWork += vbCrLf

        'NOTE:  4. Insert Type field
        strWork += vbCrLf & "    <TR>"
        strWork += vbCrLf & "        <TD align=""right"" valign=""top"" width=""20%""><span style=""font-size: 8pt; font-family: Tahoma; font-weight: bold; "">Type: </span></TD>"

        ' The type cell always shows the fixed text "IPM.Note", whatever the message's own type.
        strWork += vbCrLf & "        <TD><!-- field: Type --><span style=""font-size: 8pt; font-family: Tahoma; "">" + ConvertPlaintextToHTML("IPM.Note") & "<!-- field: --></span></TD>"
        strWork += vbCrLf & "    </TR>"
        strWork += vbCrLf

        strWork &= vbCrLf & "</TABLE>"
        strWork += vbCrLf

        strWork += vbCrLf & "<!-- ]] Fields-->"



        ' The table goes just after the ">" that closes the first "<BODY" tag, matched without
        ' regard to case; HTML with no BODY tag is left unchanged.
        intPos = mstrHTMLBody.IndexOf("<BODY", StringComparison.CurrentCultureIgnoreCase)

        If intPos >= 0 Then
            intPos = mstrHTMLBody.IndexOf(">", intPos)
            If intPos >= 0 Then mstrHTMLBody = mstrHTMLBody.Insert(intPos + 1, strWork)
        End If


    End Sub
    ''' <summary>
    ''' Letters, digits, spaces, CR and LF pass through, and every other character becomes a numeric
    ''' entity of its Unicode code, for example "&lt;" becomes "&amp;#60;".
    ''' </summary>
    Private Function ConvertPlaintextToHTML(ByVal strOrg As String) As String
        Dim lngStart As Long
        Dim lngEnd As Long
        Dim strWork As String
        'Convert to html
        lngEnd = Len(strOrg)
        strWork = ""
        For lngStart = 1 To lngEnd
            Select Case Mid(strOrg, lngStart, 1)
                Case " "
                    strWork &= Mid(strOrg, lngStart, 1)
                Case vbLf
                    strWork &= Mid(strOrg, lngStart, 1)
                Case vbCr
                    strWork &= Mid(strOrg, lngStart, 1)
                Case "a" To "z"
                    strWork &= Mid(strOrg, lngStart, 1)
                Case "A" To "Z"
                    strWork &= Mid(strOrg, lngStart, 1)
                Case "0" To "9"
                    strWork &= Mid(strOrg, lngStart, 1)
                Case Else
                    strWork &= "&#" & AscW(Mid(strOrg, lngStart, 1)) & ";"
            End Select
        Next
        'Replace html LineFeed
        strWork = Replace(strWork, vbCrLf, "<br>")
        ' vbCrLf is replaced first so a CR LF pair gives one "<br>" instead of two; lone CR and LF
        ' are handled afterwards.
        strWork = Replace(strWork, vbCr, "<br>")
        strWork = Replace(strWork, vbLf, "<br>")
        Return strWork
    End Function
    ''' <summary>
    ''' Returns the text before the first NUL character, "" for Nothing or empty input, and the
    ''' whole string when there is no NUL.
    ''' </summary>
    Private Function RemoveChr0(ByVal strOriginal As String) As String
        Dim iLength As Integer

        Try
            If String.IsNullOrEmpty(strOriginal) Then
                Return ""
            End If

            iLength = strOriginal.IndexOf(CChar(vbNullChar))
            If iLength >= 0 Then
                Return strOriginal.Substring(0, iLength)
            Else
                Return strOriginal
            End If
        Catch ex As Exception
            'Error,ignore
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Sets the sender address from caller text after stripping surrounding brackets; LoadFile
    ''' keeps it unless NoLDAP is on.
    ''' </summary>
    Public Sub OverrideFromAddress(ByVal sNew As String)
        mstrFromAddress = RemoveEmailBrackets(sNew)
    End Sub
    ''' <summary>
    ''' Must be called before LoadFile to choose the address source.
    ''' </summary>
    Public Sub NoLDAP(ByVal bNo As Boolean)
        mblnNoLDAP = bNo
    End Sub

    ''' <summary>
    ''' Narrows text to the part inside brackets that enclose the "@", trying &lt;&gt;, (), [] and
    ''' {} in that order; text without "@" is returned unchanged.
    ''' </summary>
    Private Function RemoveEmailBrackets(ByVal strWork As String) As String
        If String.IsNullOrEmpty(strWork) Then
            Return ""
        End If

        ' All later searches are anchored on this position, found once in the original text.
        Dim intPos As Integer = strWork.IndexOf("@")
        If intPos < 0 Then Return strWork

        Dim intStart As Integer
        Dim intEnd As Integer

        intStart = -1
        ' Searches back from the "@" for the opening bracket and forward for the closing one; when
        ' an earlier step has shortened the string, intPos can lie past its end, the search throws
        ' and the catch leaves -1.
        Try
            intStart = strWork.LastIndexOf("<", intPos)
        Catch ex As Exception
        End Try
        intEnd = -1
        Try
            intEnd = strWork.IndexOf(">", intPos)
        Catch ex As Exception
        End Try
        ' Both brackets must be found; the text strictly between them is kept.
        If (intStart >= 0 AndAlso intEnd > 0) Then
            strWork = strWork.Substring(intStart + 1, intEnd - intStart - 1)
        End If
        ' The remaining bracket types repeat the same steps on the already narrowed text.
        intStart = -1
        Try
            intStart = strWork.LastIndexOf("(", intPos)
        Catch ex As Exception
        End Try
        intEnd = -1
        Try
            intEnd = strWork.IndexOf(")", intPos)
        Catch ex As Exception
        End Try
        If (intStart >= 0 AndAlso intEnd > 0) Then
            strWork = strWork.Substring(intStart + 1, intEnd - intStart - 1)
        End If
        intStart = -1
        Try
            intStart = strWork.LastIndexOf("[", intPos)
        Catch ex As Exception
        End Try
        intEnd = -1
        Try
            intEnd = strWork.IndexOf("]", intPos)
        Catch ex As Exception
        End Try
        If (intStart >= 0 AndAlso intEnd > 0) Then
            strWork = strWork.Substring(intStart + 1, intEnd - intStart - 1)
        End If
        intStart = -1
        Try
            intStart = strWork.LastIndexOf("{", intPos)
        Catch ex As Exception
        End Try
        intEnd = -1
        Try
            intEnd = strWork.IndexOf("}", intPos)
        Catch ex As Exception
        End Try
        If (intStart >= 0 AndAlso intEnd > 0) Then
            strWork = strWork.Substring(intStart + 1, intEnd - intStart - 1)
        End If

        Return strWork
    End Function


#End Region

End Class

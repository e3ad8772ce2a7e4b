''' <summary>
''' Reads one .msg file with MsgReader and prints what it found:
'''   MONO_IOMAP=all mono MsgReaderExample.exe some.msg
''' Attachments and the HTML body are written to a new folder under the temp folder.
''' </summary>
Module Program
    Function Main(ByVal sArgs() As String) As Integer
        If sArgs.Length < 1 Then
            Console.WriteLine("usage: mono MsgReaderExample.exe some.msg")
            Return 1
        End If
        Dim sFullName As String = System.IO.Path.GetFullPath(sArgs(0))
        Dim sGuid As String = Guid.NewGuid().ToString()
        Dim sFolder As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), sGuid)
        Dim oReader As New MsgReader.MsgReader
        Dim nItem As Integer

        oReader.TempGuid = sGuid
        oReader.IncludeHeader = True
        oReader.NoLDAP(True)
        ' MsgReader takes the leaf name after the last "\", as on Windows.
        oReader.LoadFile(System.IO.Path.GetDirectoryName(sFullName) & "\" & System.IO.Path.GetFileName(sFullName))

        Console.WriteLine("Subject:    " & oReader.Subject)
        Console.WriteLine("Sender:     " & oReader.Sender() & " <" & oReader.SenderAddress() & ">")
        Console.WriteLine("Sent:       " & oReader.SentOn)
        For nItem = 0 To CInt(oReader.RecipientCount) - 1
            Console.WriteLine("Recipient:  " & oReader.RecipientType(nItem) & ": " & oReader.RecipientName(nItem) & " <" & oReader.RecipientEmail(nItem) & ">")
        Next
        For nItem = 0 To CInt(oReader.AttachmentCount) - 1
            Console.WriteLine("Attachment: " & System.IO.Path.Combine(sFolder, oReader.AttachmentFile(nItem)))
        Next

        ' A body converted from RTF or text is saved by LoadFile as NNNNNN_<name>.html; an HTML body the message
        ' already had is saved here.
        Dim sHtmlFiles() As String = System.IO.Directory.GetFiles(sFolder, "*.html")
        Dim sHtmlFile As String
        If sHtmlFiles.Length > 0 Then
            sHtmlFile = sHtmlFiles(0)
        Else
            sHtmlFile = System.IO.Path.Combine(sFolder, System.IO.Path.GetFileName(sFullName) & ".html")
            System.IO.File.WriteAllText(sHtmlFile, oReader.HTMLBody)
        End If
        Console.WriteLine("HTML body:  " & sHtmlFile)
        Return 0
    End Function
End Module

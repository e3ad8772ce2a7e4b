' Turns an Outlook message file into a mirror document. It first extracts the message body into a
' per-call temporary folder, then passes that file to CreateMirrorWord. When chkUseOutlook is
' checked, Outlook automation saves the message as RTF. If no RTF appears, the MsgReader library
' is used instead, writing the RTF body or else the HTML body. An HTML file is tried before RTF,
' and the temp folder is removed only after a conversion succeeds.
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Office.Interop.Word
Imports vb = Microsoft.VisualBasic
Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    Private Function CreateMirrorMSG(sOriginal As String, sMirror As String, sGuid As String) As Boolean
        ' An empty GUID gets a new hyphen-free one, which names the temp folder so each call works
        ' in its own directory.
        If String.IsNullOrEmpty(sGuid) Then sGuid = Guid.NewGuid.ToString().Replace("-", "")
        Dim sTemp As String = System.IO.Path.GetTempPath()
        Dim sFiles As String()
        Dim sExt As String = ""
        If Right(sTemp, 1) <> "\" Then sTemp += "\"
        sTemp += sGuid
        System.IO.Directory.CreateDirectory(sTemp)
        Dim oOutlook As Microsoft.Office.Interop.Outlook.Application = Nothing
        If chkUseOutlook.IsChecked Then
            Try
                ' Outlook is obtained in three steps: attach to a running instance, then
                ' GetObject, then CreateObject. Failures are swallowed, so oOutlook stays Nothing
                ' and the MsgReader path runs.
                oOutlook = System.Runtime.InteropServices.Marshal.GetActiveObject("Outlook.Application")
            Catch ex As Exception

            End Try
            If oOutlook Is Nothing Then
                Try
                    oOutlook = GetObject("", "Outlook.Application")
                Catch ex2 As Exception
                    Try
                        oOutlook = CreateObject("Outlook.Application")
                    Catch ex3 As Exception

                    End Try
                End Try
            End If
        End If
        If oOutlook IsNot Nothing Then
            Try
                Dim oMail As Microsoft.Office.Interop.Outlook.MailItem = oOutlook.Session.OpenSharedItem(sOriginal)
                oMail.SaveAs(sTemp + "\OLMsg.rtf", Microsoft.Office.Interop.Outlook.OlSaveAsType.olRTF)
                oMail.Close(Microsoft.Office.Interop.Outlook.OlInspectorClose.olDiscard)
                ' Outlook is quit only when it has no active window, so an instance showing a
                ' window keeps running.
                If oOutlook.ActiveWindow Is Nothing Then
                    oOutlook.Quit()
                    oOutlook = Nothing
                End If
            Catch ex As Exception

            End Try
        End If
        sFiles = System.IO.Directory.GetFiles(sTemp)
        If Not System.IO.File.Exists(sTemp + "\OLMsg.rtf") Then
            Dim msg As MsgReader.MsgReader = New MsgReader.MsgReader()
            msg.AllowWordHTML = False
            msg.IncludeHeader = True
            msg.NoLDAP(True)
            msg.TempGuid = sGuid
            msg.LoadFile(sOriginal)
            ' The folder is listed again after LoadFile, and the body is written only if the
            ' folder is still empty.
            sFiles = System.IO.Directory.GetFiles(sTemp)
            If sFiles.Count = 0 Then
                If msg.RTFBody <> "" Then
                    System.IO.File.WriteAllText(sTemp + "\OLMsg.rtf", msg.RTFBody)
                ElseIf msg.HTMLBody <> "" Then
                    System.IO.File.WriteAllText(sTemp + "\OLMsg.html", msg.HTMLBody)
                End If
            End If
            sFiles = System.IO.Directory.GetFiles(sTemp)
            msg = Nothing
        End If
        For Each s As String In sFiles
            sExt = ""
            Try
                ' The extension is the text after the last dot. A name without a dot yields the
                ' whole path, which matches neither HTML nor RTF.
                sExt = s.Substring(s.LastIndexOf(".") + 1).ToUpper
                s = s.Substring(s.LastIndexOf("\") + 1)
                If sExt = "HTML" Then
                    If CreateMirrorWord(sTemp + "\" + s, sMirror, sGuid, True) Then
                        Try
                            System.IO.Directory.Delete(sTemp, True)
                        Catch ex As Exception

                        End Try
                        Return True
                    End If
                    ' Only the first HTML file is tried. If it fails, the RTF loop below still
                    ' gets a chance.
                    Exit For
                End If
            Catch ex As Exception

            End Try
        Next
        For Each s As String In sFiles
            sExt = ""
            Try
                sExt = s.Substring(s.LastIndexOf(".") + 1).ToUpper
                s = s.Substring(s.LastIndexOf("\") + 1)
                If sExt = "RTF" Then
                    If CreateMirrorWord(sTemp + "\" + s, sMirror, sGuid, True) Then
                        Try
                            System.IO.Directory.Delete(sTemp, True)
                        Catch ex As Exception

                        End Try
                        Return True
                    End If
                    Exit For
                End If
            Catch ex As Exception

            End Try
        Next

        ' No file was converted here, and the temp folder is left in place.
        Return False
    End Function


End Class

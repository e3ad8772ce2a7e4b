' Stand-in for Microsoft Outlook as reached through Microsoft.Office.Interop.Outlook. Application carries the ProgId
' "Outlook.Application", so GetObject("", ...) and CreateObject(...) make one on Mono. It has no mail store and no
' window: an e-mail opened with OpenSharedItem only remembers its path, SaveAs throws (nothing is converted to RTF),
' and there is no active window, explorer or inspector until asked for.

Imports System.Runtime.InteropServices

Namespace Microsoft.Office.Interop.Outlook

    Public Enum OlSaveAsType
        olRTF = 1
    End Enum

    Public Enum OlInspectorClose
        olDiscard = 1
    End Enum

    Public Enum OlDefaultFolders
        olFolderInbox = 6
    End Enum

    ''' <summary>
    ''' An Outlook instance with its one MAPI session.
    ''' </summary>
    <ProgId("Outlook.Application")>
    Public Class Application
        Private ReadOnly moSession As New [NameSpace]()

        Public ReadOnly Property Session As [NameSpace]
            Get
                Return moSession
            End Get
        End Property

        ''' <summary>
        ''' The session; "MAPI" is the only kind there is.
        ''' </summary>
        Public Function GetNamespace(ByVal Type As String) As [NameSpace]
            Return moSession
        End Function

        ''' <summary>
        ''' Always Nothing: the stand-in shows no window.
        ''' </summary>
        Public Function ActiveWindow() As Object
            Return Nothing
        End Function

        ''' <summary>
        ''' Always Nothing: no explorer window is open.
        ''' </summary>
        Public Function ActiveExplorer() As Explorer
            Return Nothing
        End Function

        ''' <summary>
        ''' Always Nothing: no item window is open.
        ''' </summary>
        Public Function ActiveInspector() As Inspector
            Return Nothing
        End Function

        ''' <summary>
        ''' Does nothing: there is no Outlook process to end.
        ''' </summary>
        Public Sub Quit()
        End Sub
    End Class

    ''' <summary>
    ''' The MAPI session: opens .msg files and hands out default folders.
    ''' </summary>
    Public Class [NameSpace]
        ''' <summary>
        ''' Opens an .msg file as a MailItem that remembers its path. A missing file throws, as in Outlook.
        ''' </summary>
        Public Function OpenSharedItem(ByVal Path As String) As Object
            If IO.File.Exists(Path) = False Then
                Throw New IO.FileNotFoundException("Outlook stand-in: the file does not exist.", Path)
            End If
            Return New MailItem(Path)
        End Function

        Public Function GetDefaultFolder(ByVal FolderType As OlDefaultFolders) As MAPIFolder
            Return New MAPIFolder()
        End Function
    End Class

    ''' <summary>
    ''' A mail folder. It has no items and no window.
    ''' </summary>
    Public Class MAPIFolder
        ''' <summary>
        ''' Does nothing: the stand-in shows no window.
        ''' </summary>
        Public Sub Display()
        End Sub

        Public Function GetExplorer() As Explorer
            Return New Explorer()
        End Function
    End Class

    ''' <summary>
    ''' A folder view. It has no window, so it gives no window handle.
    ''' </summary>
    Public Class Explorer
        ''' <summary>
        ''' Does nothing: there is no window to bring forward.
        ''' </summary>
        Public Sub Activate()
        End Sub
    End Class

    ''' <summary>
    ''' An item window; the stand-in never has one open.
    ''' </summary>
    Public Class Inspector
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' An e-mail opened from a file: its path only.
    ''' </summary>
    Public Class MailItem
        Private msPath As String

        Friend Sub New(ByVal sPath As String)
            msPath = sPath
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in converts nothing, so no RTF is written.
        ''' </summary>
        Public Sub SaveAs(ByVal Path As String, ByVal Type As OlSaveAsType)
            Throw New NotSupportedException("Outlook stand-in: '" & msPath & "' is not converted to '" & Path & "'.")
        End Sub

        ''' <summary>
        ''' Releases the item: it forgets its path.
        ''' </summary>
        Public Sub Close(ByVal SaveMode As OlInspectorClose)
            msPath = ""
        End Sub
    End Class

End Namespace

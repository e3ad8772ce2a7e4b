' Stand-in for Microsoft PowerPoint as reached through Microsoft.Office.Interop.PowerPoint. TalveLor creates it only
' through its COM class id (Type.GetTypeFromCLSID + Activator.CreateInstance), which this stand-in does not fake. On
' Mono 6.8 that creation does not throw: it aborts the whole process (a native assertion), so CreateMirrorPowerpoint
' cannot run there. The members below let the caller compile; they open presentations by remembering their path, and
' export and printing throw.

Imports Microsoft.Office.Core

Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpFixedFormatType
        ppFixedFormatTypePDF = 2
    End Enum

    Public Enum PpFixedFormatIntent
        ppFixedFormatIntentPrint = 2
    End Enum

    Public Enum PpPrintHandoutOrder
        ppPrintHandoutVerticalFirst = 1
    End Enum

    Public Enum PpPrintOutputType
        ppPrintOutputSlides = 1
    End Enum

    Public Enum PpPrintRangeType
        ppPrintAll = 1
    End Enum

    ''' <summary>
    ''' A PowerPoint instance and its open presentations.
    ''' </summary>
    Public Class Application
        Private ReadOnly moPresentations As New Presentations()

        Public ReadOnly Property Presentations As Presentations
            Get
                Return moPresentations
            End Get
        End Property

        ''' <summary>
        ''' Always Nothing: the stand-in shows no window.
        ''' </summary>
        Public ReadOnly Property ActiveWindow As DocumentWindow
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Does nothing: the stand-in has no window to bring forward.
        ''' </summary>
        Public Sub Activate()
        End Sub

        ''' <summary>
        ''' Closes every presentation still open.
        ''' </summary>
        Public Sub Quit()
            moPresentations.CloseAll()
        End Sub
    End Class

    ''' <summary>
    ''' The open presentations of one PowerPoint instance.
    ''' </summary>
    Public Class Presentations
        Private ReadOnly mlOpen As New List(Of Presentation)

        ''' <summary>
        ''' Opens sFileName: the presentation remembers its path. A missing file throws, as in PowerPoint.
        ''' </summary>
        Public Function Open(ByVal FileName As String, ByVal [ReadOnly] As MsoTriState, ByVal Untitled As MsoTriState, ByVal WithWindow As MsoTriState) As Presentation
            If IO.File.Exists(FileName) = False Then
                Throw New IO.FileNotFoundException("PowerPoint stand-in: the file does not exist.", FileName)
            End If
            Dim oPres As New Presentation(Me, FileName)
            mlOpen.Add(oPres)
            Return oPres
        End Function

        Friend Sub Forget(ByVal oPres As Presentation)
            mlOpen.Remove(oPres)
        End Sub

        Friend Sub CloseAll()
            For Each oPres As Presentation In mlOpen.ToArray()
                oPres.Close()
            Next
        End Sub
    End Class

    ''' <summary>
    ''' An open presentation: its path, its window and its print options. It holds no slides.
    ''' </summary>
    Public Class Presentation
        Private ReadOnly moPresentations As Presentations
        Private msPath As String
        Private ReadOnly moPrintOptions As New PrintOptions()

        Friend Sub New(ByVal oPresentations As Presentations, ByVal sPath As String)
            moPresentations = oPresentations
            msPath = sPath
        End Sub

        Public ReadOnly Property PrintOptions As PrintOptions
            Get
                Return moPrintOptions
            End Get
        End Property

        ''' <summary>
        ''' Always throws: the stand-in converts nothing, so no PDF is written.
        ''' </summary>
        Public Sub ExportAsFixedFormat(ByVal Path As String, ByVal FixedFormatType As PpFixedFormatType, ByVal Intent As PpFixedFormatIntent,
                                       ByVal FrameSlides As MsoTriState, ByVal HandoutOrder As PpPrintHandoutOrder, ByVal OutputType As PpPrintOutputType,
                                       ByVal PrintHiddenSlides As MsoTriState, ByVal PrintRange As Object, ByVal RangeType As PpPrintRangeType,
                                       ByVal SlideShowName As String, ByVal IncludeDocProperties As Boolean, ByVal KeepIRMSettings As Boolean,
                                       ByVal DocStructureTags As Boolean, ByVal BitmapMissingFonts As Boolean, ByVal UseISO19005_1 As Boolean,
                                       ByVal ExternalExporter As Object)
            Throw New NotSupportedException("PowerPoint stand-in: '" & msPath & "' is not converted to '" & Path & "'.")
        End Sub

        ''' <summary>
        ''' Always throws: the stand-in has no printer, so no PDF is printed.
        ''' </summary>
        Public Sub PrintOut(ByVal From As Integer, ByVal [To] As Integer, ByVal PrintToFile As String, ByVal Copies As Integer, ByVal Collate As MsoTriState)
            Throw New NotSupportedException("PowerPoint stand-in: no printer, nothing printed to '" & moPrintOptions.ActivePrinter & "'.")
        End Sub

        ''' <summary>
        ''' Releases the presentation: it forgets its path and leaves its PowerPoint instance.
        ''' </summary>
        Public Sub Close()
            msPath = ""
            moPresentations.Forget(Me)
        End Sub
    End Class

    ''' <summary>
    ''' A presentation window. The stand-in never hands one out (ActiveWindow is Nothing).
    ''' </summary>
    Public Class DocumentWindow
        Private Sub New()
        End Sub

        Public Sub Close()
        End Sub
    End Class

    ''' <summary>
    ''' The printer and background flag, kept as set.
    ''' </summary>
    Public Class PrintOptions
        Public Property ActivePrinter As String = ""
        Public Property PrintInBackground As MsoTriState
    End Class

End Namespace

' Holds the shared declarations of the main document window: Win32 entry points for reading INI
' values and checking, showing and focusing windows, dispatcher timers whose Tick events run on
' the UI thread, and the Word automation objects and state fields that the class's other parts
' use.
#Region "Imports"
Imports winforms = System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Environment
Imports System.Windows.Threading
Imports KHWPFMatSearch.MatterSearchWindow
Imports KHWPFMatSearch.MatterListEntry
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports System.Windows

Imports System.Xml.Serialization
Imports System.Windows.Controls
#End Region


Partial Public Class DocMgrMain
    Inherits System.Windows.Window


#Region "Import built-in main window functions"
    ''' <summary>
    ''' ANSI entry point; lpReturnedString must already hold nSize characters because the API writes
    ''' into that buffer, and the return value is the count of characters copied, excluding the
    ''' terminator.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" ( _
    ByVal lpSectionName As String, _
   ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
   ByVal nSize As Int32, _
    ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Returns True when the window is minimized.
    ''' </summary>
    Private Declare Auto Function IsIconic Lib "user32" ( _
    ByVal hWnd As IntPtr) As Boolean
    Private Declare Auto Function SetForegroundWindow Lib "user32" ( _
    ByVal hwnd As IntPtr) As Long
    Private Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As IntPtr

#End Region

#Region "Declarations"
    Private mnLastHeaderLeftButtonDown As Long
    Private gbHeaderDoubleClicked As Boolean

    'Dispatch timers
    ''' <summary>
    ''' Only one listing timer is kept; each ListDocuments call stops and replaces it.
    ''' </summary>
    Private WithEvents mdtListDocuments As DispatcherTimer
    ''' <summary>
    ''' WithEvents lets Handles clauses bind to each timer's Tick, which fires on the dispatcher
    ''' thread.
    ''' </summary>
    Private WithEvents mdtProcessDocument As DispatcherTimer
    Private WithEvents mdtProcessSectionDoc As DispatcherTimer
    Private WithEvents mdtChangeBriefDocDate As DispatcherTimer

    Private moBriefDocumentDate As Controls.TextBlock

    Private msPDVerb As String 'Stores the current doc process verb in filing up

    Private mnTotalDocsFound As Integer

    'Browse
    Private msBriefPath As String

    'Brief Application
    Private moBriefApp As Word.Application
    Private moBriefTempDoc As Word.Document

#End Region
End Class

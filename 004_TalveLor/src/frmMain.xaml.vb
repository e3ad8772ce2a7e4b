#Region "Imports"
Imports TalveLor.DocumentManager.Enums
Imports TalveLor.DragDrop
Imports TalveLor.Conduit.Classes
Imports KHDTSearchS
Imports KHDTSearchS.KHSearch
Imports KHDTSearchS.KHDISearch
Imports KHDTSearchS.KHVPSearch
Imports KHDTSearchS.KHVPSearch.VPSearchPaging
Imports EvlavelConnect
Imports RENTARA.miles
Imports winforms = System.Windows.Forms
Imports MsgReaderKH
Imports System.Runtime.InteropServices
Imports System.Environment
Imports System.Windows.Threading
Imports KHWPFMatSearch.MatterSearchWindow
Imports KHWPFMatSearch.MatterListEntry
Imports Microsoft.Office.Interop
Imports Microsoft.Win32
Imports System.Windows.Forms
Imports wdwinforms = Microsoft.Office.Interop.Word
Imports System.Windows

Imports System.Xml.Serialization
Imports System.Windows.Controls
Imports System.Windows.Xps.Packaging
#End Region


<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class DocMgrMain
    Inherits System.Windows.Window


#Region "Import built-in main window functions"
    ''' <summary>
    ''' Uses the ANSI entry point. The caller must pass lpReturnedString already padded to at least
    ''' nSize characters (for example Space(255) with nSize 255), because the API writes into that
    ''' buffer and VB copies the text back out. The return value is the number of characters copied,
    ''' not counting the terminating null, so Left(buffer, result) gives the value. A value longer
    ''' than nSize - 1 is cut short and the result is nSize - 1. When the key is missing, lpDefault
    ''' is copied instead.
    ''' </summary>
    Private Declare Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" ( _
    ByVal lpSectionName As String, _
   ByVal lpKeyName As String, _
    ByVal lpDefault As String, _
    ByVal lpReturnedString As String, _
   ByVal nSize As Int32, _
    ByVal lpFileName As String) As Int32
    ''' <summary>
    ''' Returns True when the window is minimized. A minimized window usually needs ShowWindow to
    ''' restore it first, because bringing it to the front alone leaves it minimized.
    ''' </summary>
    Private Declare Auto Function IsIconic Lib "user32" ( _
    ByVal hWnd As IntPtr) As Boolean
    ''' <summary>
    ''' Windows grants the foreground only when the calling process meets its foreground rules, for
    ''' example when it is already in front or received the last input. Otherwise the window's
    ''' taskbar button may flash and the window stays behind.
    ''' </summary>
    Private Declare Auto Function SetForegroundWindow Lib "user32" ( _
    ByVal hwnd As IntPtr) As Long
    ''' <summary>
    ''' The return value reports whether the window was visible before the call, not whether the
    ''' call succeeded.
    ''' </summary>
    Private Declare Auto Function ShowWindow Lib "user32" (ByVal hWnd As IntPtr, ByVal nCmdShow As Int32) As IntPtr

#End Region

#Region "Declarations"
    Private mnLastHeaderLeftButtonUp As Long
    Private gbHeaderDoubleClicked As Boolean

    'handler for current matter


    'Case / Matter variables

    'Class / Type Filter


    'Dispatch timers
    Private WithEvents mdtListDocuments As DispatcherTimer
    ''' <summary>
    ''' DispatcherTimer ticks run on the window's UI thread, so tick handlers can touch controls
    ''' directly, but a long handler freezes the window until it returns. Because these fields are
    ''' WithEvents, any Handles clause follows the field: assigning a new timer rewires the handler,
    ''' and setting the field to Nothing detaches it.
    ''' </summary>
    Private WithEvents mdtProcessDocument As DispatcherTimer
    Private WithEvents mdtProcessSectionDoc As DispatcherTimer
    Private WithEvents mdtChangeBriefDocDate As DispatcherTimer

    Private moBriefDocumentDate As Controls.TextBlock

    Private msPDVerb As String 'Stores the current doc process verb in filing up

    ''' <summary>
    ''' Starts at 0 until a listing sets it.
    ''' </summary>
    Private mnTotalDocsFound As Integer

    ' SW RESTORE VARIABLE

    'Current ListView

    'Browse
    Private msBriefPath As String

    'Brief Application
    Private moBriefApp As wdwinforms.Application
    ''' <summary>
    ''' These hold COM references to an out-of-process Word instance and one of its documents. Word
    ''' keeps running after this window closes unless Quit is called on the application, so any path
    ''' that creates it, including one that throws, needs to close the document and quit Word.
    ''' Closing a document that has unsaved changes makes Word prompt unless a SaveChanges argument
    ''' is passed.
    ''' </summary>
    Private moBriefTempDoc As wdwinforms.Document

#End Region

#Region "Controls"
    ''' <summary>
    ''' The named elements below are assigned from the XAML while InitializeComponent runs, and they
    ''' are Nothing before that. Constructor code that touches them must come after that call.
    ''' Because they are WithEvents, Handles clauses bind when each field is assigned.
    ''' </summary>
    Friend WithEvents window As TalveLor.DocMgrMain
    Friend WithEvents gWindowHeader As System.Windows.Controls.Grid
    Friend WithEvents FormTopLeft As System.Windows.Controls.Image
    Friend WithEvents FormHeader As System.Windows.Controls.Image
    Friend WithEvents Image1 As System.Windows.Controls.Image
    Friend WithEvents Image2 As System.Windows.Controls.Image
    Friend WithEvents Image3 As System.Windows.Controls.Image
    Friend WithEvents Rectangle1 As System.Windows.Shapes.Rectangle
    Friend WithEvents lblHeader As System.Windows.Controls.Label
    Friend WithEvents lblSubHeader As System.Windows.Controls.Label
    Friend WithEvents MinButton As System.Windows.Controls.Button
    Friend WithEvents MinButtonImg As System.Windows.Controls.Image
    Friend WithEvents SizeButton As System.Windows.Controls.Button
    Friend WithEvents SizeButtonImg As System.Windows.Controls.Image
    Friend WithEvents xButton As System.Windows.Controls.Button
    Friend WithEvents XButtonImg As System.Windows.Controls.Image
    Friend WithEvents lblUserPrompt1 As System.Windows.Controls.Label
    Friend WithEvents lblUserPrompt2 As System.Windows.Controls.Label
    Friend WithEvents lblUserPrompt3 As System.Windows.Controls.Label
    Friend WithEvents splPreview As System.Windows.Controls.GridSplitter
    Friend WithEvents dpContent As System.Windows.Controls.DockPanel
    Friend WithEvents gDP As System.Windows.Controls.Grid
    Friend WithEvents gDocsSummary As System.Windows.Controls.Grid
    Friend WithEvents lblDocsFound As System.Windows.Controls.Label
    Friend WithEvents lblFiltered As System.Windows.Controls.Label
    Friend WithEvents lvDocs_MnuOpen As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_MnuPrint As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_MnuEmail As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_ClearFilters As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_Briefs As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_SelectClassesMenu As System.Windows.Controls.MenuItem
    Friend WithEvents lvDocs_SelectClassesSubMenu As System.Windows.Controls.MenuItem
    Friend WithEvents lvKHClasses As System.Windows.Controls.ListView
    Friend WithEvents lvDocs_TypeColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents cboTypes As System.Windows.Controls.ComboBox
    Friend WithEvents btnSortTypeUp As System.Windows.Controls.Button
    Friend WithEvents btnSortTypeDown As System.Windows.Controls.Button
    Friend WithEvents btnSortTypeUnsorted As System.Windows.Controls.Button
    Friend WithEvents btnTypes As System.Windows.Controls.Button
    Friend WithEvents imgTypes As System.Windows.Controls.Image
    Friend WithEvents btnTypesF As System.Windows.Controls.Button
    Friend WithEvents imgTypesF As System.Windows.Controls.Image
    Friend WithEvents lv_DocsDateColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortDateUp As System.Windows.Controls.Button
    Friend WithEvents btnSortDateDown As System.Windows.Controls.Button
    Friend WithEvents btnSortDateUnsorted As System.Windows.Controls.Button
    Friend WithEvents btnSortDocUp As System.Windows.Controls.Button
    Friend WithEvents btnSortDocDown As System.Windows.Controls.Button
    Friend WithEvents btnSortDocUnsorted As System.Windows.Controls.Button
    Friend WithEvents btnDocs As System.Windows.Controls.Button
    Friend WithEvents imgDocs As System.Windows.Controls.Image
    Friend WithEvents btnDocsF As System.Windows.Controls.Button
    Friend WithEvents imgDocsF As System.Windows.Controls.Image
    Friend WithEvents txtSearch As System.Windows.Controls.TextBox
    Friend WithEvents cboClasses As System.Windows.Controls.ComboBox
    Friend WithEvents btnSortClassUp As System.Windows.Controls.Button
    Friend WithEvents btnSortClassDown As System.Windows.Controls.Button
    Friend WithEvents btnSortClassUnsorted As System.Windows.Controls.Button
    Friend WithEvents btnClasses As System.Windows.Controls.Button
    Friend WithEvents imgClasses As System.Windows.Controls.Image
    Friend WithEvents btnClassesF As System.Windows.Controls.Button
    Friend WithEvents imgClassesF As System.Windows.Controls.Image
    Friend WithEvents lv_DocsSourceColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortSourceUp As System.Windows.Controls.Button
    Friend WithEvents btnSortSourceDown As System.Windows.Controls.Button
    Friend WithEvents btnSortSourceUnsorted As System.Windows.Controls.Button
    Friend WithEvents lv_DocsFromColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortFromUp As System.Windows.Controls.Button
    Friend WithEvents btnSortFromDown As System.Windows.Controls.Button
    Friend WithEvents btnSortFromUnsorted As System.Windows.Controls.Button
    Friend WithEvents lv_DocsToColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortToUp As System.Windows.Controls.Button
    Friend WithEvents btnSortToDown As System.Windows.Controls.Button
    Friend WithEvents btnSortToUnsorted As System.Windows.Controls.Button
    Friend WithEvents lv_DocsSubjectColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortSubjectUp As System.Windows.Controls.Button
    Friend WithEvents btnSortSubjectDown As System.Windows.Controls.Button
    Friend WithEvents btnSortSubjectUnsorted As System.Windows.Controls.Button
    Friend WithEvents lv_DocsProcessTypeColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortProcessTypeUp As System.Windows.Controls.Button
    Friend WithEvents btnSortProcessTypeDown As System.Windows.Controls.Button
    Friend WithEvents btnSortProcessTypeUnsorted As System.Windows.Controls.Button
    Friend WithEvents lv_DocsActionTypeColumn As System.Windows.Controls.GridViewColumnHeader
    Friend WithEvents btnSortActionTypeUp As System.Windows.Controls.Button
    Friend WithEvents btnSortActionTypeDown As System.Windows.Controls.Button
    Friend WithEvents btnSortActionTypeUnsorted As System.Windows.Controls.Button
    Friend WithEvents lvBriefs_MnuOpen As System.Windows.Controls.MenuItem
    Friend WithEvents lvBriefs_Briefs As System.Windows.Controls.MenuItem
    Friend WithEvents lvBriefs_DeleteBrief As System.Windows.Controls.MenuItem
    Friend WithEvents btngBriefsCancel As System.Windows.Controls.Button
    Friend WithEvents gBA01Welcome As System.Windows.Controls.Grid
    Friend WithEvents btngBA01Cancel As System.Windows.Controls.Button
    Friend WithEvents btngBA01Next As System.Windows.Controls.Button
    Friend WithEvents gBA02CopyBrief As System.Windows.Controls.Grid
    Friend WithEvents chkBACopyMostRecentBrief As System.Windows.Controls.CheckBox
    Friend WithEvents lvMostRecentBrief As System.Windows.Controls.ListView
    Friend WithEvents btngBA02Cancel As System.Windows.Controls.Button
    Friend WithEvents btngBA02Previous As System.Windows.Controls.Button
    Friend WithEvents btngBA02Next As System.Windows.Controls.Button
    Friend WithEvents gBA03BriefTemplate As System.Windows.Controls.Grid
    Friend WithEvents lvCaseBriefTemplates As System.Windows.Controls.ListView
    Friend WithEvents chkBADoNotUseBriefTemplate As System.Windows.Controls.CheckBox
    Friend WithEvents lvTemplateSections As System.Windows.Controls.ListView
    Friend WithEvents btngBA03Cancel As System.Windows.Controls.Button
    Friend WithEvents btngBA03Previous As System.Windows.Controls.Button
    Friend WithEvents btngBA03Next As System.Windows.Controls.Button
    Friend WithEvents gBA04Populate As System.Windows.Controls.Grid
    ''' <summary>
    ''' These three options are mutually exclusive only because they share a parent panel or a
    ''' GroupName in the XAML. Moving one into a different container without a shared GroupName lets
    ''' more than one be checked.
    ''' </summary>
    Friend WithEvents radBAPopulate_DoNotCopy As System.Windows.Controls.RadioButton
    Friend WithEvents btnBAPopulate_ExplainDoNotCopy As System.Windows.Controls.Button
    Friend WithEvents gBAPopulate_ExplainDoNotCopy As System.Windows.Controls.Grid
    Friend WithEvents radBAPopulate_CopyMatching As System.Windows.Controls.RadioButton
    Friend WithEvents btnBAPopulate_ExplainCopyMatching As System.Windows.Controls.Button
    Friend WithEvents gBAPopulate_ExplainCopyMatching As System.Windows.Controls.Grid
    Friend WithEvents radBAPopulate_CopyAll As System.Windows.Controls.RadioButton
    Friend WithEvents btnBAPopulate_ExplainCopyAll As System.Windows.Controls.Button
    Friend WithEvents gBAPopulate_ExplainCopyAll As System.Windows.Controls.Grid
    Friend WithEvents btngBA04Cancel As System.Windows.Controls.Button
    Friend WithEvents btngBA04Previous As System.Windows.Controls.Button
    Friend WithEvents btngBA04Next As System.Windows.Controls.Button
    Friend WithEvents gBA05BriefInfo As System.Windows.Controls.Grid
    Friend WithEvents BGenAddDocsProgress As System.Windows.Controls.TextBlock
    Friend WithEvents pbAddDocsSection As System.Windows.Controls.ProgressBar
    Friend WithEvents pbAddDocsDocuments As System.Windows.Controls.ProgressBar
    Friend WithEvents dpPreview As System.Windows.Controls.DockPanel
    Friend WithEvents dpRibbonBar As System.Windows.Controls.DockPanel
    Friend WithEvents txtCaseCode As System.Windows.Controls.TextBox
    Friend WithEvents btnCaseSelect As System.Windows.Controls.Button
    Friend WithEvents lblCaseDescription As System.Windows.Controls.TextBlock
    Friend WithEvents btnEditBriefs As System.Windows.Controls.Button
    Friend WithEvents btnSaveAsTemplate As System.Windows.Controls.Button
    Friend WithEvents btnMaintainTemplates As System.Windows.Controls.Button
    Friend WithEvents btnNewBrief As System.Windows.Controls.Button
    Friend WithEvents chkStayInSection As System.Windows.Controls.CheckBox
    Friend WithEvents ribbonFiller As System.Windows.Controls.Border
    Friend WithEvents txtMainSearch As System.Windows.Controls.TextBox
    Friend WithEvents btnMainSearch As System.Windows.Controls.Button
    Friend WithEvents btnMainCancel As System.Windows.Controls.Button
    Friend WithEvents btnBriefSort As System.Windows.Controls.Button
    Friend WithEvents imgBriefSort As System.Windows.Controls.Image
    Friend WithEvents btnBriefAddSection As System.Windows.Controls.Button
    Friend WithEvents imgBriefAddSection As System.Windows.Controls.Image
    Friend WithEvents btnBriefLock As System.Windows.Controls.Button
    Friend WithEvents btnBriefUnlock As System.Windows.Controls.Button
    Friend WithEvents btnBriefGenerate As System.Windows.Controls.Button
    Friend WithEvents imgBriefGenerate As System.Windows.Controls.Image
    Friend WithEvents btnBriefOpen As System.Windows.Controls.Button
    Friend WithEvents imgBriefOpen As System.Windows.Controls.Image
    Friend WithEvents btnBriefOpenDoc As System.Windows.Controls.MenuItem
    Friend WithEvents btnBriefOpenPDF As System.Windows.Controls.MenuItem
    Friend WithEvents btnBriefSettings As System.Windows.Controls.Button
    Friend WithEvents imgBriefSettings As System.Windows.Controls.Image
    Friend WithEvents btnBriefDelete As System.Windows.Controls.Button
    Friend WithEvents imgBriefDelete As System.Windows.Controls.Image
    Friend WithEvents btnBriefLock2 As System.Windows.Controls.Button
    Friend WithEvents imgBriefLock2 As System.Windows.Controls.Image
    Friend WithEvents btnBriefUnlock2 As System.Windows.Controls.Button
    Friend WithEvents imgBriefUnlock2 As System.Windows.Controls.Image
    Friend WithEvents btnBriefGenerate2 As System.Windows.Controls.Button
    Friend WithEvents imgBriefGenerate2 As System.Windows.Controls.Image
    Friend WithEvents imgBriefOpen2 As System.Windows.Controls.Image
    Friend WithEvents btnBriefOpenDoc2 As System.Windows.Controls.MenuItem
    Friend WithEvents btnBriefOpenPDF2 As System.Windows.Controls.MenuItem
    Friend WithEvents spSelCase As System.Windows.Controls.StackPanel
    Friend WithEvents lvMatters As System.Windows.Controls.ListView

    ''' <summary>
    ''' The generated InitializeComponent checks and sets this flag, so the XAML is loaded at most
    ''' once per instance.
    ''' </summary>
    Private _contentLoaded As Boolean
#End Region
End Class

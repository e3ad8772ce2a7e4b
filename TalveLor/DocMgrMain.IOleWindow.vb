' Declares the COM IOleWindow interface inside the window class so managed code can ask an OLE
' object for its window handle.
Imports System.Runtime.InteropServices

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    <ComImport(), Guid("00000114-0000-0000-C000-000000000046"), _
    InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
    Public Interface IOleWindow
        ''' <summary>
        ''' Members must stay in native vtable order, and by default a failing HRESULT here surfaces
        ''' as a .NET exception.
        ''' </summary>
        Sub GetWindow(<Out()> ByRef phwnd As IntPtr)
        Sub ContextSensitiveHelp(<[In](), MarshalAs(UnmanagedType.Bool)> ByVal fEnterMode As Boolean)
    End Interface
End Class

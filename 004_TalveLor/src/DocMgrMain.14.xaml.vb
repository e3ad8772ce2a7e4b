Imports System.Windows.Controls

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

End Class

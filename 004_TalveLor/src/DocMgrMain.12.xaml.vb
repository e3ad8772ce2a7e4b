Imports System.Data.SqlClient
Imports GalvoNix
Imports System.Windows.Threading
Imports Microsoft.Win32
Imports System.Windows.Automation
Imports System.Net.Mail
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports TalveLor.XamlGeneratedNamespace
Imports System.Windows.Markup

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

#Region " XAML Declarations "
#End Region

End Class

#Region "Imports"
Imports System
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports System.Windows
Imports System.Windows.Controls
Imports GalvoNix
Imports vb = Microsoft.VisualBasic
Imports System.Printing
Imports System.Windows.Markup
#End Region

Partial Public Class DocMgrMain
    Inherits System.Windows.Window


#Region "Declare variables for library, local lookup tables, classes, etc."

#End Region


End Class

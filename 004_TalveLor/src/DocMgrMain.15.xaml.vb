Imports System.Data.Odbc
Imports System.Windows.Controls
Imports GalvoNix

Partial Public Class DocMgrMain
    Inherits System.Windows.Window

    ''' <summary>
    ''' Handles enabling the send email menu item when any document row selected
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub DocumentSelection(ByVal sender As Object, ByVal e As SelectionChangedEventArgs) Handles lvDocs.SelectionChanged
        ' Any selection change raises SelectionChanged, including one made in code, such as
        ' clearing the selection. So the count is checked again each time rather than only when
        ' the user clicks a row.
        If Me.lvDocs.SelectedItems.Count > 0 Then
            Me.lvDocs_MnuEmail.IsEnabled = True
        Else
            ' This branch runs when the count falls to zero. Without it, the e-mail item would
            ' stay enabled after the last row is deselected and could act on an empty selection.
            Me.lvDocs_MnuEmail.IsEnabled = False
        End If
    End Sub

End Class

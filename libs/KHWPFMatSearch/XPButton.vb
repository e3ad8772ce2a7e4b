Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Namespace Global.KHWPFMaterialsSearch

    ''' <summary>
    ''' A Button for the XP-look styles of KHWPFMaterialsSearch.xaml: BackMain is its face brush and BorderXP
    ''' the width of its border. Without such a style it looks like any Button.
    ''' </summary>
    Public Class XPButton
        Inherits Button

        Public Shared ReadOnly BackMainProperty As DependencyProperty =
            DependencyProperty.Register("BackMain", GetType(Brush), GetType(XPButton), New PropertyMetadata(Brushes.WhiteSmoke))

        Public Shared ReadOnly BorderXPProperty As DependencyProperty =
            DependencyProperty.Register("BorderXP", GetType(Double), GetType(XPButton), New PropertyMetadata(1.0))

        Public Property BackMain As Brush
            Get
                Return CType(GetValue(BackMainProperty), Brush)
            End Get
            Set(value As Brush)
                SetValue(BackMainProperty, value)
            End Set
        End Property

        Public Property BorderXP As Double
            Get
                Return CDbl(GetValue(BorderXPProperty))
            End Get
            Set(value As Double)
                SetValue(BorderXPProperty, value)
            End Set
        End Property

    End Class

End Namespace

' Stand-in for the MahApps.Metro library (not served here): a plain Window and a busy indicator,
' reachable from both XAML namespaces that the program uses.
<Assembly: System.Windows.Markup.XmlnsDefinition("http://metro.mahapps.com/winfx/xaml/controls", "MahApps.Metro.Controls")>

Namespace Controls

    ''' <summary>
    ''' The windows of the program derive from this; it is an ordinary WPF Window.
    ''' </summary>
    Public Class MetroWindow
        Inherits Window
    End Class

    ''' <summary>
    ''' Shows an indeterminate progress bar while IsActive is True, and nothing otherwise.
    ''' </summary>
    Public Class ProgressRing
        Inherits System.Windows.Controls.ProgressBar

        Public Shared ReadOnly IsActiveProperty As DependencyProperty =
            DependencyProperty.Register("IsActive", GetType(Boolean), GetType(ProgressRing),
                                        New PropertyMetadata(False, AddressOf IsActiveChanged))

        Public Property IsActive As Boolean
            Get
                Return CBool(GetValue(IsActiveProperty))
            End Get
            Set(value As Boolean)
                SetValue(IsActiveProperty, value)
            End Set
        End Property

        Public Sub New()
            IsIndeterminate = True
            Visibility = Visibility.Collapsed
        End Sub

        Private Shared Sub IsActiveChanged(Ring As DependencyObject, e As DependencyPropertyChangedEventArgs)
            CType(Ring, ProgressRing).Visibility = If(CBool(e.NewValue), Visibility.Visible, Visibility.Collapsed)
        End Sub
    End Class

End Namespace

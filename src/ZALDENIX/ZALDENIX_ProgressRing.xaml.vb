Imports System.Windows.Controls
Imports System.Windows.Media.Effects
Imports System.Windows.Threading

Namespace ZALDENIX
''' <summary>
''' Interaction logic for ProgressRing.xaml
''' </summary>
Public Class ProgressRing
    Inherits UserControl
    ''' <summary>
    ''' Builds the elements declared in the XAML; nothing shows without it.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
End Namespace

Imports System.Windows.Input

''' <summary>Routed commands named in XAML (local:MyCommands.Close closes the window).</summary>
Public NotInheritable Class MyCommands
    Private Shared ReadOnly closeCommand As New RoutedUICommand("Close", "Close", GetType(MyCommands))

    Public Shared ReadOnly Property Close As RoutedUICommand
        Get
            Return closeCommand
        End Get
    End Property
End Class

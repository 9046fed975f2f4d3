' Code-behind for a dialog window that reports whether the user chose to start or just closed it.
Imports System.Windows

Public Class openDemoFile

    Private Sub close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub btn_open_start_Click(sender As Object, e As RoutedEventArgs)
        ' A ShowDialog caller gets True here, unlike closing through close_Click.
        Me.DialogResult = True
        Me.Close()
    End Sub
End Class

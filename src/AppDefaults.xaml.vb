' Contains the code-behind handlers for a checkbox and a button.
Imports System.Windows

Public Class AppDefaults
    Private Sub CheckBox_Checked(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)


    End Sub
End Class

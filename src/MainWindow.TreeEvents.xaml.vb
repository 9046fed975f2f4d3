Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class MainWindow
    Inherits Window

    ''' <summary>
    ''' Opens the portal in the user's browser.
    ''' </summary>
    Private Sub myBrowser_Click(sender As Object, e As RoutedEventArgs) Handles myBrowser.Click
        Process.Start(myClasses.weblink + "portal.example")
    End Sub

    ' Product nodes of activeDocs0: an expand or collapse stays with the node it happened on.
    Private Sub TreeviewExpand(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub

    Private Sub TreeviewCollapse(sender As Object, e As RoutedEventArgs)
        e.Handled = True
    End Sub

    Private Sub Item_selected(sender As Object, e As RoutedEventArgs)
        CType(sender, TreeViewItem).IsSelected = True
    End Sub

End Class

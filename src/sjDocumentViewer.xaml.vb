Imports System.IO
Imports System.IO.Packaging
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Xps.Packaging

Public Class sjDocumentViewer
    Public Property Mydata As Dictionary(Of String, Object)

    ''' <summary>
    ''' Decrypts the .sjsf file at path with the product key IMData, by the same steps as the video
    ''' (IMData is decrypted with the app key; its first 16 characters give the IV, the next 32 the
    ''' key; the file has the layout VirtualFileStream reads), and shows its XPS document in a new
    ''' tab. A missing or unreadable file shows a message and adds no tab.
    ''' </summary>
    Public Sub Open_xps_docs(path As String, IMData As String, tag As String)
        If Not File.Exists(path) Then
            MessageBox.Show("The document file was not found: " & path)
            Exit Sub
        End If
        Try
            Dim deImData = myClasses.get_decrypted(Convert.FromBase64String(IMData))
            Dim content As New VirtualFileStream(path, myClasses.CreateIV(deImData.Substring(0, 16)), myClasses.CreateKey(deImData.Substring(16, 32)))
            Dim stat As System.Runtime.InteropServices.ComTypes.STATSTG = Nothing
            content.Stat(stat, 1)
            Dim bytes As Byte() = New Byte(CInt(stat.cbSize) - 1) {}
            content.Read(bytes, bytes.Length, IntPtr.Zero)

            ' An XpsDocument over a package in memory needs the package registered in the
            ' PackageStore under a Uri of its own.
            Dim xpsPackage As Package = Package.Open(New MemoryStream(bytes), FileMode.Open, FileAccess.Read)
            Dim packName As String = "memorystream://" & Guid.NewGuid().ToString("N") & ".xps"
            Dim packUri As New Uri(packName)
            PackageStore.AddPackage(packUri, xpsPackage)
            Dim xpsDoc As New XpsDocument(xpsPackage, CompressionOption.NotCompressed, packName)

            Dim viewer As New DocumentViewer With {.Document = xpsDoc.GetFixedDocumentSequence()}
            Dim closeTab As New Button With {.Content = "x", .Margin = New Thickness(6, 0, 0, 0), .Padding = New Thickness(3, 0, 3, 0), .BorderThickness = New Thickness(0), .Background = Brushes.Transparent}
            Dim header As New StackPanel With {.Orientation = Orientation.Horizontal}
            header.Children.Add(New TextBlock With {.Text = System.IO.Path.GetFileNameWithoutExtension(path)})
            header.Children.Add(closeTab)
            Dim tab As New TabItem With {.Header = header, .Content = viewer, .Tag = tag, .ToolTip = path}
            ' Closing a tab frees a place under MainWindow's three-document limit.
            AddHandler closeTab.Click, Sub()
                                           myTabs.Items.Remove(tab)
                                           PackageStore.RemovePackage(packUri)
                                           xpsDoc.Close()
                                       End Sub
            myTabs.Items.Add(tab)
            myTabs.SelectedItem = tab
            Activate()
        Catch ex As Exception
            MessageBox.Show("The document could not be opened: " & ex.Message)
        End Try
    End Sub

    Private Sub titleBar_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs) Handles titleBar.MouseLeftButtonDown
        DragMove()
    End Sub

    Private Sub closeWindow_Click(sender As Object, e As RoutedEventArgs) Handles closeWindow.Click
        Close()
    End Sub

    ' MainWindow reuses this window while it has tabs and makes a new one when it has none, so a
    ' closed window must be left with none.
    Private Sub sjDocumentViewer_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        myTabs.Items.Clear()
    End Sub
End Class

' Runs the chrome of a document and media viewer window: on load it caches icon bitmaps, sets
' player defaults and starts dispatcher timers that drive a roaming watermark label with the
' user's details, an image slideshow and a page-number sync. Page navigation goes through newdoc,
' with goto_page_number showing the current page and gtp holding the last accepted page text that
' bad input reverts to. Print and copy commands are answered by CanExecute handlers that refuse
' them. Custom buttons close, minimise, maximise and restore the window, and dragging with the
' left button moves it. Helper functions build icon-and-text StackPanels for tree rows, and
' activation buttons open modal dialogs that receive the shared Mydata.
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.IO.Compression
Imports System.Web
Imports System.Management
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Effects
Imports System.Windows.Markup
Imports System.Windows.Media

Partial Public Class MainWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Every step sits in one Try, so a failure part way leaves the later timers, handlers and
    ''' slideshow unset and only shows the exception text in a message box.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            If myClasses.ScreenShotProtect(Me, False) Then

            End If

            timer = New System.Windows.Threading.DispatcherTimer
            timer.Interval = TimeSpan.FromMilliseconds(1500)
            timer.Start()

            timerpage = New System.Windows.Threading.DispatcherTimer
            timerpage.Interval = TimeSpan.FromMilliseconds(100)
            ' Seeds Rnd so the watermark positions picked in TickerTimerfx differ from run to run.
            Randomize()

            ' Relative URIs resolve against the application's base location, so the images folder
            ' must sit beside it; the bitmaps are built once here and shared by every tree row
            ' built later.
            ImagPlay = New BitmapImage(New System.Uri("./images/Play.png", UriKind.Relative))
            ImagFolderBlue = New BitmapImage(New System.Uri("./images/folderBlue.png", UriKind.Relative))
            ImagFolderOrange = New BitmapImage(New System.Uri("./images/folderOrange.png", UriKind.Relative))
            ImagFolderUnAvailable = New BitmapImage(New System.Uri("./images/folderNotAvailable.png", UriKind.Relative))

            ImagBook = New BitmapImage(New System.Uri("./images/book.png", UriKind.Relative))
            ImagBookShelf = New BitmapImage(New System.Uri("./images/BooksPack.png", UriKind.Relative))
            ImagClass = New BitmapImage(New System.Uri("./images/classIcon2.png", UriKind.Relative))
            ImagFileVideo = New BitmapImage(New System.Uri("./images/film.png", UriKind.Relative))
            ImagFiles = New BitmapImage(New System.Uri("./images/files-empty.png", UriKind.Relative))
            ImagFilesUnAvailable = New BitmapImage(New System.Uri("./images/fileNotFound.png", UriKind.Relative))
            ImagFileVideoNew = New BitmapImage(New System.Uri("./images/film-new.png", UriKind.Relative))
            ImagFilesNew = New BitmapImage(New System.Uri("./images/files-empty-new.png", UriKind.Relative))
            ImagFilesUnAvailableNew = New BitmapImage(New System.Uri("./images/fileNotFound-new.png", UriKind.Relative))
            ImagAuthor = New BitmapImage(New System.Uri("./images/AdminIcon.png", UriKind.Relative))
            ImagCloudDownload = New BitmapImage(New System.Uri("./images/cloudDownload.png", UriKind.Relative))
            ImagDownloaded = New BitmapImage(New System.Uri("./images/tickCircle.png", UriKind.Relative))
            ImagFree = New BitmapImage(New System.Uri("./images/free.png", UriKind.Relative))
            ImagPaid = New BitmapImage(New System.Uri("./images/premium.png", UriKind.Relative))

            pauseBtn.Visibility = Visibility.Hidden
            playBtn.Visibility = Visibility.Visible
            playSpeedSlider.Value = 1
            myPlayer.SpeedRatio = playSpeedSlider.Value
            ' The slider works on a 0 to 100 scale while the player's Volume takes 0 to 1, so the
            ' starting value 10 gives a volume of 0.1.
            volumeSlider.Value = 10
            myPlayer.Volume = volumeSlider.Value / 100

            timerSlider = Nothing
            timerSlider = New DispatcherTimer With {.Interval = TimeSpan.FromSeconds(1), .IsEnabled = True}
            AddHandler myPlayer.MediaOpened, AddressOf MyPlayer_MediaOpened

            timer = New System.Windows.Threading.DispatcherTimer
            timer.Interval = TimeSpan.FromMilliseconds(1500)
            AddHandler timer.Tick, AddressOf TickerTimerfx
            timer.Start()
            ' timerpage polls every 100 ms, keeping the page box close to the viewer's real page
            ' even when the page changes by scrolling rather than by the buttons.
            AddHandler timerpage.Tick, AddressOf TickerTimerPagefx
            timerpage.Start()

            sliderTimer = New System.Windows.Threading.DispatcherTimer
            sliderTimer.Interval = TimeSpan.FromMilliseconds(2000)
            AddHandler sliderTimer.Tick, AddressOf sliderTimerfx
            sliderTimer.Start()
            ' DispatcherTimer ticks run on this UI thread, so the slideshow's first tick cannot
            ' fire before Window_Loaded returns and fetchImages has run.
            fetchImages()

            AddHandler Me.SizeChanged, AddressOf sizeChange
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps a 16:9 shape: width 1280 gives height 720. Setting Height raises SizeChanged again,
    ''' but the width is unchanged, so the same height is set and the calls settle.
    ''' </summary>
    Private Sub sizeChange(ByVal sender As Object, ByVal e As SizeChangedEventArgs)
        Me.Height = Me.Width * 9 / 16
    End Sub

    ''' <summary>
    ''' Shows one child at a time by hiding all and revealing index slideCount, then wraps: with 3
    ''' children it shows 0, 1, 2, 0. Every child must be an Image for the loop cast, and at least
    ''' one child must exist or the index is out of range.
    ''' </summary>
    Private Sub sliderTimerfx(ByVal sender As Object, ByVal e As EventArgs)
        For Each img As Image In imageSlider.Children
            img.Visibility = Visibility.Hidden
        Next
        imageSlider.Children(slideCount).Visibility = Visibility.Visible
        slideCount += 1
        If Not (slideCount < imageSlider.Children.Count()) Then
            slideCount = 0
        End If
    End Sub

    Private Sub handleKeyPress(ByVal sender As Object, ByVal e As KeyEventArgs)
        If e.Key = Key.Up Then
        ElseIf e.Key = Key.Down Then
        End If
    End Sub

    '####################     TICKER EVENT FUNCTION BEGINS    ############################################

    ''' <summary>
    ''' Each call advances an eight-step cycle: hidden, name, hidden, mobile, hidden, e-mail,
    ''' hidden, ID. tickerStep starts at 0, so the first call takes the hidden step. The Else
    ''' branch covers step 7 and any stray value.
    ''' </summary>
    Private Sub TickerTimerfx(ByVal sender As Object, ByVal e As EventArgs)
        QRImage.Opacity = 0

        ticker.Visibility = Visibility.Visible

        If tickerStep = 0 Then
            tickerStep += 1
            ticker.Visibility = Visibility.Hidden
            ticker.Content = ""
        ElseIf tickerStep = 1 Then
            tickerNumber.Foreground = New SolidColorBrush(Colors.White)
            tickerNumber.Opacity = 0.2
            ticker.Content = Mydata("user_name")
            tickerStep += 1
        ElseIf tickerStep = 2 Then
            tickerStep += 1
            ticker.Visibility = Visibility.Hidden
            ticker.Content = ""
        ElseIf tickerStep = 3 Then
            tickerNumber.Foreground = New SolidColorBrush(Colors.WhiteSmoke)
            tickerNumber.Opacity = 0.15
            ticker.Content = Mydata("user_mobile")
            tickerStep += 1
        ElseIf tickerStep = 4 Then
            tickerStep += 1
            ticker.Visibility = Visibility.Hidden
            ticker.Content = ""
        ElseIf tickerStep = 5 Then
            tickerNumber.Foreground = New SolidColorBrush(Colors.White)
            tickerNumber.Opacity = 0.2
            ticker.Content = Mydata("user_email")
            tickerStep += 1
        ElseIf tickerStep = 6 Then
            tickerStep += 1
            ticker.Visibility = Visibility.Hidden
            ticker.Content = ""
        Else
            tickerNumber.Foreground = New SolidColorBrush(Colors.Black)
            tickerNumber.Opacity = 0.15
            ticker.Content = Mydata("userID")
            tickerStep = 0

            ' qrTickCount counts every call but is checked only at the ID step. Counting from the start
            ' it is 7, 15, then 23 at calls 8, 16 and 24, so the QR code first shows on call 24
            ' and, after the reset, every 24 calls. It stays visible for one call, because the
            ' next call sets its opacity back to 0.
            If qrTickCount >= 18 Then
                QRImage.Opacity = 1
                qrTickCount = 0
            End If
        End If

        qrTickCount += 1
        ' Rnd returns a value in [0,1), so left runs from 0 to widths. Since left never exceeds
        ' widths, the test always holds and the label moves 150 to the left: widths 1280 gives
        ' -150 to 1130. Until Window_SizeChanged sets widths it is 0.
        Dim left As Integer = Math.Ceiling(Rnd() * widths)
        If widths > left - 150 Then
            left = left - 150
        End If
        ' Same pattern as left: with heights 690 the value runs 0 to 690 and the test always
        ' holds, so the label's top lands between -30 and 660.
        Dim top As Integer = Math.Ceiling(Rnd() * heights)
        If heights > top - 30 Then
            top = top - 30
        End If
        ticker.Margin = New Thickness(left, top, 0, 0)
    End Sub
    '####################     TICKER EVENT FUNCTION ENDS    ############################################
    '####################     TICKER EVENT FUNCTION BEGINS    ############################################
    Private Sub TickerTimerPagefx(ByVal sender As Object, ByVal e As EventArgs)
        ' While the page box has focus the user is typing, so the poll leaves the box and gtp
        ' alone and the typed text is not overwritten.
        If newdoc IsNot Nothing Then
            If Not goto_page_number.IsFocused Then
                goto_page_number.Text = newdoc.MasterPageNumber
                gtp = goto_page_number.Text
            End If
        End If
    End Sub
    '####################     TICKER EVENT FUNCTION ENDS    ############################################

    Private Sub CommandBinding_CanExecutenewPrint(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Marking the event handled without setting CanExecute leaves it at its default of false,
        ' so the bound print command stays unavailable; the copy handler below works the same way.
        MessageBox.Show("Cannot Print the document")
        e.Handled = True
    End Sub

    Private Sub CommandBinding_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        MessageBox.Show("Copying the document is not allowed.")
        e.Handled = True
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        ' Setting the item replaces an earlier value, so every click succeeds.
        System.Windows.Application.Current.Properties("myname") = "test"
    End Sub

    Private Sub Button_Click_2(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub Testing(sender As Object, e As ContextMenuEventArgs)
        Try
            ' CursorLeft is a Double and is converted to its string form for the message box; any
            ' exception is swallowed.
            MessageBox.Show(e.CursorLeft)
        Catch ex As Exception

        End Try
    End Sub

    Private Sub ShowContextMenu1(sender As Object, e As RoutedEventArgs)
        ' The &= operator appends the offset's string form to the existing text rather than
        ' replacing it.
        pageNumber.Text &= newdoc.VerticalOffset
    End Sub

    Private Sub Prev_Page_Click(sender As Object, e As RoutedEventArgs) Handles Prev_Page.Click
        ' Setting the box text from code raises TextChanged, but the box is not focused after a
        ' button click, so that handler does nothing and no second navigation runs; gtp is then
        ' refreshed directly.
        If newdoc.Document IsNot Nothing Then
            newdoc.PreviousPage()
            goto_page_number.Text = newdoc.MasterPageNumber
            gtp = goto_page_number.Text
        End If
    End Sub

    Private Sub Next_Page_Click(sender As Object, e As RoutedEventArgs) Handles Next_Page.Click
        If newdoc.Document IsNot Nothing Then
            newdoc.NextPage()
            goto_page_number.Text = newdoc.MasterPageNumber
            gtp = goto_page_number.Text
        End If
    End Sub

    ''' <summary>
    ''' Only runs its checks while the box has focus and holds text, so code-driven updates and a
    ''' cleared box pass through; clearing lets the user type a new number.
    ''' </summary>
    Private Sub Goto_page_number_TextChanged(sender As Object, e As TextChangedEventArgs) Handles goto_page_number.TextChanged
        Dim this As TextBox = CType(sender, TextBox)
        If IsNumeric(this.Text) = False Then
            If this.IsFocused AndAlso this.Text.Length > 0 Then
                MessageBox.Show("Please enter correct pagenumber")
                ' Putting gtp back raises TextChanged again; that text is numeric, so the
                ' reentrant call accepts it and goes to that page.
                this.Text = gtp
            End If
        ElseIf this.IsFocused AndAlso this.Text.Length > 0 Then
            gtp = this.Text
            ' Clamps to the last page: with PageCount 40, typing 55 sets the box to 40 and goes to
            ' page 40. Setting the text re-enters the handler, which finds 40 not above 40 and
            ' navigates there too.
            If gtp > newdoc.PageCount Then
                gtp = newdoc.PageCount
                this.Text = gtp
                newdoc.GoToPage(gtp)
            Else
                newdoc.GoToPage(gtp)
            End If
        End If

    End Sub

    Private Sub Window_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Reads the application's main window rather than Me. The values bound the ticker's random
        ' position: width 1600 and height 900 give widths 1280 and heights 870.
        widths = Application.Current.MainWindow.Width * 12 / 15
        heights = Application.Current.MainWindow.Height - 30
    End Sub

    Private Sub Close_file_Click(sender As Object, e As RoutedEventArgs) Handles Close_file.Click
        Close()
    End Sub

    Private Sub min_file_Click(sender As Object, e As RoutedEventArgs) Handles min_file.Click
        Me.WindowState = WindowState.Minimized
    End Sub

    ''' <summary>
    ''' The restore and maximise buttons swap visibility, so only the one matching the next possible
    ''' state is shown.
    ''' </summary>
    Private Sub restore_file_Click(sender As Object, e As RoutedEventArgs) Handles restore_file.Click
        Me.WindowState = WindowState.Normal
        restore_file.Visibility = Visibility.Hidden
        max_file.Visibility = Visibility.Visible
    End Sub

    Private Sub max_file_Click(sender As Object, e As RoutedEventArgs) Handles max_file.Click
        Me.WindowState = WindowState.Maximized
        restore_file.Visibility = Visibility.Visible
        max_file.Visibility = Visibility.Hidden
    End Sub

    Private Sub Enc_page_Click(sender As Object, e As RoutedEventArgs) Handles enc_page.Click
    End Sub
    Private Sub Window_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' DragMove needs the left button held down, which holds here because it runs from the
        ' left-button-down event.
        Me.DragMove()
    End Sub

    Private Sub open_activated_Click(sender As Object, e As RoutedEventArgs) Handles open_activated.Click
        ' The dialog gets the shared Mydata before ShowDialog, because ShowDialog blocks until the
        ' dialog closes.
        Dim activatedProducts As New ActiveProducts
        activatedProducts.Mydata = Mydata
        activatedProducts.ShowDialog()
    End Sub

    Private Sub Menu_Click(sender As Object, e As RoutedEventArgs) Handles showMenu.Click
        Dim this As CheckBox = sender
        ' IsChecked is a nullable Boolean, so an indeterminate state falls to the Else branch and
        ' hides the menu.
        If this.IsChecked Then
            myMenu.Visibility = Visibility.Visible
        Else
            myMenu.Visibility = Visibility.Hidden
        End If
    End Sub

    ''' <summary>
    ''' Builds a vertical panel whose first row holds a 16x16 icon, the text and an optional button,
    ''' with gray wrapping lines below it for the path and description when they are given. An
    ''' element can have only one parent, so adding a button that already sits in another panel
    ''' throws; the catch then returns the panel built so far.
    ''' </summary>
    Private Function TreeItemHeader(ByVal imgSource As BitmapImage, ByVal tbText As String, Optional ByVal buttonData As Button = Nothing, Optional ByVal folderPath As String = Nothing, Optional ByVal description As String = Nothing, Optional ByVal logo As String = Nothing) As StackPanel
        Dim stkp2 As New StackPanel With {.Orientation = Orientation.Vertical, .Margin = New Thickness(3), .HorizontalAlignment = Windows.HorizontalAlignment.Stretch}
        Try
            Dim stkp As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(2)}
            Dim MyImage As Image = New Image
            MyImage.Source = imgSource
            MyImage.Height = 16
            MyImage.Width = 16
            MyImage.Margin = New Thickness(2, 0, 5, 0)

            Dim tb As New TextBlock With {.Padding = New Thickness(2), .FontSize = 14}
            tb.Text = tbText

            stkp.Children.Add(MyImage)
            stkp.Children.Add(tb)
            If buttonData IsNot Nothing Then
                stkp.Children.Add(buttonData)
            End If
            stkp2.Children.Add(stkp)
            If folderPath IsNot Nothing Then
                Dim tb2 As New TextBlock With {.Padding = New Thickness(2), .FontSize = 10, .Foreground = New SolidColorBrush(Colors.Gray), .TextWrapping = TextWrapping.Wrap}
                tb2.Text = folderPath
                stkp2.Children.Add(tb2)
            End If
            If description IsNot Nothing Then
                Dim tb2 As New TextBlock With {.Padding = New Thickness(2), .FontSize = 10, .Foreground = New SolidColorBrush(Colors.Gray), .TextWrapping = TextWrapping.Wrap}
                tb2.Text = description
                stkp2.Children.Add(tb2)
            End If
        Catch ex As Exception

        End Try
        Return stkp2
    End Function

    ''' <summary>
    ''' Builds a single horizontal row: an icon 16 wide whose height follows the bitmap's aspect,
    ''' the text, an optional button, then an optional 60x18 status badge. Any exception is
    ''' swallowed and the partly built row is returned.
    ''' </summary>
    Private Function TreeItem(ByVal imgSource As BitmapImage, ByVal tbText As String, Optional ByVal buttonData As Button = Nothing, Optional ByVal statusImage As BitmapImage = Nothing) As StackPanel
        Dim stkp As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(3)}
        Try
            Dim MyImage As Image = New Image
            MyImage.Source = imgSource
            MyImage.Width = 16
            MyImage.Margin = New Thickness(1, 0, 1, 0)

            Dim tb As New TextBlock With {.Padding = New Thickness(3, 1, 2, 1), .FontSize = 14}
            tb.Text = tbText

            stkp.Children.Add(MyImage)
            stkp.Children.Add(tb)
            If buttonData IsNot Nothing Then
                stkp.Children.Add(buttonData)
            End If
            If statusImage IsNot Nothing Then
                ' A fresh Image is needed because the first one is already a child of the row, and
                ' one element cannot be added twice.
                MyImage = New Image
                MyImage.Source = statusImage
                MyImage.Height = 18
                MyImage.Width = 60
                MyImage.VerticalAlignment = Windows.VerticalAlignment.Center
                MyImage.Margin = New Thickness(5, 0, 2, 0)
                stkp.Children.Add(MyImage)
            End If
        Catch ex As Exception

        End Try
        Return stkp
    End Function

    ''' <summary>
    ''' Same layout as TreeItem, except that the row holds only the icon, the optional button and
    ''' the optional status badge, with no text.
    ''' </summary>
    Private Function TreeItemActive(ByVal imgSource As BitmapImage, ByVal tbText As String, Optional ByVal buttonData As Button = Nothing, Optional ByVal statusImage As BitmapImage = Nothing) As StackPanel
        Dim stkp As New StackPanel With {.Orientation = Orientation.Horizontal, .Margin = New Thickness(3)}
        Try
            Dim MyImage As Image = New Image
            MyImage.Source = imgSource
            MyImage.Width = 16
            MyImage.Margin = New Thickness(1, 0, 1, 0)

            Dim tb As New TextBlock With {.Padding = New Thickness(3, 1, 2, 1), .FontSize = 14}
            tb.Text = tbText

            stkp.Children.Add(MyImage)

            If buttonData IsNot Nothing Then
                stkp.Children.Add(buttonData)
            End If
            If statusImage IsNot Nothing Then
                MyImage = New Image
                MyImage.Source = statusImage
                MyImage.Height = 18
                MyImage.Width = 60
                MyImage.VerticalAlignment = Windows.VerticalAlignment.Center
                MyImage.Margin = New Thickness(5, 0, 2, 0)
                stkp.Children.Add(MyImage)
            End If
        Catch ex As Exception

        End Try
        Return stkp
    End Function


    ''' <summary>
    ''' fxActivatePaid and fxActivateBackup both handle activateNewProducts.Click, so one click
    ''' opens both modal dialogs in turn; each ShowDialog blocks, so the second appears only after
    ''' the first is closed.
    ''' </summary>
    Private Sub fxActivatePaid(sender As Object, e As RoutedEventArgs) Handles activateNewProducts.Click
        Dim acPaidproduct As New activatePaidProduct
        acPaidproduct.Mydata = Mydata
        acPaidproduct.ShowDialog()
    End Sub


    Private Sub fxActivateBackup(sender As Object, e As RoutedEventArgs) Handles activateNewProducts.Click
        Dim acBackupproduct As New ActivateBackupProduct
        acBackupproduct.Mydata = Mydata
        acBackupproduct.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the same backup activation dialog as fxActivateBackup, with Mydata passed in, but has
    ''' no Handles clause of its own.
    ''' </summary>
    Private Sub ProceedtoActivateBackup(sender As Object, e As RoutedEventArgs)
        Dim acBackupproduct As New ActivateBackupProduct
        acBackupproduct.Mydata = Mydata
        acBackupproduct.ShowDialog()
    End Sub

    ''' <summary>
    ''' Opens the free activation dialog, passing Mydata in before ShowDialog blocks.
    ''' </summary>
    Private Sub ProceedtoFreeActivation(sender As Object, e As RoutedEventArgs) Handles activateFreeProducts.Click
        Dim act_product As New activateFreeProduct
        act_product.Mydata = Mydata
        act_product.ShowDialog()
    End Sub
End Class

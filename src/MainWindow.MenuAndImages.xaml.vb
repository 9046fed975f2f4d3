' Fades the top menu in and out as the mouse enters and leaves it, and fills the image slider with
' pictures from a remote call. The fade handlers share menuTop's opacity and visibility.
' menuTop_MouseLeave2 detaches both fade handlers and itself, clears the running animation and
' keeps the menu fully opaque. fetchImages awaits the server reply, turns each URL in its data
' list into an Image, then shows the slider.
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Animation
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow

    '' mouse over on Menu animation
    Private Sub menuTop_MouseEnter(sender As Object, e As MouseEventArgs)
        Me.Height = SystemParameters.PrimaryScreenHeight
        ' On a primary screen 768 pixels tall or less the menu is unchecked, faded to 0.1,
        ' collapsed and made to ignore the mouse, so it never fades in there.
        If (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height <= 768) Then
            showMenu.IsChecked = False
            menuTop.Opacity = 0.1
            menuTop.Visibility = Visibility.Collapsed
            menuTop.IsHitTestVisible = False
        Else

            If (showMenu.IsChecked = True) Then

                ' Only a collapsed menu is faded in, so a second enter while it is visible does
                ' not restart the animation.
                If (menuTop.Visibility = Visibility.Collapsed) Then
                    menuTop.Visibility = Visibility.Visible
                    Dim da As DoubleAnimation = sql.QuadAnimation(0.1, 0.05, 500)
                    AddHandler da.Completed,
             Sub(oo, ea)
                 menuTop.Opacity = 1
             End Sub
                    menuTop.BeginAnimation(OpacityProperty, da)
                End If
            End If
        End If

    End Sub

    Private Sub MenuTop_mouseleave(sender As Object, e As MouseEventArgs)
        Dim da As DoubleAnimation = sql.QuadAnimation(0.05, 1, 500)
        AddHandler da.Completed,
         Sub(oo, ea)
             menuTop.Opacity = 0.1
         End Sub
        menuTop.BeginAnimation(OpacityProperty, da)
    End Sub

    ''' <summary>
    ''' Back in the window: the full-screen fade handlers go and the menu stays fully visible.
    ''' </summary>
    Private Sub menuTop_MouseLeave2(sender As Object, e As MouseEventArgs)
        RemoveHandler menuTop.MouseEnter, AddressOf menuTop_MouseEnter
        RemoveHandler menuTop.MouseLeave, AddressOf MenuTop_mouseleave
        RemoveHandler menuTop.MouseLeave, AddressOf menuTop_MouseLeave2
        ' Passing Nothing removes the held animation value, so the local opacity of 1 set next
        ' shows.
        menuTop.BeginAnimation(OpacityProperty, Nothing)
        menuTop.Opacity = 1
    End Sub

    Private Async Sub fetchImages()
        Dim pdata As Dictionary(Of String, String)
        pdata = New Dictionary(Of String, String)
        pdata.Add("zaldenix_regID", Trim(CStr(Mydata("userID"))))
        pdata.Add("zaldenix_passPin", Trim(CStr(Mydata("userPin"))))
        Dim result As String
        result = Await myClasses.Zaldenix_docs_getImages(pdata, Nothing)
        Dim responseData As Dictionary(Of String, Object)
        responseData = myClasses.jsonToDictionary(result)
        ' Any other code adds no images, yet the slider is still made visible below.
        If (responseData("code").ToString = "200") Then
            Dim data As Object = responseData("data")
            For Each strItem As Object In data
                ' Each item must be an absolute URL string, because a relative one makes the Uri
                ' constructor throw.
                Dim img As BitmapImage = New BitmapImage(New Uri(CStr(strItem), UriKind.Absolute))
                img.CacheOption = BitmapCacheOption.OnLoad
                Dim sImage As New Image()
                sImage.Margin = New Thickness(2.0)
                sImage.Source = img
                imageSlider.Children.Add(sImage)
            Next
        End If
        imageSlider.Visibility = Visibility.Visible
    End Sub


End Class

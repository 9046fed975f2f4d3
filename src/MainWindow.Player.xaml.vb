' Plays a paid, encrypted lecture video and meters how long it is watched. OpenPaidVideo checks a
' metadata trailer at the end of the file against the expected item ID. It derives an IV and key
' from the decrypted IMData and exposes the file to the MediaElement as a BoxedAppSDK virtual file
' backed by a VirtualFileStream. A one-second timerSlider carries the lecture's parameters in its
' Tag, adds watched seconds to shared counters, writes them to productFiles and stops playback
' once the view-type limit is reached. The remaining handlers drive pause, stop, volume, speed,
' seeking and full-screen, and shut the timers down on close.
Imports System.IO
Imports System.Runtime.InteropServices.ComTypes
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' The file must be at least ChunkSize bytes long, because the trailer is read from the end.
    ''' Any exception, including a failed seek, decrypt or tree cast, lands in the outer Catch,
    ''' which shows nothing to the user.
    ''' </summary>
    Private Sub OpenPaidVideo(fileName As String, IMData As String, file_ID As String, videoDuration As String, rowdata As DataRow, treeItem As TreeViewItem)
        Try
            Dim IV As Byte() = Nothing, Key As Byte() = Nothing
            showFileName.Text = "Loaded : " & shortName(Path.GetFileNameWithoutExtension(fileName).ToString, 80)
            showFileName.Visibility = Windows.Visibility.Visible
            Using SourceStream As New FileStream(fileName, FileMode.Open, FileAccess.Read)
                Dim chunk() As Byte = New Byte(myClasses.ChunkSize - 1) {}
                ' Reads the last ChunkSize bytes as ASCII and splits them on ';' and ':' into
                ' named fields, so the trailer must carry the item ID and product fields under
                ' those names.
                SourceStream.Seek(-myClasses.ChunkSize, SeekOrigin.End)
                SourceStream.Read(chunk, 0, myClasses.ChunkSize)
                Dim strTempByte As String = System.Text.Encoding.ASCII.GetString(chunk)
                Dim mystuff = myClasses.Split_me2(strTempByte, ";"c, ":"c)
                ' On a mismatch the method returns at once, and the Using block still closes the
                ' stream.
                If Not mystuff("zaldenix_item_ID") = file_ID Then
                    MessageBox.Show("The file is eirther corrupt or not the correct file." + "#" + mystuff("zaldenix_item_ID"))
                    Exit Sub
                End If
                doc_ID = mystuff("zaldenix_product")
                ' IMData is Base64, and its decrypted text must be at least 48 characters:
                ' characters 0–15 build the IV and 16–47 build the key.
                Dim deImData = myClasses.get_decrypted(Convert.FromBase64String(IMData))
                IV = myClasses.CreateIV(deImData.Substring(0, 16))
                Key = myClasses.CreateKey(deImData.Substring(16, 32))
            End Using
            If fileName <> Nothing And File.Exists(fileName) Then
                ' The virtual name is the source name plus a fixed suffix, so "lecture01.enc"
                ' becomes "lecture01_SFFSSJ.avi". The relative Uri below opens exactly this name.
                Dim EncFileName = Path.GetFileNameWithoutExtension(fileName) + "_SFFSSJ.avi"
                loading.Text = "Processing... please wait"
                Dim fileSize As Long = FileLen(fileName)
                Me.Title = System.IO.Path.GetFileNameWithoutExtension(fileName).Trim
                BoxedAppSDK.NativeMethods.BoxedAppSDK_SetContext("YOUR_BOXEDAPP_LICENSE_KEY")
                BoxedAppSDK.NativeMethods.BoxedAppSDK_Init()
                ' Creates the virtual file with the New disposition and backs it with a
                ' VirtualFileStream that receives the source path, IV and key. The SafeFileHandle
                ' owns the returned handle.
                Dim fileHandle = New Microsoft.Win32.SafeHandles.SafeFileHandle(BoxedAppSDK.NativeMethods.BoxedAppSDK_CreateVirtualFileBasedOnIStream(EncFileName, BoxedAppSDK.NativeMethods.EFileAccess.GenericWrite, BoxedAppSDK.NativeMethods.EFileShare.Read, IntPtr.Zero, BoxedAppSDK.NativeMethods.ECreationDisposition.[New], BoxedAppSDK.NativeMethods.EFileAttributes.Normal, IntPtr.Zero, New VirtualFileStream(fileName, IV, Key)), True)
                fileHandle = Nothing
                loading.Text = "Almost ready.. please wait"
                myPlayer.Source = New Uri(EncFileName, UriKind.Relative)
                pauseBtn.Visibility = Visibility.Visible
                playBtn.Visibility = Visibility.Collapsed
                ' Speed is reset to 1× and volume to 10, which maps to a MediaElement volume of
                ' 0.1 because the volume handlers divide by 100.
                playSpeedSlider.Value = 1
                myPlayer.SpeedRatio = playSpeedSlider.Value
                volumeSlider.Value = 10
                myPlayer.Volume = volumeSlider.Value / 100
                pauseBtn.Visibility = Visibility.Collapsed
                playBtn.IsEnabled = True
                playBtn.Visibility = Visibility.Visible
                loading.Text = "Rendering..."
                timerSlider = Nothing
                ' Each open gets a fresh one-second timer. Every tick adds the current speed as
                ' watched seconds, so tick length and speed together define the metering unit.
                timerSlider = New System.Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromMilliseconds(1000)}
                AddHandler myPlayer.MediaOpened, AddressOf Me.MyPlayer_MediaOpened
                ' Allows 20% over the stated duration for the AV and PLV view types; "600" gives
                ' 720 seconds.
                videoTime = Int(videoDuration) * 1.2
                viewTime = 0
                ' These parameters travel in the timers' Tag and are read back by TimerSliderTick
                ' through sender.Tag.
                Dim genParams As New Dictionary(Of String, Object)
                genParams("filid") = file_ID
                genParams("fildata") = rowdata
                genParams("sender") = treeItem
                ' The tree must be at least two levels deep: the grandparent's Tag holds the view
                ' type and view count, and the parent's Tag holds the product's total time.
                ' Otherwise the cast or the Tag lookup fails.
                genParams("vt") = CType((CType((treeItem.Parent), TreeViewItem).Parent), TreeViewItem).Tag("bp_vtype")
                genParams("v") = CType((CType((treeItem.Parent), TreeViewItem).Parent), TreeViewItem).Tag("bp_views")
                totalViewTimeProduct = CType((treeItem.Parent), TreeViewItem).Tag("ap_Total_Time")
                ' For PLT the count resumes from the stored pf_watched_time, so the limit spans
                ' sessions rather than a single open.
                If genParams("vt").Equals("PLT") Then
                    viewTime = treeItem.Tag("filedata")("pf_watched_time")
                End If
                timerSlider.Tag = genParams
                Try
                    RemoveHandler timerSlider.Tick, AddressOf TimerSliderTick
                Catch ex As Exception

                End Try

                AddHandler timerSlider.Tick, AddressOf TimerSliderTick

                ' deductTicker is Shared and starts as a timer with no handler, so on the first
                ' open RemoveHandler has nothing to remove.
                Try
                    RemoveHandler deductTicker.Tick, AddressOf deductView
                Catch ex As Exception

                End Try

                timerSlider.Start()
                loading.Visibility = Visibility.Hidden
                myPlayer.Play()

                showFileName.Visibility = Visibility.Collapsed
                ' Leaves the pause button visible; TimerSliderTick counts time only in this state,
                ' so the button's visibility doubles as the "playing" flag.
                pauseBtn.Visibility = Visibility.Visible
                playBtn.Visibility = Visibility.Collapsed

                ' eventHandled = 1 lets deductView act once. Attaching the handler after Start
                ' still catches the first tick, because ticks are raised on this dispatcher only
                ' after this method returns.
                deductTicker = New System.Windows.Threading.DispatcherTimer() With {.Interval = TimeSpan.FromSeconds(15), .Tag = genParams}
                eventHandled = 1

                deductTicker.Start()
                AddHandler deductTicker.Tick, AddressOf deductView
            End If
        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub()

                                 End Sub)

        End Try

    End Sub
    ''' <summary>
    ''' Does its work only on the first tick after an open, calling ScreenShotProtect for this
    ''' window. It then detaches itself from the timer that raised it, so later 15-second ticks do
    ''' nothing. eventHandled is clamped at 0 so repeated calls cannot drive it negative.
    ''' </summary>
    Private Sub deductView(sender As Object, e As EventArgs)
        ' Casting the sender lets the handler detach from exactly the timer that fired it, even if
        ' deductTicker has since been replaced.
        Dim dispTime As System.Windows.Threading.DispatcherTimer = sender
        Dim possErr = " no error"
        Dim presentTags As List(Of Object) = commentBtn.Tag
        Try
            If eventHandled = 1 Then
                If myClasses.ScreenShotProtect(Me, True) = True Then
                End If
                Dispatcher.InvokeAsync(Sub()
                                       End Sub)
            End If
            RemoveHandler dispTime.Tick, AddressOf deductView
            eventHandled -= 1
            If eventHandled < 0 Then
                eventHandled = 0
            End If

        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub()

                                 End Sub)

        End Try
    End Sub
    ''' <summary>
    ''' The position display is queued to the dispatcher. The counting below happens only while a
    ''' source is loaded and the pause button is visible.
    ''' </summary>
    Private Sub TimerSliderTick(sender As Object, e As EventArgs)
        Me.Dispatcher.InvokeAsync(Sub()
                                      videoSlider.Value = myPlayer.Position.TotalSeconds
                                      currentTime.Content = TimeSpan.FromSeconds(myPlayer.Position.TotalSeconds).ToString("hh\:mm\:ss")
                                  End Sub)
        If Not myPlayer.Source Is Nothing Then
            If pauseBtn.Visibility = Visibility.Visible Then
                ' Each tick adds the speed ratio, so counts are in content seconds: at 1.5× three
                ' ticks add 4.5 seconds. updateRountineTime holds the seconds not yet written to
                ' the database.
                viewTime += playSpeedSlider.Value
                totalConsumenTimeAT += playSpeedSlider.Value
                totalViewTimeLecture += playSpeedSlider.Value
                currentPlayTime += playSpeedSlider.Value
                updateRountineTime += playSpeedSlider.Value
                lectureCurrentTimeText.Text = TimeSpan.FromSeconds(updateRountineTime).ToString
                lectureTimeTotalText.Text = TimeSpan.FromSeconds(totalViewTimeLecture).ToString
                Dim timeLeft As TimeSpan = TimeSpan.FromSeconds(totalViewTimeProduct - totalConsumenTimeAT)
                ' Hours include whole days, so 1 day 2 h 3 m 4 s displays as "26:03:04".
                lectureTimeAT.Text = (timeLeft.Days * 24 + timeLeft.Hours).ToString + timeLeft.ToString("\:mm\:ss")
                Dim presentTags As List(Of Object) = commentBtn.Tag
                Dim treeData As DataRow = sender.Tag("fildata")
                Dim filId As String = sender.Tag("filid")
                Dim treeItem As TreeViewItem = sender.Tag("sender")
                Dim VTtype As String = sender.Tag("vt")
                Dim View As Double = sender.Tag("v")
                Dim duration = treeItem.Tag("filedata")("pf_duration")
                Dim MyConn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                ' AndAlso binds tighter than Or, so there are three tests. AT compares the
                ' product-wide total to Int(product time × views), e.g. 3600 × 2 = 7200. PLT
                ' compares viewTime to Int(pf_duration × views). AV and PLV compare viewTime to
                ' videoTime. Or does not short-circuit, so every group is evaluated.
                If VTtype.Equals("AT") AndAlso totalConsumenTimeAT >= Int(totalViewTimeProduct * View) Or VTtype.Equals("PLT") AndAlso viewTime >= Int(duration * View) Or (VTtype.Equals("AV") Or VTtype.Equals("PLV")) AndAlso viewTime >= videoTime Then
                    ' The final write adds the pending seconds plus 2. Single quotes in each value
                    ' are doubled before being placed in the SQL text.
                    Dim updateStateQry = "UPDATE productFiles Set pf_watched_time = pf_watched_time + " + (updateRountineTime + 2).ToString + "  WHERE pf_uID ='" + Convert.ToString(Mydata("userID")).Replace("'", "''") + "' AND pf_Act_ID ='" + Convert.ToString(treeData("ap_Act_ID")).Replace("'", "''") + "' AND pf_bID = '" + Convert.ToString(treeData("ap_bundleID")).Replace("'", "''") + "' AND pf_pID = '" + treeData("ap_pID").ToString.Replace("'", "''") + "' AND pf_fID = '" + filId.ToString.Replace("'", "''") + "';"
                    Dim changeState = sql.updateQuery(MyConn, updateStateQry, True)
                    updateRountineTime = 0
                    ' Clears the source and detaches this handler, so no further time is counted
                    ' until the video is opened again.
                    myPlayer.Stop()
                    playBtn.Visibility = Visibility.Visible
                    pauseBtn.Visibility = Visibility.Collapsed
                    myPlayer.Source = Nothing
                    RemoveHandler timerSlider.Tick, AddressOf TimerSliderTick
                    videoBookMark.Items.Clear()
                    docPlayItems.Visibility = Visibility.Visible
                    menuTop.Visibility = Visibility.Visible
                    If VTtype.Equals("AT") Then
                        MessageBox.Show("You have consumed the offline time alloted to you. Internet must be connected whenever you open the lecture.")
                    ElseIf VTtype.Equals("AV") Then
                        MessageBox.Show("You have consumed maximum time alloted for one view. Please open the lecture again to contiue watching.")
                    ElseIf VTtype.Equals("PLT") Then
                        MessageBox.Show("You have consumed all the time alloted for this lecture.")
                    ElseIf VTtype.Equals("PLV") Then
                        MessageBox.Show("You have consumed maximum time alloted for one view. Please open the lecture again to contiue watching.")
                    End If

                Else

                    ' Otherwise the pending time is written each time it reaches 3 seconds: every
                    ' third tick at 1×, or every second tick at 2× (2, then 4).
                    If updateRountineTime >= 3 Then
                        Dim updateStateQry = "UPDATE productFiles Set pf_watched_time = pf_watched_time + " + updateRountineTime.ToString + "  WHERE pf_uID ='" + Convert.ToString(Mydata("userID")).Replace("'", "''") + "' AND pf_Act_ID ='" + Convert.ToString(treeData("ap_Act_ID")).Replace("'", "''") + "' AND pf_bID = '" + Convert.ToString(treeData("ap_bundleID")).Replace("'", "''") + "' AND pf_pID = '" + treeData("ap_pID").ToString.Replace("'", "''") + "' AND pf_fID = '" + filId.ToString.Replace("'", "''") + "';"
                        Dim changeState = sql.updateQuery(MyConn, updateStateQry, True)
                        updateRountineTime = 0
                    End If

                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Showing the play button also stops time counting in TimerSliderTick.
    ''' </summary>
    Private Sub PauseBtn_Click(sender As Object, e As RoutedEventArgs) Handles pauseBtn.Click
        If Not myPlayer.Source Is Nothing Then
            playBtn.Visibility = Visibility.Visible
            pauseBtn.Visibility = Visibility.Collapsed

            myPlayer.Pause()
        End If
    End Sub
    ''' <summary>
    ''' After confirmation the source is cleared, so TimerSliderTick skips counting. Pending seconds
    ''' stay in updateRountineTime and are included in the next write.
    ''' </summary>
    Private Sub StopBtn_Click(sender As Object, e As RoutedEventArgs) Handles stopBtn.Click
        If Not myPlayer.Source Is Nothing Then
            Dim result As MessageBoxResult = MessageBox.Show("Are you sure you want to close the video ? ", "Are you sure ?", MessageBoxButton.YesNo)
            If result = MessageBoxResult.Yes Then
                playBtn.Visibility = Visibility.Visible
                pauseBtn.Visibility = Visibility.Collapsed
                myPlayer.Stop()
                myPlayer.Source = Nothing
                videoBookMark.Items.Clear()

                RemoveHandler deductTicker.Tick, AddressOf deductView
            End If

        End If
    End Sub
    ''' <summary>
    ''' Steps by TickFrequency. The Slider coerces any value past Minimum or Maximum back into
    ''' range, and the change then reaches the player through VolumeSlider_ValueChanged.
    ''' </summary>
    Private Sub VolumeMinus_Click(sender As Object, e As RoutedEventArgs) Handles volumeMinus.Click
        If volumeSlider.Value > volumeSlider.Minimum Then
            volumeSlider.Value = volumeSlider.Value - volumeSlider.TickFrequency
        Else

        End If

    End Sub
    Private Sub VolumePlus_Click(sender As Object, e As RoutedEventArgs) Handles volumePlus.Click
        If volumeSlider.Value < volumeSlider.Maximum Then

            volumeSlider.Value = volumeSlider.TickFrequency + volumeSlider.Value
        Else

        End If
    End Sub
    ''' <summary>
    ''' The same slider value also serves as the seconds added per tick in TimerSliderTick.
    ''' </summary>
    Private Sub PlaySpeedSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles playSpeedSlider.ValueChanged
        If Not myPlayer.Source Is Nothing Then
            myPlayer.SpeedRatio = playSpeedSlider.Value
        End If
    End Sub
    Private Sub VolumeSlider_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double)) Handles volumeSlider.ValueChanged
        If Not myPlayer.Source Is Nothing Then
            ' Slider units are hundredths of the player's volume, so 10 becomes 0.1.
            myPlayer.Volume = volumeSlider.Value / 100
        End If
    End Sub
    ''' <summary>
    ''' timerSlider is set to Nothing here, which is why Window_Closing checks it for Nothing before
    ''' use.
    ''' </summary>
    Private Sub MyPlayer_MediaEnded(sender As Object, e As RoutedEventArgs) Handles myPlayer.MediaEnded
        fullBtn.IsChecked = False
        timerSlider.Stop()
        timerSlider = Nothing

        playBtn.Visibility = Visibility.Visible
        pauseBtn.Visibility = Visibility.Collapsed

        myPlayer.Stop()
        myPlayer.Source = Nothing
        docPlayItems.Visibility = Visibility.Visible
        menuTop.Visibility = Visibility.Visible
    End Sub
    ''' <summary>
    ''' Scales both the seek slider and the progress bar to the video length in seconds, and shows
    ''' the total length.
    ''' </summary>
    Private Sub MyPlayer_MediaOpened(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        If myPlayer.NaturalDuration.HasTimeSpan Then
            Dim ts As TimeSpan = myPlayer.NaturalDuration.TimeSpan
            videoSlider.Maximum = ts.TotalSeconds
            videoSlider.SmallChange = 1
            ' A tenth of the length, at most 10 seconds: a 10:25 video gives a LargeChange of 10.
            videoSlider.LargeChange = Math.Min(10, ts.TotalSeconds / 10)

            ' CInt rounds the length to the nearest whole second for the progress bar.
            progressBar.Maximum = CInt(ts.TotalSeconds)
            progressBar.SmallChange = 1
            progressBar.LargeChange = Math.Min(10, ts.TotalSeconds / 10)

            currentPosition.Content = myPlayer.NaturalDuration.TimeSpan.ToString("hh\:mm\:ss")

        End If
    End Sub
    ''' <summary>
    ''' Captures the drag thumb on the first drag only. The tooltip shows the slider value rounded
    ''' to whole seconds, so 125.6 shows as "00:02:06".
    ''' </summary>
    Private Sub VideoSlider_DragStarted(sender As Object, e As Primitives.DragStartedEventArgs)
        videoSeekerChange = False
        If sliderThumb Is Nothing Then
            sliderThumb = e.OriginalSource
        End If


        progressBar.Height = 10
        sliderThumb.ToolTip.Content = New TimeSpan(0, 0, 0, videoSlider.Value).ToString()

    End Sub
    ''' <summary>
    ''' Seeks to the whole second nearest the slider value and restores the bar to its normal
    ''' height.
    ''' </summary>
    Private Sub VideoSlider_DragCompleted(sender As Object, e As Primitives.DragCompletedEventArgs)

        myPlayer.Position = New TimeSpan(0, 0, 0, videoSlider.Value)
        videoSeekerChange = True
        progressBar.Height = 6
    End Sub
    Private Sub DocPlayItems_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        docPlayItems.Opacity = 0.6
    End Sub
    Private Sub DocPlayItems_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles docPlayItems.MouseEnter

        ' Opacity values above 1 render as fully opaque.
        docPlayItems.Opacity = 100

    End Sub
    ''' <summary>
    ''' Checked gives a borderless, maximized window; unchecked only maximizes and leaves the window
    ''' style as it is.
    ''' </summary>
    Private Sub FullBtn_Click(sender As Object, e As RoutedEventArgs) Handles fullBtn.Click
        If fullBtn.IsChecked Then
            Me.WindowStyle = Windows.WindowStyle.None
            Me.WindowState = WindowState.Maximized
        Else
            Me.WindowState = WindowState.Maximized
        End If
    End Sub
    ''' <summary>
    ''' Pauses the player while the slider is held, and the mouse-up handler then seeks to the
    ''' chosen value.
    ''' </summary>
    Private Sub VideoSlider_MouseLeftButtonDown(sender As Object, e As Input.MouseButtonEventArgs) Handles videoSlider.MouseLeftButtonDown
        videoSeekerChange = False
        myPlayer.Pause()
    End Sub
    Private Sub VideoSlider_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles videoSlider.MouseLeftButtonUp
        myPlayer.Position = New TimeSpan(0, 0, 0, videoSlider.Value)
        videoSeekerChange = True
    End Sub
    ''' <summary>
    ''' Reverses the effect of Image_MouseEnter: the hovered grid is hidden while the pointer is
    ''' over it and shown again when it leaves.
    ''' </summary>
    Private Sub Image_MouseLeave(sender As Object, e As Input.MouseEventArgs)
        Dim img As Grid = sender
        img.Visibility = Visibility.Visible
    End Sub
    Private Sub Image_MouseEnter(sender As Object, e As Input.MouseEventArgs)
        Dim img As Grid = sender
        img.Visibility = Visibility.Hidden
    End Sub

    Private Sub MyPlayer_MouseLeftButtonDown(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles myPlayer.MouseLeftButtonDown
        ' Records the window's restore bounds once, before any double-click changes the window
        ' state.
        If savedRestoreBounds Is Nothing Then
            savedRestoreBounds = Me.RestoreBounds
        End If
        If e.ClickCount = 2 Then


            ' Double-click toggles an immersive mode that hides the controls, dims the top menu,
            ' stops sliderTimer and makes the window topmost, borderless and maximized. A second
            ' double-click reverses these steps.
            If docPlayItems.Visibility = Visibility.Visible Then
                docPlayItems.Visibility = Visibility.Collapsed
                menuTop.Opacity = 0.1
                AddHandler menuTop.MouseEnter, AddressOf Me.menuTop_MouseEnter
                AddHandler menuTop.MouseLeave, AddressOf Me.menuTop_MouseLeave
                sliderTimer.Stop()
                Me.Topmost = True
                Me.WindowStyle = Windows.WindowStyle.None
                Me.WindowState = WindowState.Maximized
            Else
                docPlayItems.Visibility = Visibility.Visible
                menuTop.Visibility = Visibility.Visible
                menuTop.Opacity = 1
                Me.WindowState = WindowState.Maximized
                Me.Topmost = False
                AddHandler menuTop.MouseLeave, AddressOf Me.menuTop_MouseLeave2
                sliderTimer.Start()
            End If
        End If
    End Sub
    ''' <summary>
    ''' deductTicker needs no Nothing check because it always holds a timer, while timerSlider may
    ''' already have been cleared by MediaEnded. Errors are swallowed so that Shutdown still runs.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As EventArgs)
        Try
            If timer.IsEnabled Then
                timer.IsEnabled = False
                RemoveHandler timer.Tick, AddressOf Me.TickerTimerfx
            End If
            If deductTicker.IsEnabled Then
                deductTicker.IsEnabled = False
                RemoveHandler deductTicker.Tick, AddressOf Me.deductView
            End If
            If Not timerSlider Is Nothing Then
                If timerSlider.IsEnabled Then
                    timerSlider.IsEnabled = False
                    RemoveHandler timerSlider.Tick, AddressOf Me.TimerSliderTick
                End If
            End If
            sql = Nothing

        Catch ex As Exception

        End Try

        Application.Current.Shutdown()
    End Sub
    Private Sub Default_settings_Click(sender As Object, e As RoutedEventArgs) Handles default_settings.Click
        Dim mysetting As New AppDefaults
        mysetting.ShowDialog()
    End Sub
    ''' <summary>
    ''' Pausing through the play and pause buttons' visibility also stops time counting while the
    ''' comment panel is open.
    ''' </summary>
    Private Sub commentBtn_Click(sender As Object, e As RoutedEventArgs) Handles commentBtn.Click
        If Not myPlayer.Source Is Nothing Then
            myPlayer.Pause()
            playBtn.Visibility = Visibility.Visible
            pauseBtn.Visibility = Visibility.Collapsed
            commentContainer.Visibility = Visibility.Visible
        End If
    End Sub
End Class

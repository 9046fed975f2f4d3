Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Threading
Imports System.Threading.Thread
Imports System.Timers
Imports System.Web.Script.Serialization
Imports System.Data.DataTable
Imports System.IO


Partial Public Class MainWindow
    Inherits System.Windows.Window


#Region "Video handling Backup"
#Region "Comment handling backup2"

    ''' <summary>
    ''' this will load the bookmark
    ''' </summary>
    ''' <param name="tags">it containt 4 values from two list the first values are (obj1: what media to load, taginfo: is what type of media it is), (obj2: indicates under which product the media should show up, pLvl: can either be 1 for singleproduct and 0 for bundleproduct) </param>
    ''' <remarks></remarks>
    Private Sub loadComment(ByVal tags As List(Of Object))

        Try
            ' Items 1 and 3 must be DataRows. Any failure is caught and ignored, leaving the list
            ' empty or partly filled if it happens after Clear.
            Dim myobj As DataRow = CType(tags(1), DataRow)
            Dim obj2 As DataRow = CType(tags(3), DataRow)
            ' The database name is built as userID_productCode plus "BBM". The first item of each
            ' close tag (here and in submitComment_Click) must be built the same way, so every
            ' entry names the database it came from.
            Dim bookMark As System.Data.SQLite.SQLiteConnection = sql.CreateConnection(Mydata.Item("userID").ToString() & "_" & myobj("productCode").ToString() & "BBM", Nothing)

            ' Single quotes are doubled so the values stay inside their SQL string literals.
            Dim commentQuery = "SELECT bProductID , bUserID , bFileID , bPageNum , bCommentText , " & "bBookmarkBy , bLocation , bAvail , bUploadTimestamp , bUploadID , bTimestamp " & "FROM productBookMark WHERE  bUserID ='" & Mydata("userID").ToString().Replace("'", "''") & "'  AND  bFileID ='" & obj2("lFileID").ToString().Replace("'", "''") & "' ; "
            Dim commentqResult As DataTable = sql.SelectData(commentQuery, bookMark)
            ' Cleared first so that loading again does not duplicate entries.
            videoBookMark.Items.Clear()
            For Each row As DataRow In commentqResult.Rows

                Dim closetag = New List(Of Object)
                closetag.Add(Mydata("userID").ToString() & "_" & myobj("productCode").ToString() & "BBM")
                closetag.Add(row("bUploadID"))

                Dim mycomment = New newComment With {
                    .BookComment = row("bCommentText"),
                    .BookCT = row("bUploadTimestamp"),
                    .BookVT = row("bPageNum"),
                    .BookCloseTag = closetag
                                        }
                videoBookMark.Items.Add(mycomment)
            Next
        Catch ex As Exception
            Me.Dispatcher.Invoke(Sub()

                                 End Sub)

        End Try
    End Sub
    ''' <summary>
    ''' This button is responsible for submiting a bookmark comment
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub submitComment_Click(sender As Object, e As RoutedEventArgs) Handles submitComment.Click
        If myPlayer.Source Is Nothing Then
            MessageBox.Show("No Video playing or loaded.")
        Else
            Try
                ' The tag must have the same four-item shape that loadComment receives, with
                ' DataRows at 1 and 3.
                Dim obj As List(Of Object) = CType(submitComment.Tag, List(Of Object))
                Dim commentText As String = commentBox.Text
                ' Duration() gives the absolute position, and ToString writes it as
                ' hh:mm:ss.fffffff. For example, 65.5 seconds becomes "00:01:05.5000000". The same
                ' text is stored as both bPageNum and bTimestamp.
                Dim vidTS As String = myPlayer.Position.Duration().ToString
                Dim obj1 As DataRow = CType(obj(1), DataRow)
                Dim obj2 As DataRow = CType(obj(3), DataRow)
                Dim uploadT As String = Date.Now.ToString("u")
                ' The upload ID is userID_ticks. Ticks count 100-nanosecond steps, so two submits
                ' from one user only share an ID if they land in the same tick.
                Dim uploadID As String = Mydata("userID").ToString() & "_" & Date.Now.Ticks.ToString

                ' The player's Source is a relative Uri and belongs to the UI thread, so its file
                ' name is read here, before the task.
                Dim location As String = IO.Path.GetFileName(myPlayer.Source.OriginalString)
                ' The insert is sent without the UI waiting for it. The entry is added to the list
                ' whether or not the send succeeds.
                System.Threading.Tasks.Task.Run(Sub()
                                             runBookmarkStatement("INSERT INTO productBookMark (bProductID , bUserID , bFileID , bPageNum , bCommentText, bBookmarkBy , bLocation , bAvail , bUploadTimestamp , bUploadID , bTimestamp ) VALUES ('" & obj1.Item("ProductCode").ToString().Replace("'", "''") & "' , '" & Mydata.Item("userID").ToString().Replace("'", "''") & "' , '" & obj2.Item("lFileID").ToString().Replace("'", "''") & "' , '" & vidTS.Replace("'", "''") & "' , '" & commentText.Replace("'", "''") & "' , '" & Mydata.Item("userID").ToString().Replace("'", "''") & "' , '" & location.Replace("'", "''") & "' , 1 , '" & uploadT.Replace("'", "''") & "' , '" & uploadID.Replace("'", "''") & "' , '" & vidTS.Replace("'", "''") & "' ); ", "bookmark")
                                         End Sub)
                ' Built in the same database-name and upload-ID form as loadComment, so new and
                ' loaded entries carry the same tag.
                Dim closetag = New List(Of Object)
                closetag.Add(Mydata("userID").ToString() & "_" & obj1("productCode").ToString() & "BBM")
                closetag.Add(uploadID)
                Dim mycomment = New newComment With {
                    .BookComment = commentBox.Text,
                    .BookCT = uploadT,
                    .BookVT = myPlayer.Position.Duration().ToString,
                    .BookCloseTag = closetag
                }
                videoBookMark.Items.Add(mycomment)
                commentBox.Clear()
                If Not myPlayer.Source Is Nothing Then
                    myPlayer.Play()
                End If
            Catch ex As Exception
                Me.Dispatcher.Invoke(Sub()
                                         MessageBox.Show("Unable to add the bookmark.")
                                     End Sub)
            End Try

            ' This runs after the Try, so the panel closes and the pause button shows even when
            ' the submit failed, after its message.
            commentContainer.Visibility = Visibility.Hidden
            playBtn.Visibility = Visibility.Hidden
            pauseBtn.Visibility = Visibility.Visible
        End If

    End Sub
    ''' <summary>
    ''' closes the add bookmark comment container
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub cancelComment_Click(sender As Object, e As RoutedEventArgs) Handles cancelComment.Click
        commentContainer.Visibility = Visibility.Hidden
        If Not myPlayer.Source Is Nothing Then
            playBtn.Visibility = Visibility.Hidden
            pauseBtn.Visibility = Visibility.Visible
            myPlayer.Play()
        End If
    End Sub
    ''' <summary>
    ''' opens and close the bookmark menu
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub openComment_Click(sender As Object, e As RoutedEventArgs) Handles openComment.Click
        Dim mybtn As CheckBox = CType(sender, CheckBox)
        ' IsChecked is a nullable Boolean. An indeterminate state counts as unchecked here and
        ' hides the list.
        If mybtn.IsChecked = True Then
            videoBookMark.Visibility = Visibility.Visible
        Else
            videoBookMark.Visibility = Visibility.Hidden
        End If

    End Sub
    ''' <summary>
    ''' Deletes a bookmark comment
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub deleteComment_Click(sender As Object, e As RoutedEventArgs)

        ' For OKCancel, closing the dialog also returns Cancel, so only OK deletes.
        If MessageBox.Show("Do you really want to delete it?", "", MessageBoxButton.OKCancel) = MessageBoxResult.Cancel Then
            Exit Sub
        Else
            Dim myBtn As Button = CType(sender, Button)
            ' The tag is the bookmark's BookCloseTag: item 0 names its BBM file, item 1 is its
            ' bUploadID.
            Dim closeTag As List(Of Object) = CType(myBtn.Tag, List(Of Object))
            System.Threading.Tasks.Task.Run(Sub()
                                                Dim bookMark As System.Data.SQLite.SQLiteConnection = sql.CreateConnection(closeTag(0).ToString(), Nothing)
                                                Using cmd As New System.Data.SQLite.SQLiteCommand("DELETE FROM productBookMark WHERE bUploadID = @bUploadID ;", bookMark)
                                                    cmd.Parameters.AddWithValue("@bUploadID", closeTag(1).ToString())
                                                    cmd.ExecuteNonQuery()
                                                End Using
                                                bookMark.Dispose()
                                            End Sub)
            ' Walks up from the button through its Grid, StackPanel and ContentPresenter to the
            ' ListViewItem. Each cast depends on the item template keeping that nesting.
            Dim myGrid As Grid = CType(myBtn.Parent, Grid)
            Dim mySP As StackPanel = CType(myGrid.Parent, StackPanel)
            Dim myCP As ContentPresenter = CType(mySP.TemplatedParent, ContentPresenter)
            Dim myLVI As ListViewItem = CType(myCP.TemplatedParent, ListViewItem)
            ' The row is only hidden, not removed from Items. Hidden also keeps its space in the
            ' list.
            myLVI.Visibility = Visibility.Hidden
        End If
    End Sub
    ''' <summary>
    ''' Allow user to skip to the timestamp when double click is done.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub videoBookMark_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles videoBookMark.MouseDoubleClick
        Dim myItem As ListView = CType(sender, ListView)
        Dim myComment As newComment = CType(myItem.SelectedItem, newComment)
        ' A double-click beside the items selects nothing and jumps nowhere. BookVT is in TimeSpan
        ' text form, such as "00:01:05.5000000", which is what TimeSpan.ToString produces.
        If myComment IsNot Nothing Then myPlayer.Position = TimeSpan.Parse(myComment.BookVT)
    End Sub
    ''' <summary>
    ''' Runs a "bookmark" statement on the playing product's &lt;userID&gt;_&lt;productCode&gt;BBM file,
    ''' named from submitComment.Tag as loadComment names it, creating productBookMark there as
    ''' activateFreeProduct does when it is absent. Called from a worker task, so the Tag is read
    ''' on the UI thread. Returns the rows changed.
    ''' </summary>
    Private Function runBookmarkStatement(query As String, requestType As String) As Integer
        If requestType = "bookmark" Then
            Dim tags As List(Of Object) = Me.Dispatcher.Invoke(Function() submitComment.Tag)
            Dim bookMark As System.Data.SQLite.SQLiteConnection = sql.CreateConnection(Mydata.Item("userID").ToString() & "_" & CType(tags(1), DataRow)("productCode").ToString() & "BBM", Nothing)
            sql.CreateNewTable(bookMark, "CREATE TABLE If Not EXISTS productBookMark (bProductID VARCHAR(10), bUserID VARCHAR(10), bFileID VARCHAR(10), bPageNum VARCHAR(30), bCommentText VARCHAR(160), bBookmarkBy VARCHAR(1), bLocation VARCHAR(128), bAvail VARCHAR(1), bUploadTimestamp VARCHAR(40), bUploadID VARCHAR(20), bTimestamp VARCHAR(40));")
            Return sql.updateQuery(bookMark, query, True)
        End If
        Return 0
    End Function

#End Region
#End Region

#Region "Credits and help"
    ''' <summary>
    ''' Toggles the slider value whenever its value is changed by dragging it : The slider ToolTip value will be changed
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub videoSlider_DragDelta(sender As Object, e As DragDeltaEventArgs)
        ' The slider value is in seconds. CInt rounds, so 125.6 shows as "00:02:06".
        sliderThumb.ToolTip.Content = New TimeSpan(0, 0, 0, CInt(videoSlider.Value)).ToString()
    End Sub
    Private Sub Hyperlink_Click_1(sender As Object, e As RoutedEventArgs)
    End Sub

    Private Sub collectFeedback_Click(sender As Object, e As RoutedEventArgs)
        MessageBox.Show("Collecting feedback")
    End Sub

    Private Sub Hyperlink_Click_2(sender As Object, e As RoutedEventArgs)
    End Sub
#End Region


#Region "Button handlers- delink for clarity"
    Private Sub linkAppSettings_Click(sender As Object, e As RoutedEventArgs)
        Dim mysetting As New AppDefaults
        mysetting.ShowDialog()
    End Sub
    Private Sub btn_reloadpaidproduct_Click(sender As Object, e As RoutedEventArgs)

        ' sender is an Object, so IsEnabled is set late-bound. The button stays disabled until
        ' listPaidProducts returns.
        sender.IsEnabled = False
        myPurchases.Tag = Nothing
        Dim obj As New Dictionary(Of String, Object)
        obj("3") = myPurchases
        listPaidProducts(obj)
        sender.IsEnabled = True

    End Sub

    Private Sub btn_reloadbackupproduct_Click(sender As Object, e As RoutedEventArgs)

        sender.IsEnabled = False
        myBackups.Tag = Nothing
        Dim obj As New Dictionary(Of String, Object)
        obj("2") = myBackups
        listPaidProducts(obj)

        sender.IsEnabled = True

    End Sub
    Private Sub demoModeSwitch_Click(sender As Object, e As RoutedEventArgs)

        If sender.IsChecked Then
            myDemoProducts.Visibility = Visibility.Visible
        Else
            myDemoProducts.Visibility = Visibility.Hidden
        End If

    End Sub
    Private Sub reload_fxloadDemoProducts(sender As Object, e As RoutedEventArgs)
        sender.IsEnabled = False
        Dim objlvl As New Dictionary(Of String, Object)
        ' Int converts the tag text to a number. A tag other than "1" or "0" adds no key, so the
        ' lookup below throws KeyNotFoundException.
        If Int(sender.Tag.ToString) = 1 Then
            objlvl("1") = myDemoProducts
            btn_loadDemoProducts.Visibility = Visibility.Hidden
            btn_reloadDemoProduct.Visibility = Visibility.Visible
        ElseIf Int(sender.Tag.ToString) = 0 Then
            objlvl("0") = myFreeProducts
            btn_loadFreeProducts.Visibility = Visibility.Hidden
            btn_reloadFreeProduct.Visibility = Visibility.Visible
        End If
        ' The dictionary key is the tag text itself, so this finds the panel chosen above.
        objlvl(sender.Tag.ToString).Tag = Nothing
        fxloadDemoProducts(sender, e)
        sender.IsEnabled = True
    End Sub

    Private Sub rewind_mp4_Click(sender As Object, e As RoutedEventArgs)
        Try
            If myPlayer.Source Is Nothing Then
                Exit Sub
            ElseIf myPlayer.Position.TotalSeconds > 10 Then
                videoSlider.Value -= 10
                myPlayer.Position = TimeSpan.FromSeconds(myPlayer.Position.TotalSeconds - 10)
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub forward_mp4_Click(sender As Object, e As RoutedEventArgs)
        Try
            If myPlayer.Source Is Nothing Then
                Exit Sub

            ElseIf myPlayer.Position.TotalSeconds + 10 < myPlayer.NaturalDuration.TimeSpan.TotalSeconds Then
                videoSlider.Value += 10
                myPlayer.Position = TimeSpan.FromSeconds(myPlayer.Position.TotalSeconds + 10)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class

' Opens, plays and relocates the paid video files shown in a tree of type, bundle, product and
' file nodes. A click on a file node re-reads its bundle, product and file rows from the local
' database and stores them in the nodes' DataContexts. It then shows a summary dialog and, on
' confirmation, hands those rows to the player and the bookmark panel. Each node's Tag holds what
' the listing built, while its DataContext holds the row read at open time. Folder changes rewrite
' ap_Folder and either update the product's controls in place or list that type's bundles again.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Animation
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports QRCoder
Imports System.Drawing.Imaging
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Device.Location
Imports System.Windows.Controls.Primitives
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Net.Http.Headers

Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Runs on a click of a file node. The product node is its parent and the bundle node its
    ''' grandparent, so the clicked node must sit at that depth.
    ''' </summary>
    Private Sub OpenPaidFile(sender As Object, e As MouseButtonEventArgs)
        Dim thisTreenode As System.Windows.Controls.TreeViewItem = sender
        Dim thisProductNode As System.Windows.Controls.TreeViewItem = thisTreenode.Parent
        Dim thisBundleNode As System.Windows.Controls.TreeViewItem = thisProductNode.Parent
        ' A loaded video must be closed before another file opens. Cancel keeps the current video
        ' and leaves the tree untouched.
        If myPlayer.Source IsNot Nothing Then
            Dim ChangeVideoRes As MessageBoxResult = MessageBox.Show("Do you want to close the currently playing video before proceeding", "Video already playing", MessageBoxButton.OKCancel, MessageBoxImage.None, MessageBoxResult.Cancel)
            If ChangeVideoRes = MessageBoxResult.OK Then
                myPlayer.Stop()
                playBtn.Visibility = Visibility.Visible
                pauseBtn.Visibility = Visibility.Collapsed
                myPlayer.Source = Nothing
                videoSlider.Value = 0

                ' The new delegate names the same method on the same instance, so it matches the
                ' one added earlier, and the slider stops following the closed video.
                RemoveHandler timerSlider.Tick, New EventHandler(AddressOf TimerSliderTick)

                videoBookMark.Items.Clear()
                docPlayItems.Visibility = Visibility.Visible
                menuTop.Visibility = Visibility.Visible
            Else
                Exit Sub
            End If
        End If


        ' The dialog is built now but is filled and shown only after the rows have been re-read.
        Dim openDemoFile As New openDemoFile
        openDemoFile.Title = "Open " + thisTreenode.Tag("filedata")("pf_fName")

        ' All three queries below share this one connection, named by the user ID with "ZA"
        ' appended.
        Dim Connection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)

        ' Each value goes through SqlText before it is placed between quotes. Bundles that are
        ' blocked or not available are excluded, and the row must carry this machine's
        ' myClasses.deviceID.
        Dim QueryText = "SELECT  bp_id,
                                    bp_bID,
                                    bp_uID,
                                    bp_adminID,
                                    bp_Name,
                                    bp_isPaid,
                                    bp_offline_time,
                                    bp_offline_alloted,
                                    bp_vtype,
                                    bp_views,
                                    bp_actID,
                                    bp_actKey,
                                    bp_validity,
                                    bp_expired,
                                    bp_activation,
                                    bp_blocked,
                                    bp_online,
                                    bp_camera,
                                    bp_deviceID,
                                    bp_updated 
                                FROM
                                bundle_products WHERE bp_blocked = '0' AND  bp_avail ='1' 
                                    AND bp_id = '" + SqlText(thisBundleNode.Tag("bp_id")) + "' 
                                    AND bp_bID = '" + SqlText(thisBundleNode.Tag("bp_bID")) + "' 
                                    AND bp_uID = '" + SqlText(thisBundleNode.Tag("bp_uID")) + "' 
                                    AND bp_adminID = '" + SqlText(thisBundleNode.Tag("bp_adminID")) + "' 
                                    AND bp_actID = '" + SqlText(thisBundleNode.Tag("bp_actID")) + "' 
                                    AND bp_deviceID = '" + SqlText(myClasses.deviceID) + "' 
                                    LIMIT 1 ;"
        ' The three lookups nest. The bundle row must match this device and activation. The
        ' product row is then keyed by that bundle's activation ID and key, and the file row by
        ' bundle, product and user. Each match is stored in its tree node's DataContext, which the
        ' checks below read. A file that none of them finds is not opened.
        Dim fileFound As Boolean = False
        Dim result = sql.SelectData(QueryText, Connection)
        If result.Rows.Count > 0 Then
            ' LIMIT 1 caps each result at one row, so each loop runs once or not at all.
            For Each row As DataRow In result.Rows
                ' The product is found by the clicked product node's ap_id. It must also belong to
                ' the current customID and user, carry the bundle row's activation ID and key, and
                ' be neither blocked nor unavailable.
                QueryText = "SELECT 
                                            ap_id,
	                                        ap_pID,
	                                        ap_bundleID,
	                                        ap_userID,
	                                        ap_adminID,
	                                        ap_pName,
	                                        ap_Act_Key,
	                                        ap_Act_ID,
	                                        ap_Paid,
	                                        ap_Total_Time,
	                                        ap_Total_Count,
	                                        ap_Given_Views,
                                            ap_isBlocked,
	                                        ap_Folder,
	                                        ap_isExpanded,
	                                        ap_Activated,
	                                        ap_created,
	                                        ap_deviceID    
                                    FROM
                                        activeProducts
                                    WHERE ap_id='" + SqlText(thisProductNode.Tag("ap_id")) + "' AND ap_isBlocked ='0' AND  ap_avail ='1' AND  ap_bundleID = '" + SqlText(row("bp_bID")) + "' AND ap_adminID = '" + SqlText(myClasses.customID) + "' AND ap_userID ='" + SqlText(Mydata("userID")) + "' AND ap_Act_ID ='" + SqlText(row("bp_actID")) + "' AND ap_Act_Key = '" + SqlText(row("bp_actKey")) + "' LIMIT 1 ;"
                Dim innerResult = sql.SelectData(QueryText, Connection)

                If innerResult.Rows.Count > 0 Then
                    For Each innerRow As DataRow In innerResult.Rows
                        ' The file must be flagged available. Its bundle, activation and product
                        ' IDs come from the rows just read, not from the tree's Tags.
                        QueryText = "SELECT  
	                                            pf_id,
	                                            pf_fID,
	                                            pf_pID,
	                                            pf_bID,
	                                            pf_uID,
                                                pf_Act_ID,
	                                            pf_fName,
	                                            pf_MasterID,
	                                            pf_duration,
	                                            pf_watched_time,
                                                pf_watched_views,
	                                            pf_extra_time,
                                                pf_extra_view,
	                                            pf_created,
	                                            pf_updated,
	                                            pf_video_time,
                                                pf_available,
	                                            pf_type
                                        FROM
                                            productFiles
                                                WHERE pf_id='" + SqlText(thisTreenode.Tag("filedata")("pf_id")) + "' AND  pf_uID ='" + SqlText(Mydata("userID")) + "' AND pf_Act_ID ='" + SqlText(row("bp_actID")) + "' AND pf_bID = '" + SqlText(row("bp_bID")) + "' AND pf_pID = '" + SqlText(innerRow("ap_pID")) + "' AND   pf_available ='1'  LIMIT 1;"

                        Dim innerInnerResult = sql.SelectData(QueryText, Connection)
                        If innerInnerResult.Rows.Count > 0 Then
                            For Each innerInnerRow As DataRow In innerInnerResult.Rows
                                ' Only this assignment sets fileFound. The product and bundle
                                ' DataContexts below are set even when a deeper query finds
                                ' nothing.
                                thisTreenode.DataContext = innerInnerRow
                                fileFound = True
                            Next
                        End If
                        thisProductNode.DataContext = innerRow
                    Next
                End If
                thisBundleNode.DataContext = row
            Next


        End If
        ' When fileFound is True, all three DataContexts hold rows read in this call, and the rest
        ' of the method indexes them without further checks.
        If Not fileFound Then
            MessageBox.Show("This file is not available.")
            Exit Sub
        End If

        ' Full use needs a bundle of type "AT" whose freshly read offline allotment exceeds 5
        ' seconds. Any other bundle gets the thick border and a disabled start button. Otherwise
        ' the Tag's allotment is set against the file's duration: with 120 seconds left and a
        ' 300-second file, the user is warned and may continue with the thick border, while 600
        ' against 300 gives no border.
        If thisBundleNode.Tag("bp_vtype").ToString().Equals("AT") AndAlso thisBundleNode.DataContext("bp_offline_alloted") > 5 Then
            If thisBundleNode.Tag("bp_offline_alloted") < thisTreenode.DataContext("pf_duration") Then
                Dim continueToOpen As MessageBoxResult = MessageBox.Show("Your available time is less than required to play this video fully.Do you still want to continue?", "Caution!", MessageBoxButton.OKCancel, MessageBoxImage.None, MessageBoxResult.Cancel)
                If continueToOpen = MessageBoxResult.OK Then
                    openDemoFile.openDialogBorder.BorderThickness = New Thickness(2)
                Else
                    Exit Sub
                End If
            Else
                openDemoFile.openDialogBorder.BorderThickness = New Thickness(0)
            End If
        Else
            openDemoFile.openDialogBorder.BorderThickness = New Thickness(2)
            openDemoFile.btn_open_start.IsEnabled = False
        End If
        openDemoFile.productType.Text = thisBundleNode.DataContext("bp_vtype")
        openDemoFile.FileName.Text = thisTreenode.DataContext("pf_fName")

        ' Durations and allotments are held in seconds, so 3725 is shown as 01:02:05.
        openDemoFile.fileDuration.Text = TimeSpan.FromSeconds(thisTreenode.DataContext("pf_duration")).ToString()
        openDemoFile.offlineAvailableTime.Text = TimeSpan.FromSeconds(thisBundleNode.DataContext("bp_offline_alloted")).ToString()
        openDemoFile.timeUsedByFile.Text = TimeSpan.FromSeconds(thisTreenode.DataContext("pf_watched_time")).ToString()
        openDemoFile.viewsUsedByFile.Text = thisTreenode.DataContext("pf_watched_views").ToString()
        If thisTreenode.DataContext("pf_watched_views") > 0 Then
            ' The Date(Long) constructor reads pf_updated as a tick count. It is shown only once
            ' the file has at least one view.
            openDemoFile.lastPlayedOn.Text = New Date(thisTreenode.DataContext("pf_updated")).ToString()
        Else
            openDemoFile.lastPlayedOn.Text = "Never"
        End If
        openDemoFile.ShowDialog()
        ' DialogResult is a nullable Boolean. A dialog closed without a result leaves it Nothing,
        ' which takes the Else branch.
        If openDemoFile.DialogResult Then
            ' The same sender is passed on, so playback reads the DataContexts this method just
            ' set.
            openVideoOfflineProducts(sender, e)

        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Doubles each single quote so that a value can sit inside a quoted SQL literal: it's becomes
    ''' it''s. Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    Private Sub categoryDemoLoad(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub categoryFreeLoad(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub categoryBackupLoad(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub categoryPurchaseLoad(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub addFolderPaidProduct(sender As Object, e As RoutedEventArgs)
        Try
            ' The clicked control's Tag is the product's activeProducts row, and the first child
            ' of its parent panel is the folder label. sender is late-bound, so a control without
            ' these members fails at run time and ends in the Catch.
            Dim pData As DataRow = sender.Tag
            Dim dialog As New Forms.FolderBrowserDialog
            dialog.SelectedPath = pData("ap_Folder")
            dialog.Description = "Open folder for : " & pData("ap_pName").ToString
            Dim Result As Forms.DialogResult = dialog.ShowDialog()
            If Result = Forms.DialogResult.OK Then
                ' The label shows shortName's form of the path, while the tooltip keeps the full
                ' path.
                sender.Parent.Children(0).Text = "Folder :" & shortName(dialog.SelectedPath, 30)
                sender.Parent.Children(0).ToolTip = dialog.SelectedPath

                ' The row, label and button change before the database write, so they show the new
                ' path whatever the update returns.
                pData("ap_Folder") = dialog.SelectedPath
                sender.Content = "Change"
                sender.ToolTip = "Click to change folder location."
                sender.Background = New SolidColorBrush(Colors.Transparent)
                sender.Foreground = New SolidColorBrush(Colors.SlateGray)

                Dim QueryText = "UPDATE activeProducts SET ap_Folder ='" & SqlText(dialog.SelectedPath) & "' " & " WHERE  ap_id = '" & SqlText(pData("ap_id")) & "' ;"
                Dim Connection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                Dim queryResult = sql.updateQuery(Connection, QueryText, True)
                ' The return value is read as a count of changed rows. Zero means no row took the
                ' new path.
                If queryResult <> 0 Then
                    MessageBox.Show("Path updated successfully")
                Else
                    MessageBox.Show("Unable to update path. Try again.")
                End If

            End If
        Catch ex As Exception
            ' Any exception, whether from the dialog, the late-bound members or the update, gives
            ' the same message as a zero count.
            MessageBox.Show("Unable to update path. Try again.")
        End Try


    End Sub

    ''' <summary>
    ''' Plays the file node that OpenPaidFile confirmed: its file row and its product row are the
    ''' DataContexts OpenPaidFile just set. The product key is read here because the listing's
    ''' queries leave ap_pKey out. When the video opened, the bookmark panel is joined to it.
    ''' </summary>
    Private Sub openVideoOfflineProducts(sender As Object, e As MouseButtonEventArgs)
        Dim fileNode As TreeViewItem = sender
        Dim productNode As TreeViewItem = fileNode.Parent
        Dim fileRow As DataRow = fileNode.DataContext
        Dim productRow As DataRow = productNode.DataContext

        Dim IMData As String
        ' The Using blocks dispose of the command and the connection as soon as the key has been
        ' read.
        Using Connection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
            Using keyCommand = Connection.CreateCommand()
                keyCommand.CommandText = "SELECT ap_pKey FROM activeProducts WHERE ap_id = @ap_id LIMIT 1 ;"
                keyCommand.Parameters.AddWithValue("@ap_id", productRow("ap_id"))
                ' ExecuteScalar gives Nothing when no product row matches, and Convert.ToString
                ' turns that into an empty key.
                IMData = Convert.ToString(keyCommand.ExecuteScalar())
            End Using
        End Using

        ' The path comes from the listing's "__filePath" Tag entry. The file ID and duration are
        ' passed as text from the fresh file row.
        OpenPaidVideo(fileNode.Tag("__filePath"), IMData, fileRow("pf_fID").ToString, fileRow("pf_duration").ToString, productRow, fileNode)

        ' A non-null Source is the only sign here that OpenPaidVideo loaded the file. When it is
        ' null, the bookmark panel keeps its previous Tag.
        If myPlayer.Source IsNot Nothing Then
            ' loadComment and submitComment_Click read item 1 for productCode (the product ID names
            ' the <userID>_<productCode>BBM file) and item 3 for lFileID.
            Dim markTable As New DataTable("bookmark")
            markTable.Columns.Add("productCode")
            markTable.Columns.Add("lFileID")
            ' The one-row table gives the bookmark code a DataRow whose productCode and lFileID
            ' columns it can read by name.
            Dim markRow As DataRow = markTable.Rows.Add(productRow("ap_pID").ToString, fileRow("pf_fID").ToString)
            Dim tags As New List(Of Object) From {fileRow, markRow, productRow, markRow}
            ' Set before loadComment, so that loading and later saving of bookmarks work from the
            ' same list.
            submitComment.Tag = tags
            loadComment(tags)
        End If
    End Sub

    ''' <summary>
    ''' A playable file node's DataContext takes a fresh productFiles row each time OpenPaidFile
    ''' reads it: the node's duration/watched line and its "filedata" show that row.
    ''' </summary>
    Private Sub fileChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim fileNode As TreeViewItem = sender
        Dim row As DataRow = e.NewValue
        ' Keeping "filedata" in step with the DataContext means the next open takes its dialog
        ' title and pf_id from this row.
        fileNode.Tag("filedata") = row
        ' The header must be a StackPanel whose second child is a StackPanel with the time
        ' TextBlock first. Any other layout breaks these casts.
        Dim timeLine As TextBlock = CType(CType(fileNode.Header, StackPanel).Children(1), StackPanel).Children(0)
        ' With 3725 and 600 seconds, the line reads "Duration :   01:02:05 Watched:   00:10:00".
        timeLine.Text = "Duration :  " & " " & TimeSpan.FromSeconds(row("pf_duration")).ToString & " Watched:  " & " " & TimeSpan.FromSeconds(row("pf_watched_time")).ToString
    End Sub

    ''' <summary>
    ''' A listed file that the product's folder lacks: the user picks the product's folder, as
    ''' addFolderPaidProduct does, and the bundles of that type are listed again.
    ''' </summary>
    Private Sub AddFolder(sender As Object, e As MouseButtonEventArgs)
        ' The clicked node sits four levels deep: file, then product, bundle and type node.
        Dim fileNode As TreeViewItem = sender
        Dim productNode As TreeViewItem = fileNode.Parent
        Dim bundleNode As TreeViewItem = productNode.Parent
        Dim typeNode As TreeViewItem = bundleNode.Parent
        ' Unlike a file node, whose Tag is indexed by key, the product node's Tag is its
        ' activeProducts DataRow.
        Dim pData As DataRow = productNode.Tag
        Dim dialog As New Forms.FolderBrowserDialog
        dialog.SelectedPath = pData("ap_Folder").ToString
        dialog.Description = "Open folder for : " & pData("ap_pName").ToString
        ' Cancel changes neither the database nor the tree.
        If dialog.ShowDialog() = Forms.DialogResult.OK Then
            Using Connection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                Using folderCommand = Connection.CreateCommand()
                    folderCommand.CommandText = "UPDATE activeProducts SET ap_Folder = @folder WHERE ap_id = @ap_id ;"
                    folderCommand.Parameters.AddWithValue("@folder", dialog.SelectedPath)
                    folderCommand.Parameters.AddWithValue("@ap_id", pData("ap_id"))
                    ' The path is bound as a parameter, so quotes in it need no SqlText escaping.
                    folderCommand.ExecuteNonQuery()
                End Using
            End Using
            ' The type node is keyed by the bp_isPaid of its bundles, as the reload buttons do.
            typeNode.Tag = Nothing
            Dim obj As New Dictionary(Of String, Object)
            ' A bundle whose bp_isPaid is 1 gives the key "1", mapped to its type node, for
            ' listPaidProducts to list again.
            obj(bundleNode.Tag("bp_isPaid").ToString) = typeNode
            listPaidProducts(obj)
        End If
    End Sub

End Class

' Builds the tree of a user's offline products from local SQLite databases and handles the clicks
' it wires up: attaching a product folder, opening a document in a separate viewer window, and
' playing media. activeDocs0 reads productUsage from the user's ZA database and adds one node per
' product. For each product that is neither expired nor blocked, it reads productLectures from a
' per-product database and adds one child per lecture. A lecture counts as present when a file in
' the product folder has a name containing three times its file ID. Each value placed inside a
' query string goes through EscapeSqlText, and attachFolderOfflineProducts stores the chosen
' folder in productUsage.productPath, which activeDocs0 reads on its next run.
Imports System.IO
Imports System.Data.SQLite
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class MainWindow
    Inherits Window

#Region "DATABASE"

#End Region


#Region "TREEVIEW IMAGES"

#End Region


#Region "PRODUCT LISTVIEW"

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a quoted SQL literal, and turns
    ''' Nothing into an empty string; for example O'Brien becomes O''Brien, which SQLite reads back
    ''' as O'Brien.
    ''' </summary>
    Private Shared Function EscapeSqlText(value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Rebuilds myTreeViewActive from the current user's productUsage rows. Ordering by isExpired
    ''' ascending puts rows flagged 0 before rows flagged 1. Expired and blocked products get a
    ''' header only; only the other products get expand, collapse and focus handlers and child
    ''' lecture nodes.
    ''' </summary>
    Private Sub activeDocs0()
        Try
            Dim selectQuery = "SELECT [productID],[productName],[productCode],[productActID],[openProduct],[logoPath],[productUsageType],[productUserID],[productPath],[isExpanded],[isBlocked],[isExpired],[productExpiry],[productAuthor] FROM productUsage WHERE  productUserID = '" + EscapeSqlText(Mydata("userID")) + "' ORDER BY isExpired ASC;"
            ' The database name is the user ID followed by ZA; openFileOfflineProducts and
            ' attachFolderOfflineProducts open the same name, so all three work on one store.
            Dim cnn As SQLiteConnection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
            sql.CreateTable(cnn, Nothing)
            Dim dT As DataTable = sql.SelectData(selectQuery, cnn)
            ' The tree is cleared only when at least one row comes back; with no rows the existing
            ' items stay as they were.
            If dT.Rows.Count > 0 Then

                myTreeViewActive.Items.Clear()

                For Each dr As DataRow In dT.Rows

                    Dim bTn2 As Button = Nothing
                    ' This default tooltip asks for a folder and is replaced by the folder path
                    ' when that folder exists.
                    Dim toolTip = "Please click 'Attach folder' button above to add related file folder to proccess file."
                    ' The Attach Folder button is made when the stored path is empty or no longer
                    ' points to a folder; its Tag carries the productID that
                    ' attachFolderOfflineProducts updates.
                    If (String.IsNullOrEmpty(dr("productPath").ToString) Or Not Directory.Exists(dr("productPath").ToString)) Then
                        bTn2 = New Button With {
                     .Height = 24,
                     .MinWidth = 60,
                     .FontSize = 12,
                     .FontWeight = FontWeights.SemiBold,
                     .Content = "Attach Folder",
                     .BorderThickness = New Thickness(2, 1, 2, 1),
                     .Padding = New Thickness(4, 1, 4, 1),
                     .Margin = New Thickness(4, 0, 4, 0),
                     .Background = New SolidColorBrush(Colors.Transparent),
                     .Foreground = New SolidColorBrush(Colors.DeepSkyBlue),
                     .BorderBrush = New SolidColorBrush(Colors.DeepSkyBlue),
                     .ToolTip = "Select location of the folder where files are located",
                     .Tag = dr("productID").ToString
                    }

                        AddHandler bTn2.Click, AddressOf attachFolderOfflineProducts
                    Else
                        toolTip = dr("productPath").ToString
                    End If

                    Dim tvi As TreeViewItem = New TreeViewItem

                    ' Expired is tested first, so a row flagged both expired and blocked is shown
                    ' as expired.
                    If dr("isExpired") = 1 Then
                        tvi.Foreground = New SolidColorBrush(Colors.Pink)
                        tvi.IsExpanded = dr("isExpanded").ToString = "1"
                        ' The icon is orange when no path is stored and blue otherwise, even if
                        ' the stored folder has since gone; only the expired header receives the
                        ' logo path.
                        tvi.Header = TreeItemHeader(If(String.IsNullOrEmpty(dr("productPath").ToString), ImagFolderOrange, ImagFolderBlue), "[ EXPIRED ]" & dr("productName").ToString & " - By : " & dr("productAuthor").ToString, bTn2, "The product has expired.", "Expired on : " & dr("productExpiry").ToString, dr("logoPath").ToString)
                    ElseIf dr("isBlocked") = 1 Then
                        tvi.IsExpanded = dr("isExpanded").ToString = "1"

                        tvi.Header = TreeItemHeader(If(String.IsNullOrEmpty(dr("productPath").ToString), ImagFolderOrange, ImagFolderBlue), "[ BLOCKED ]" & dr("productName").ToString & " - By : " & dr("productAuthor").ToString, bTn2, "Please contact product admin.", "Usage: " & dr("productUsageType").ToString & " | Expiry : " & dr("productExpiry").ToString, Nothing)
                    Else
                        tvi.IsExpanded = dr("isExpanded").ToString = "1"

                        tvi.Header = TreeItemHeader(If(String.IsNullOrEmpty(dr("productPath").ToString), ImagFolderOrange, ImagFolderBlue), dr("productName").ToString & " - By : " & dr("productAuthor").ToString, bTn2, toolTip, "Usage: " & dr("productUsageType").ToString & " | Expiry : " & dr("productExpiry").ToString, Nothing)

                        ' Only active products get these handlers, so expanding, collapsing or
                        ' focusing expired and blocked nodes runs no product code.
                        AddHandler tvi.Expanded, AddressOf TreeviewExpand
                        AddHandler tvi.Collapsed, AddressOf TreeviewCollapse
                        AddHandler tvi.GotFocus, AddressOf Item_selected
                        tvi.FontSize = 24


                        ' Lectures live in a separate database per product named
                        ' userID_productCode, so user 12 with code ABC opens 12_ABC; the CREATE
                        ' TABLE IF NOT EXISTS runs first so the SELECT below has a table to read
                        ' on a new database.
                        Dim actCnn As SQLiteConnection = sql.CreateConnection(Mydata("userID").ToString & "_" & dr("productCode").ToString, Nothing)
                        Dim actTbl As String = "CREATE TABLE If Not EXISTS productLectures (lProductID VARCHAR(10), lUserID VARCHAR(10),lActID VARCHAR(20), lFileID VARCHAR(10), lVideoDuration VARCHAR(30), lPlayedDuration VARCHAR(30), lFileName VARCHAR(80), lMachineID VARCHAR(128),lPlayCount VARCHAR(5), lAvailableViews VARCHAR(20), lPlayExtension VARCHAR(10), lSequence INTEGER(10), lUpdated VARCHAR(40), lAvail VARCHAR(1), lType INTEGER);"
                        sql.CreateNewTable(actCnn, actTbl)
                        ' Only rows with lAvail = 1 for this user and this product's activation ID
                        ' are listed, ordered by lSequence with lType breaking ties.
                        Dim query = "SELECT  lProductID, lUserID, lFileID, lActID, lVideoDuration, lFileName, lMachineID ,lPlayCount, lAvailableViews, lPlayExtension, lSequence , lUpdated, lAvail, lType FROM productLectures WHERE lAvail = 1 AND lUserID = '" & EscapeSqlText(Mydata("userID")) & "' AND lActID = '" & EscapeSqlText(dr("productActID")) & "' ORDER BY lSequence ASC , lType ASC ;"
                        Dim vdT As DataTable = sql.SelectData(query, actCnn)
                        If vdT.Rows.Count > 0 Then

                            For Each vRows In vdT.Rows
                                Dim bTnView As Button = Nothing
                                ' The button is built unless a directory exists at the path held
                                ' in lFileName; when it is not built bTnView stays Nothing and an
                                ' active header gets no button.
                                If Not Directory.Exists(vRows.Item("lFileName")) Then
                                    ' Tag holds the whole lecture row for the click handler to
                                    ' read.
                                    bTnView = New Button With {
                                    .MinHeight = 16,
                                    .FontSize = 16,
                                    .FontWeight = FontWeights.SemiBold,
                                    .Content = vRows.Item("lFileName").ToString,
                                    .BorderThickness = New Thickness(0, 0, 0, 0),
                                    .Padding = New Thickness(4, 1, 4, 1),
                                    .Margin = New Thickness(8, 0, 4, 0),
                                    .Background = New SolidColorBrush(Colors.Transparent),
                                    .Foreground = New SolidColorBrush(Colors.Green),
                                    .BorderBrush = New SolidColorBrush(Colors.Green),
                                    .ToolTip = "Click to open the file : " & vRows.Item("lFileID").ToString,
                                    .Tag = vRows
                                }

                                    ' Type 0 lectures open through openFileOfflineProducts.
                                    If vRows.Item("lType") = 0 Then
                                        AddHandler bTnView.Click, AddressOf openFileOfflineProducts
                                    End If

                                    ' Type 1 lectures keep the file name as text but are
                                    ' recoloured dark cyan with an orange border.
                                    If vRows.Item("lType") = 1 Then
                                        bTnView.Content = vRows.Item("lFileName").ToString
                                        bTnView.Foreground = New SolidColorBrush(Colors.DarkCyan)
                                        bTnView.BorderBrush = New SolidColorBrush(Colors.DarkOrange)

                                        AddHandler bTnView.Click, Sub(sender1 As Object, e1 As RoutedEventArgs)
                                                                  End Sub

                                    End If
                                End If

                                Dim tvi2 As TreeViewItem = New TreeViewItem
                                tvi2.IsExpanded = True

                                ' Without a usable product folder every lecture gets an
                                ' unavailable icon; the New variant marks lectures whose play
                                ' count is 0.
                                If (String.IsNullOrEmpty(dr("productPath").ToString) Or Not Directory.Exists(dr("productPath").ToString)) Then
                                    If vRows.Item("lPlayCount") = 0 Then
                                        tvi2.Header = TreeItem(If(vRows.Item("lType") = 1, ImagFilesUnAvailableNew, ImagFilesUnAvailableNew), vRows.Item("lFileName").ToString, Nothing, Nothing)

                                    Else
                                        tvi2.Header = TreeItem(If(vRows.Item("lType") = 1, ImagFilesUnAvailable, ImagFilesUnAvailable), vRows.Item("lFileName").ToString, Nothing, Nothing)

                                    End If
                                Else
                                    Dim dirToCheck = dr("productPath").ToString
                                    ' Files are matched at the folder's top level by three times
                                    ' the file ID anywhere in the name: lFileID 7 gives the
                                    ' pattern *21*, which also matches a name such as 210.xps. The
                                    ' text column is turned into a number by late binding before
                                    ' the multiplication.
                                    Dim paths = Directory.GetFiles(dirToCheck, "*" & vRows.Item("lFileID") * 3 & "*", SearchOption.TopDirectoryOnly)
                                    If vRows.Item("lPlayCount") = 0 Then
                                        If paths.Length <= 0 Then
                                            tvi2.Header = TreeItem(If(vRows.Item("lType") = 1, ImagFilesUnAvailableNew, ImagFilesUnAvailableNew), vRows.Item("lFileName").ToString, Nothing, Nothing)
                                        Else
                                            ' With a match the header holds the file button, with
                                            ' a video icon for type 1; without one it shows the
                                            ' unavailable icon and the name as plain text.
                                            tvi2.Header = TreeItemActive(If(vRows.Item("lType") = 1, ImagFileVideoNew, ImagFilesNew), Nothing, bTnView, Nothing)

                                        End If
                                    Else
                                        If paths.Length <= 0 Then
                                            tvi2.Header = TreeItem(If(vRows.Item("lType") = 1, ImagFilesUnAvailable, ImagFilesUnAvailable), vRows.Item("lFileName").ToString, Nothing, Nothing)
                                        Else
                                            tvi2.Header = TreeItemActive(If(vRows.Item("lType") = 1, ImagFileVideo, ImagFiles), Nothing, bTnView, Nothing)

                                        End If

                                    End If
                                End If
                                tvi2.ToolTip = vRows.Item("lFileName").ToString
                                tvi.Items.Add(tvi2)
                            Next
                        End If

                    End If
                    ' Every product row becomes a node here, including expired and blocked ones.
                    myTreeViewActive.Items.Add(tvi)
                Next


            End If
        Catch ex As Exception
            ' Any failure ends the load with a message. Items added before the failure stay in the
            ' tree.
            Me.Dispatcher.Invoke(Sub()
                                     MessageBox.Show("Unable to load the products. Please try again.")
                                 End Sub)

            Return
        End Try

    End Sub
    ''' <summary>
    ''' Opens a product document in the sjDocumentViewer window held in dw. The sender is disabled
    ''' while opening so a second click cannot start another open, and re-enabled after the document
    ''' opens or the product is reported blocked. Its Tag must be indexable by "filedata", a DataRow
    ''' with pf_bID, pf_Act_ID and pf_pID, and by "__filePath".
    ''' </summary>
    Private Sub openFileOfflineProducts(sender As Object, e As RoutedEventArgs)
        Dim dataGri As TreeViewItem = sender
        dataGri.IsEnabled = False

        Dim dr As DataRow = dataGri.Tag("filedata")

        ' A viewer with no tabs is replaced by a new borderless, transparent window that gets the
        ' user data and is shown; on first use the count is 0, a window opens, and the count,
        ' still 0, then passes the limit check below.
        If dw.myTabs.Items.Count = 0 Then
            If dw.myTabs.Items.Count = 0 Then
                dw = New sjDocumentViewer
                dw.AllowsTransparency = True
                dw.WindowStyle = WindowStyle.None
            End If

            dw.Mydata = Mydata
            dw.Show()

        End If


        ' At most three tabs are allowed: with three open the query is skipped and only a message
        ' is shown.
        If dw.myTabs.Items.Count < 3 Then
            ' The ActiveProducts row must match the bundle, admin, user, activation and product
            ' IDs and be unblocked and available; its ap_pKey is handed to the viewer along with
            ' the file path.
            Dim dQuery As String = "Select 
                                            ap_id,
                                            ap_pID,
                                            ap_bundleID,
                                            ap_userID,
                                            ap_adminID,
                                            ap_pName,
                                            ap_pKey,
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
        ActiveProducts
        WHERE ap_isBlocked ='0' AND  ap_avail ='1' AND  ap_bundleID = '" & EscapeSqlText(dr("pf_bID")) & "' AND ap_adminID = '" & EscapeSqlText(myClasses.customID) & "' AND ap_userID ='" & EscapeSqlText(Mydata("userID")) & "' AND ap_Act_ID ='" & EscapeSqlText(dr("pf_Act_ID")) & "' AND ap_pID = '" & EscapeSqlText(dr("pf_pID")) & "' ORDER BY  ap_isBlocked ASC, ap_pName ASC ;"

            ' Same per-user ZA database that activeDocs0 reads.
            Dim cnn As SQLiteConnection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
            Dim dT As DataTable = sql.SelectData(dQuery, cnn)
            If dT.Rows(0).Item("ap_isBlocked") = "1" Then
                MessageBox.Show("This product has been blocked (2).")

                dataGri.IsEnabled = True
                Return

            Else

                ' The path is the file the listing found in the product folder by the item ID in
                ' its trailer, as the video path uses it.
                dw.Open_xps_docs(dataGri.Tag("__filePath"), CStr(dT.Rows(0).Item("ap_pKey")), "--")
                ' The page bar pages through the viewer of the tab now shown.
                If dw.myTabs.SelectedItem IsNot Nothing Then newdoc = CType(CType(dw.myTabs.SelectedItem, TabItem).Content, DocumentViewer)
                dataGri.IsEnabled = True
            End If

        Else
            MessageBox.Show("You cannot open more than three documents in free version.")
        End If

    End Sub
    ''' <summary>
    ''' Lets the user pick the folder holding a product's files and stores it as productPath of the
    ''' productUsage row whose productID is in the button's Tag. Cancelling changes nothing. Nothing
    ''' here rebuilds the tree, so the new folder shows in it when activeDocs0 runs again.
    ''' </summary>
    Private Sub attachFolderOfflineProducts(sender As Object, e As RoutedEventArgs)
        Dim attachButton As Button = sender

        Dim linkData As New Dictionary(Of String, String)
        linkData("link") = My.Settings.defaultFolderPath


        Dim fb As System.Windows.Forms.FolderBrowserDialog = New System.Windows.Forms.FolderBrowserDialog()
        ' The product ID from the Tag appears in the dialog text so the user can tell which
        ' product the folder is for.
        fb.Description = "Select Folder containing document or video files files for : " & vbTab & " '" & attachButton.Tag.ToString & "'"
        fb.ShowNewFolderButton = True
        Dim dialogResult As System.Windows.Forms.DialogResult = fb.ShowDialog()
        If dialogResult = System.Windows.Forms.DialogResult.OK Then

            If Directory.Exists(fb.SelectedPath) Then

                Dim localAppData As String = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
                Dim dirInfo As New DirectoryInfo(Path.Combine(localAppData, "renmeLia_PDF"))
                Dim dQuery As String = "UPDATE productUsage Set productPath = '" & EscapeSqlText(fb.SelectedPath) & "'  WHERE productID='" & EscapeSqlText(attachButton.Tag) & "'"
                Dim cnn As SQLiteConnection = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                ' The count of changed rows decides the message: the path is shown only when a
                ' productUsage row matched the ID.
                Dim imp As Integer = sql.updateQuery(cnn, dQuery, True)

                If imp > 0 Then
                    MessageBox.Show(fb.SelectedPath)
                End If

            Else
                ' A selected path that no longer exists reopens the dialog, repeating until the
                ' user picks an existing folder or cancels.
                attachFolderOfflineProducts(sender, e)

            End If
        End If

    End Sub
    Private Sub Hyperlink_Click(sender As Object, e As RoutedEventArgs)


    End Sub
    ''' <summary>
    ''' Cuts n to len characters and appends " ..." when it is longer; "abcdefghij" with len 4 gives
    ''' "abcd ...". A len of 0 returns n unchanged, and n must not be Nothing because its Length is
    ''' read.
    ''' </summary>
    Private Function shortName(n As String, Optional ByVal len As Integer = 25) As String
        If len = 0 Then
            Return n
        End If
        Return If(n.Length > len, n.Substring(0, len) + " ...", n)
    End Function


    ''' <summary>
    ''' Needs a media source already set on myPlayer; without one it only shows a message and leaves
    ''' the buttons as they are.
    ''' </summary>
    Private Sub PlayBtn_Click(sender As Object, e As RoutedEventArgs) Handles playBtn.Click
        If myPlayer.Source Is Nothing Then
            MessageBox.Show("no File selected")
            Exit Sub
        End If

        ' Play and pause swap visibility so only the button that applies is shown while playing.
        pauseBtn.Visibility = Windows.Visibility.Visible
        playBtn.Visibility = Windows.Visibility.Collapsed

        myPlayer.Play()
        showFileName.Visibility = Windows.Visibility.Collapsed
    End Sub
    ''' <summary>
    ''' Checks that the given path names an existing file and shows a message and returns when it
    ''' does not.
    ''' </summary>
    Public Sub directOpen(newfilename As String)
        If Not File.Exists(newfilename) Then
            MessageBox.Show("File does not exist")
            Exit Sub
        End If

    End Sub
#End Region

End Class

Imports System.Reflection
Imports System.Data.SQLite
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Partial Public Class ActiveProducts
    Inherits Window

    ''' <summary>
    ''' Session values shared with the rest of the window. "_user_id" names the database connections
    ''' and filters every query, "user_pin" is posted with each server request, and "_is_premium" is
    ''' read on load. requestButton_Click and the Activate button hand this same dictionary object
    ''' to child windows, so any key they write (for example "ProdID") also appears here afterwards.
    ''' </summary>
    Public Property Mydata As New Dictionary(Of String, Object)
    Dim notifyIcon1 As New System.Windows.Forms.NotifyIcon
    ''' <summary>
    ''' Database helper behind every CreateConnection, SelectData, updateQuery and InsertData call.
    ''' reloadProducts and updateButton_Click replace it with a new instance before they use it.
    ''' </summary>
    Dim sql As New sqlite

    ''' <summary>
    ''' Icons are created once per window and reused for every tree header. They are held as Object
    ''' and passed to TreeItem's BitmapImage parameters, which relies on VB's implicit conversion.
    ''' </summary>
    Dim ImagPlay As Object = New BitmapImage(New Uri("./images/Play.png", UriKind.Relative))
    Dim ImagFolderBlue As Object = New BitmapImage(New Uri("./images/folderBlue.png", UriKind.Relative))
    Dim ImagFolderOrange As Object = New BitmapImage(New Uri("./images/folderOrange.png", UriKind.Relative))
    Dim ImagFolderUnAvailable As Object = New BitmapImage(New Uri("./images/folderNotAvailable.png", UriKind.Relative))
    Dim ImagBook As Object = New BitmapImage(New Uri("./images/book.png", UriKind.Relative))
    Dim ImagBookShelf As Object = New BitmapImage(New Uri("./images/BooksPack.png", UriKind.Relative))
    Dim ImagClass As Object = New BitmapImage(New Uri("./images/classIcon2.png", UriKind.Relative))
    Dim ImagFileVideo As Object = New BitmapImage(New Uri("./images/film.png", UriKind.Relative))
    Dim ImagFiles As Object = New BitmapImage(New Uri("./images/files-empty.png", UriKind.Relative))
    Dim ImagFilesUnAvailable As Object = New BitmapImage(New Uri("./images/fileNotFound.png", UriKind.Relative))
    Dim ImagAuthor As Object = New BitmapImage(New Uri("./images/AdminIcon.png", UriKind.Relative))

    ''' <summary>
    ''' Status badges. onlineDocs shows ImagFree or ImagPaid after a subject's name, depending on
    ''' the subject's "_is_open" flag.
    ''' </summary>
    Dim ImagCloudDownload As Object = New BitmapImage(New Uri("./images/cloudDownload.png", UriKind.Relative))
    Dim ImagDownloaded As Object = New BitmapImage(New Uri("./images/tickCircle.png", UriKind.Relative))
    Dim ImagFree As Object = New BitmapImage(New Uri("./images/free.png", UriKind.Relative))
    Dim ImagPaid As Object = New BitmapImage(New Uri("./images/premium.png", UriKind.Relative))

    ''' <summary>
    ''' The grid is filled before the premium flag is read. Both branches collapse and disable the
    ''' online tab, so it stays hidden whatever "_is_premium" holds. That key must already exist in
    ''' Mydata, because this handler has no Try and a missing key throws.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        reloadProducts()
        If Mydata("_is_premium") = 1 Then
            tabOnline.IsEnabled = False
            tabOnline.Visibility = Visibility.Collapsed
        Else
            tabOnline.IsEnabled = False
            tabOnline.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' The delete control is a CheckBox. Its DataContext supplies the row's display name and its
    ''' Tag supplies the product code used in the DELETE. It is disabled at once, so it cannot be
    ''' clicked again while the confirmation box is open.
    ''' </summary>
    Private Sub delButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim btn = CType(sender, CheckBox)
            btn.IsEnabled = False
            Dim rowItem As showProducts = btn.DataContext
            Dim message As String = "Are you sure that you want to delete : " + "'" + rowItem.FileName + "'" + " ? "
            If MessageBox.Show(message, "Remove product", MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then
                ' The connection name is the user id plus a fixed suffix. changePath_Click,
                ' reloadProducts and the productUsage updates in updateButton_Click and
                ' unBlockProduct use that same name.
                Dim conn = sql.CreateConnection(Mydata("_user_id") & "ZA", Nothing)
                ' The statement is parameterised and matches on user id and product code together,
                ' so every productUsage row with that pair is removed.
                Using cmd As New SQLiteCommand("DELETE FROM productUsage WHERE productUserID = @userID AND productCode = @productCode ;", conn)
                    cmd.Parameters.AddWithValue("@userID", Mydata("_user_id").ToString())
                    cmd.Parameters.AddWithValue("@productCode", btn.Tag.ToString())
                    cmd.ExecuteNonQuery()
                End Using
                ' Only the command is inside Using, so the connection is closed by hand once the
                ' statement has run.
                conn.Dispose()
                ' The row is removed at once, and reloadProducts then clears and rebuilds the grid
                ' from the database, so the SN column renumbers. For example, deleting row 2 of 3
                ' leaves rows numbered 1 and 2.
                gridActiveProducts.Items.Remove(rowItem)
                reloadProducts()
            Else
                ' On "No" the check mark is cleared and the control re-enabled, so the same row
                ' can be deleted later. On "Yes" the reload replaces the row instead.
                btn.IsChecked = False
                btn.IsEnabled = True
            End If
        Catch ex As Exception
            ' Errors are only written to the console. The method name is lower-cased with
            ' underscores turned into spaces, so a failure here logs "delbutton click : " followed
            ' by the exception text.
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Lets the user pick a new folder for one product and stores it as productPath. Nothing is
    ''' written unless the dialog returns OK.
    ''' </summary>
    Private Sub changePath_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim btn = CType(sender, Button)
            Dim item = CType(btn.DataContext, showProducts)
            Dim dialog As New System.Windows.Forms.FolderBrowserDialog
            ' The dialog starts in the row's current folder. If the row has no folder (null or
            ' empty), it starts in the saved default folder instead.
            dialog.SelectedPath = If(String.IsNullOrEmpty(item.folderPath), My.Settings.defaultFolderPath, item.folderPath)
            dialog.Description = "Open folder for : " & item.FileName
            If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim conn = sql.CreateConnection(Mydata("_user_id") & "ZA", Nothing)
                ' The row is matched by user id and item.ProdID, which reloadProducts fills from
                ' productCode, so this is the same key delButton_Click uses.
                Using cmd As New SQLiteCommand("UPDATE productUsage SET productPath = @productPath WHERE productUserID = @userID AND productCode = @productCode ;", conn)
                    cmd.Parameters.AddWithValue("@productPath", dialog.SelectedPath)
                    cmd.Parameters.AddWithValue("@userID", Mydata("_user_id").ToString())
                    cmd.Parameters.AddWithValue("@productCode", item.ProdID)
                    cmd.ExecuteNonQuery()
                End Using
                conn.Dispose()
                ' The rebuild makes FileLink and folderPath show the newly chosen path.
                reloadProducts()
            End If
        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the grid from every productUsage row of the current user. A new helper is created
    ''' first, and the user id is written directly into the WHERE text. Any exception is logged and
    ''' stops the rebuild at the row where it happened.
    ''' </summary>
    Private Sub reloadProducts()
        Try
            sql = New sqlite
            Dim query = "SELECT [productID],[productName],[productCode],[productActID],[productUserID],[productPath],[isExpanded],[productAuthor],[openProduct],[productUsageType],[isExpired],[isBlocked],[productExpiry],[created] FROM productUsage WHERE productUserID = '" & Mydata("_user_id") & "' ;"
            Dim conn = sql.CreateConnection(Mydata("_user_id") & "ZA", Nothing)
            Dim dtitems = sql.SelectData(query, conn)
            ' The grid is cleared before the row count is checked, so an empty result leaves an
            ' empty grid. A failure partway through leaves only the rows added so far.
            gridActiveProducts.Items.Clear()
            If dtitems.Rows.Count > 0 Then
                ' SN is a display counter that starts at 1 on each rebuild. It is not the database
                ' productID.
                Dim counter As Integer = 1
                For Each a As DataRow In dtitems.Rows
                    Dim newrow As New showProducts
                    newrow.SN = counter
                    newrow.FileName = a("productName")
                    ' isExpired is converted to Boolean. A nonzero value shows "Expired"; zero
                    ' shows the stored productExpiry. A DBNull in isExpired cannot be converted
                    ' and ends the rebuild through the Catch.
                    newrow.ProdActive = If(a("isExpired"), "Expired", a("productExpiry"))
                    newrow.ProdID = a("productCode")
                    ' productActID is the only column checked for DBNull; a null shows as "N-A". A
                    ' null in the other columns read here would throw.
                    newrow.PactID = If(IsDBNull(a("productActID")), "N-A", a("productActID"))
                    newrow.ProdAuthor = a("productAuthor")
                    ' FileLink and folderPath both take productPath. changePath_Click reads
                    ' folderPath to choose where its folder dialog starts.
                    newrow.FileLink = a("productPath")
                    newrow.folderPath = a("productPath")
                    ' Both fields receive the whole DataRow. updateButton_Click and
                    ' requestButton_Click cast their sender's Tag to DataRow and read openProduct,
                    ' productUsageType, isBlocked, productCode and productActID from it.
                    newrow.buttonUpdate = a
                    newrow.buttonRequest = a
                    ' delButton_Click reads the product code from its sender's Tag and uses it in
                    ' the DELETE.
                    newrow.remButton = a("productCode")
                    newrow.Created = a("created")
                    newrow.ImageFile = Nothing
                    gridActiveProducts.Items.Add(newrow)
                    counter += 1
                Next
            End If

        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try
    End Sub

    Private Sub close_Click(sender As Object, e As RoutedEventArgs) Handles closeBtn.Click
        Me.Close()
    End Sub

    Private Sub RefreshBtn_Click(sender As Object, e As RoutedEventArgs) Handles refreshBtn.Click
        ' Reloads from the local database only; no network call is made.
        reloadProducts()
    End Sub

    ''' <summary>
    ''' Builds one tree header as a horizontal panel: a 16-pixel icon, 14-point text, an optional
    ''' button, then an optional 60x18 badge. If an exception occurs, the panel built so far is
    ''' still returned.
    ''' </summary>
    Private Function TreeItem(imgSource As BitmapImage, tbText As String, Optional ByVal buttonData As Button = Nothing, Optional ByVal statusImage As BitmapImage = Nothing) As StackPanel

        Dim item As New StackPanel With {.Orientation = System.Windows.Controls.Orientation.Horizontal, .Margin = New Thickness(3)}
        Try

            Dim img As New Image
            img.Source = imgSource
            img.Width = 16
            img.Margin = New Thickness(1, 0, 1, 0)

            Dim tb As New TextBlock With {.Padding = New Thickness(1), .FontSize = 14}
            tb.Text = tbText

            item.Children.Add(img)
            item.Children.Add(tb)
            If buttonData IsNot Nothing Then
                ' The button becomes a child of this panel. A WPF element can have only one
                ' parent, so each call needs its own Button; onlineDocs creates a new one for each
                ' subject.
                item.Children.Add(buttonData)
            End If
            If statusImage IsNot Nothing Then
                ' The img variable is reused for the badge. The icon already added keeps its own
                ' settings.
                img = New Image
                img.Source = statusImage
                img.Height = 18

                img.Width = 60
                img.VerticalAlignment = VerticalAlignment.Center
                img.Margin = New Thickness(5, 0, 2, 0)
                item.Children.Add(img)
            End If

        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try

        Return item
    End Function
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ''ONLINE DOCUMENTS
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private Sub unBlockProduct(tbrow As DataRow)
        ' The work runs on a new thread and the caller does not wait for it. updateButton_Click
        ' reloads the grid straight after calling this, so a changed isBlocked value shows only on
        ' a later reload. The lecture rows come from the per-product database, whose name is the
        ' user id, "_" and the productCode.
        Dim newThread As New Thread(Async Sub()
                                        ' The short column aliases aID, fID, pc, av and pExt
                                        ' become the JSON keys sent to the server. They match the
                                        ' keys updateButton_Click reads back from "_backupData"
                                        ' when it restores play counts.
                                        Dim query = "Select [lActID] AS aID,[lFileID] AS fID,[lPlayCount] AS pc,[lAvailableViews] As av,[lPlayExtension] AS pExt FROM productLectures WHERE lUserID = '" & Mydata("_user_id") & "' AND lActID ='" & tbrow("productActID").ToString() & "'"
                                        Dim conn = sql.CreateConnection(Mydata("_user_id").ToString() & "_" & tbrow("productCode").ToString(), Nothing)
                                        Dim dtViews = sql.SelectData(query, conn)
                                        Dim PostData As New Dictionary(Of String, String)
                                        PostData.Add("zaldenix_regID", Trim(Mydata("_user_id")).ToString())
                                        PostData.Add("zaldenix_passPin", Trim(Mydata("user_pin")).ToString())
                                        ' The first result set is serialised before dtViews is
                                        ' reused for the totals query, so the per-lecture rows are
                                        ' what is posted as userData.
                                        Dim userData As String = myClasses.GetJson(dtViews)
                                        ' The totals cover only lectures with lType '1'. With no
                                        ' matching rows SQLite still returns one row with NULL
                                        ' sums, so Rows(0) exists and ToString gives empty strings
                                        ' for totalViews and TotalPlay.
                                        query = "Select SUM([lPlayCount]) AS TotalViews, SUM([lPlayedDuration]) AS TotalPlay FROM productLectures WHERE lType = '1' AND lUserID = '" & Mydata("_user_id") & "' AND lActID ='" & tbrow("productActID").ToString() & "' ; "
                                        dtViews = sql.SelectData(query, conn)
                                        Dim totalViews = dtViews.Rows(0)("TotalViews")
                                        PostData.Add("zaldenix_userData", userData.ToString())
                                        PostData.Add("zaldenix_totalViews", totalViews.ToString())
                                        PostData.Add("zaldenix_actID", tbrow("productActID").ToString())
                                        PostData.Add("zaldenix_totalplay", dtViews.Rows(0)("TotalPlay").ToString())
                                        ' The server is contacted only when the first element
                                        ' returned by GetWifiMac is True. Otherwise the thread
                                        ' ends without a message.
                                        Dim WifiMac = myClasses.GetWifiMac()
                                        If WifiMac(0) = True Then
                                            ' Any failure in the request, in parsing or in the
                                            ' update is swallowed here, so the user sees nothing.
                                            Try
                                                Dim resultJson As String = Await myClasses.UpdateUserViews(PostData)
                                                Console.WriteLine(resultJson)
                                                Dim processedData = myClasses.jsonToDictionary(resultJson)
                                                ' Code "200" clears isBlocked, but only when the
                                                ' reply contains "disableIt". Codes "301" and "101"
                                                ' set isBlocked to '1'. Any other code just shows
                                                ' the server's errormsg. In the first two cases the
                                                ' message appears only if updateQuery returns
                                                ' nonzero.
                                                If processedData("code").ToString() = "200" Then
                                                    If processedData.ContainsKey("disableIt") Then
                                                        query = " UPDATE productUsage SET isBlocked ='0' WHERE productUserID = '" & Mydata("_user_id") & "' AND productActID ='" & tbrow("productActID").ToString() & "' ; "
                                                        ' The product's isBlocked flag is kept in the user
                                                        ' database (suffix connection), not in the
                                                        ' per-product lecture database opened above.
                                                        conn = sql.CreateConnection(Mydata("_user_id").ToString() & "ZA", Nothing)
                                                        If sql.updateQuery(conn, query, True) <> 0 Then
                                                            MessageBox.Show(processedData("errormsg").ToString() & "The product has been unblocked.")
                                                        End If
                                                    End If
                                                ElseIf processedData("code").ToString() = "301" Or processedData("code").ToString() = "101" Then
                                                    query = " UPDATE productUsage SET isBlocked ='1' WHERE productUserID = '" & Mydata("_user_id") & "' AND productActID ='" & tbrow("productActID").ToString() & "' ; "
                                                    conn = sql.CreateConnection(Mydata("_user_id").ToString() & "ZA", Nothing)
                                                    If sql.updateQuery(conn, query, True) <> 0 Then
                                                        MessageBox.Show(processedData("errormsg").ToString() & " Contact product administrator.")
                                                    End If
                                                Else
                                                    MessageBox.Show(processedData("errormsg").ToString())
                                                End If

                                            Catch ex As Exception
                                            End Try
                                        End If

                                    End Sub)
        newThread.Start()
    End Sub

    ''' <summary>
    ''' Opens ProductItemList for one product row. Rows where openProduct is 1 or productUsageType
    ''' is "AT" are turned away with a message. VB's Or evaluates both tests, so both columns must
    ''' be readable.
    ''' </summary>
    Private Sub requestButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim btn = CType(sender, Button)
            Dim btnTag As DataRow = btn.Tag
            If btnTag("openProduct") = 1 Or btnTag("productUsageType") = "AT" Then
                MessageBox.Show("You cannot send request for free products and Accumulated Time (AT) Products ")
                Return
            End If
            ' ShowDialog is modal, so the button is re-enabled only after the child window closes.
            ' An exception before that leaves it disabled.
            btn.IsEnabled = False
            Dim prodlist As New ProductItemList
            prodlist.Mydata = Mydata
            ' The whole DataRow, not a code string, is stored under "ProdID". Because Mydata is
            ' shared, the key is also added to this window's dictionary.
            prodlist.Mydata("ProdID") = btn.Tag
            prodlist.ShowDialog()
            btn.IsEnabled = True

        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Asks the server for the document tree and builds root → education → sub-level → subject
    ''' nodes in myTreeViewOnline. Each subject shows a folder icon, its name with the faculty name,
    ''' an optional action button and a free or paid badge.
    ''' </summary>
    Private Async Sub onlineDocs()
        Try
            Dim localPath = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim pdfDir As New IO.DirectoryInfo(IO.Path.Combine(localPath, "renmeLia_PDF"))
            Dim folderList As New Dictionary(Of String, String)
            Dim PostData As New Dictionary(Of String, String)
            PostData.Add("zaldenix_regID", Trim(Mydata("_user_id")).ToString())
            PostData.Add("zaldenix_passPin", Trim(Mydata("user_pin")).ToString())
            Dim WifiMac = myClasses.GetWifiMac()
            If WifiMac(0) = True Then
                Dim postDataJson As String = Await myClasses.Zaldenix_doc_treeView(PostData)
                Dim processedData = myClasses.jsonToDictionary(postDataJson)
                ' The tree is cleared only after the reply arrives and before the code is checked.
                ' A reply other than "200" therefore leaves an empty tree and shows no message.
                myTreeViewOnline.Items.Clear()
                If processedData("code").ToString() = "200" Then
                    ' The loops cast "data", "eduData", "subData", "subjectData" and "facultyData"
                    ' to dictionaries and arrays. A reply with another shape throws, and the Catch
                    ' then leaves the tree partly built or empty.
                    Dim mydataTree = CType(processedData("data"), Dictionary(Of String, Object))
                    Dim rootItem As New TreeViewItem
                    rootItem.IsExpanded = True
                    rootItem.Header = TreeItem(ImagClass, mydataTree("levelEdu"))
                    Dim eduArray As Array = mydataTree("eduData")
                    For Each eduItem As Dictionary(Of String, Object) In eduArray
                        Dim eduNode As New TreeViewItem
                        Dim subArray As Array = eduItem("subData")
                        For Each subItem As Dictionary(Of String, Object) In subArray
                            Dim subNode As New TreeViewItem
                            Dim subjectArray As Array = subItem("subjectData")
                            For Each subjectItem As Dictionary(Of String, Object) In subjectArray
                                Dim subjectNode As New TreeViewItem
                                Dim facultyArray As Array = subjectItem("facultyData")
                                ' Only the first faculty entry is used. An empty facultyData array
                                ' throws here.
                                Dim facultyData As Dictionary(Of String, Object) = facultyArray(0)
                                ' The expected local folder is the default folder plus the
                                ' subject's fileName. For example, fileName "Notes" with default
                                ' "D:\Docs" gives "D:\Docs\Notes". An entry in folderList under
                                ' that fileName replaces this path.
                                Dim folderPath As String = My.Settings.defaultFolderPath & "\" & subjectItem("fileName")
                                Dim folderFound As Boolean = False
                                If folderList IsNot Nothing Then
                                    If folderList.ContainsKey(subjectItem("fileName")) Then
                                        folderPath = folderList(subjectItem("fileName"))
                                        folderFound = True
                                    End If
                                End If
                                Dim actionButton As Button = Nothing
                                Dim notAvailable As Integer = 0
                                ' A button is built only when that folder does not exist. If it
                                ' exists, actionButton stays Nothing and TreeItem adds no button.
                                If Not IO.Directory.Exists(folderPath) Then
                                    notAvailable = 1
                                    ' Open subjects get a DeepSkyBlue border and text. Others get
                                    ' red text with an orange-red border. Every button has the
                                    ' same tooltip.
                                    actionButton = New Button With {
                                        .Height = 24,
                                        .MinWidth = 60,
                                        .FontSize = 12,
                                        .FontWeight = FontWeights.SemiBold,
                                        .Content = "",
                                        .BorderThickness = New Thickness(2, 1, 2, 1),
                                        .Padding = New Thickness(4, 1, 4, 1),
                                        .Margin = New Thickness(4, 0, 4, 0),
                                        .Background = New SolidColorBrush(Colors.Transparent),
                                        .Foreground = If(CInt(subjectItem("_is_open")) = 1, New SolidColorBrush(Colors.DeepSkyBlue), New SolidColorBrush(Colors.Red)),
                                        .BorderBrush = If(CInt(subjectItem("_is_open")) = 1, New SolidColorBrush(Colors.DeepSkyBlue), New SolidColorBrush(Colors.OrangeRed)),
                                        .ToolTip = "Click to go to purchase page",
                                        .Tag = subjectItem("fileName")
                                    }
                                    Dim buttonText As String = Nothing
                                    ' Decision table for a missing folder. Open and active: "Add
                                    ' Folder", or the button is hidden if the folder was found in
                                    ' folderList. Open but not active: "Activate". Not open and
                                    ' not purchased: "Buy". Not open, purchased and active: same
                                    ' as the first case. Not open, purchased and not active:
                                    ' "Activate".
                                    If CInt(subjectItem("_is_open")) = 1 Then
                                        If CInt(facultyData("_is_active")) = 1 Then
                                            If Not folderFound Then
                                                buttonText = "Add Folder"
                                            Else
                                                buttonText = ""
                                                actionButton.Visibility = Visibility.Collapsed
                                            End If
                                        Else
                                            buttonText = "Activate"
                                            actionButton.Tag = subjectItem("item_UID").ToString()
                                            ' The handler that opens activateFreeProduct is
                                            ' attached only here, in the open-subject branch. It
                                            ' passes the shared Mydata and the subject's item_UID.
                                            AddHandler actionButton.Click, Sub()
                                                                               Dim freeProduct As New activateFreeProduct
                                                                               freeProduct.pID = subjectItem("item_UID").ToString()
                                                                               freeProduct.Mydata = Mydata
                                                                               freeProduct.ShowDialog()
                                                                           End Sub
                                        End If
                                    ElseIf CInt(subjectItem("_is_open")) = 0 And CInt(facultyData("_is_purchased")) = 0 Then
                                        buttonText = "Buy"
                                    ElseIf CInt(subjectItem("_is_open")) = 0 And CInt(facultyData("_is_purchased")) = 1 Then
                                        If CInt(facultyData("_is_active")) = 1 Then
                                            If Not folderFound Then
                                                buttonText = "Add Folder"
                                            Else
                                                buttonText = ""
                                                actionButton.Visibility = Visibility.Collapsed
                                            End If
                                        Else
                                            buttonText = "Activate"
                                            actionButton.Tag = subjectItem("item_UID")
                                        End If
                                    End If
                                    actionButton.Content = buttonText
                                Else
                                    notAvailable = 0
                                End If
                                ' Missing folders always show the unavailable icon. Otherwise open
                                ' subjects show the blue folder and the rest show the orange
                                ' folder.
                                Dim folderImage As BitmapImage = If(CInt(subjectItem("_is_open")) = 1, If(notAvailable = 1, ImagFolderUnAvailable, ImagFolderBlue), If(notAvailable = 1, ImagFolderUnAvailable, ImagFolderOrange))
                                ' The header text is the trimmed fileName plus the faculty name.
                                ' For example, "Notes " by F becomes "Notes - [ By : F ] ".
                                subjectNode.Header = TreeItem(folderImage, subjectItem("fileName").ToString().Trim() & " - [ By : " & facultyData("facName") & " ] ", actionButton, If(CInt(subjectItem("_is_open")) = 1, ImagFree, ImagPaid))
                                subjectNode.Tag = subjectItem("driveLink")
                                ' The sub-level header is rebuilt on each subject pass with the
                                ' same text. Each subject is added under the sub node created for
                                ' its own subItem.
                                subNode.Header = TreeItem(ImagFolderBlue, subItem("subName").ToString())
                                subNode.Items.Add(subjectNode)
                            Next
                            eduNode.Items.Add(subNode)
                            eduNode.IsExpanded = True
                        Next
                        ' The education header is set only after all of its children have been
                        ' added. Each education node is expanded.
                        eduNode.Header = TreeItem(ImagBookShelf, eduItem("eduName").ToString())
                        rootItem.Items.Add(eduNode)
                    Next
                    myTreeViewOnline.Items.Add(rootItem)
                End If
            Else
                MessageBox.Show("Please connect to internet first.")
            End If
        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Brings one product's lecture list up to date with the server. Blocked products are handed to
    ''' unBlockProduct instead. The sender is a CheckBox, disabled here, and the Try below never
    ''' re-enables it.
    ''' </summary>
    Private Async Sub updateButton_Click(sender As Object, e As RoutedEventArgs)

        Dim btn = CType(sender, CheckBox)
        btn.IsEnabled = False
        Try
            Dim btnTag As DataRow = btn.Tag
            ' A blocked row skips the sync entirely. The reload happens straight away, without
            ' waiting for the unblock thread.
            If btnTag("isBlocked") = 1 Then
                unBlockProduct(btnTag)
                reloadProducts()
                Return
            End If
            Dim PostData As New Dictionary(Of String, String)
            PostData.Add("zaldenix_regID", Trim(Mydata("_user_id")).ToString())
            PostData.Add("zaldenix_passPin", Trim(Mydata("user_pin")).ToString())
            PostData.Add("zaldenix_fileID", Trim(btnTag("productCode")).ToString())
            PostData.Add("zaldenix_actID", Trim(btnTag("productActID")).ToString())


            ' Each awaited BeginInvoke queues a status update on the dispatcher. The method
            ' resumes only after that update has run, so the messages appear in order between the
            ' network steps.
            Await Dispatcher.BeginInvoke(Sub()
                                             errorMsg.Text = "Checking internet connectivity.."
                                         End Sub)

            Dim WifiMac = myClasses.GetWifiMac()
            If WifiMac(0) = True Then
                Dim postDataJson
                sql = New sqlite

                Await Dispatcher.BeginInvoke(Sub()
                                                 errorMsg.Text = "Getting requested data..."
                                             End Sub)

                ' openProduct 0 uses the paid update request; any other value uses the free one.
                ' Both receive the same four posted fields.
                If btnTag("openProduct") = 0 Then


                    postDataJson = Await myClasses.Zaldenix_doc_update_paid(PostData)
                Else

                    postDataJson = Await myClasses.Zaldenix_doc_update_free(PostData)

                End If

                Await Dispatcher.BeginInvoke(Sub()
                                                 errorMsg.Text = "Data being recieved.."
                                             End Sub)


                ''process the data
                Dim processedData = myClasses.jsonToDictionary(postDataJson)
                ' Only element 2 of this result is used later, as lMachineID on newly inserted
                ' lecture rows.
                Dim MotherBoard = myClasses.Motherboard()

                Await Dispatcher.BeginInvoke(Sub()
                                                 errorMsg.Text = "Processing data..."
                                             End Sub)
                myTreeViewOnline.Items.Clear()
                If processedData("code").ToString() = "200" Then
                    ' Lecture rows are kept in a per-product database named by user id, "_" and
                    ' productCode, the same name unBlockProduct opens.
                    Dim docConn = sql.CreateConnection(Mydata("_user_id").ToString() + "_" + btnTag("productCode").ToString(), Nothing)
                    Dim mydataTree = CType(processedData("data"), Dictionary(Of String, Object))
                    errorMsg.Text = "wait..."

                    For Each i In processedData("lecs")

                        ''check if file exists on productLecture

                        Dim maindata As Dictionary(Of String, Object) = CType(i, Dictionary(Of String, Object))

                        ' The existence check runs before the update, so its row count shows
                        ' whether the lecture was already stored before this pass.
                        Dim checkQuery As String = "SELECT  lProductID, lUserID,lActID, lFileID FROM productLectures WHERE lFileID = '" & SqlText(maindata("IId")) & "' AND lUserID = '" + SqlText(Mydata("_user_id")) + "' ;"
                        Dim checkResult = sql.SelectData(checkQuery, docConn)

                        ' Sequence and availability are refreshed on every pass. For a lecture not
                        ' yet stored this updates zero rows, and the insert below supplies those
                        ' values instead. The update writes "del" into lAvail, while the insert
                        ' uses "IAvail".
                        Dim updateQuery As String = "UPDATE productLectures SET lSequence = '" + SqlText(maindata("ISequence").ToString()) + "', lAvail = '" & SqlText(maindata("del")) & "'  WHERE lFileID = '" & SqlText(maindata("IId")) & "' AND lUserID = '" + SqlText(Mydata("_user_id")) + "' ;"
                        sql.updateQuery(docConn, updateQuery, False)
                        If checkResult.Rows.Count <= 0 Then

                            ''insert a row in the database

                            Await Dispatcher.BeginInvoke(Sub()
                                                             errorMsg.Text = "Updating database.."

                                                         End Sub)
                            ' Values map in column order: IProd, user, productActID, IId,
                            ' Iduration, IName, machine id, EachView into lPlayCount, "_allot"
                            ' into lAvailableViews, '0' for play extension and played duration,
                            ' then ISequence, IAdded, IAvail and IType.
                            Dim insertValues As String = "'" + SqlText(maindata("IProd")) + "','" + SqlText(Mydata("_user_id")) + "','" + SqlText(btnTag("productActID").ToString()) + "','" + SqlText(maindata("IId")) + "','" + SqlText(maindata("Iduration")) + "','" + SqlText(maindata("IName")) + "','" + SqlText(MotherBoard(2).ToString()) + "','" + SqlText(mydataTree("EachView").ToString()) + "','" + SqlText(mydataTree("_allot").ToString()) + "','" + "0" + "','" + "0" + "','" + SqlText(maindata("ISequence")) + "','" + SqlText(maindata("IAdded")) + "','" + SqlText(maindata("IAvail")) + "','" + SqlText(maindata("IType")) + "'"
                            Dim newquery As String = "INSERT INTO productLectures ([lProductID], [lUserID],[lActID], [lFileID], [lVideoDuration], [lFileName], [lMachineID] ,[lPlayCount], [lAvailableViews], [lPlayExtension], [lPlayedDuration] ,[lSequence] , [lUpdated], [lAvail], [lType]) VALUES (" & insertValues & ");"
                            Dim newProductId As Integer = sql.InsertData(newquery, docConn, Nothing)
                            Await Dispatcher.BeginInvoke(Sub()
                                                             errorMsg.Text = "Updating.. wait.."

                                                         End Sub)
                        End If



                    Next

                    ' "saleItem" is read late-bound, so its keys are looked up at run time. The
                    ' productUsage row is updated only when "currentDate" is also present. It is
                    ' matched by productID = FId, productCode = FUid and the user.
                    If processedData.ContainsKey("saleItem") Then


                        Dim saleItem = processedData("saleItem")
                        If processedData.ContainsKey("currentDate") Then
                            Dim newQueryexpiry = "UPDATE productUsage SET productExpiry = '" + SqlText(saleItem("_validity").ToString()) + "' , isBlocked = '" + SqlText(saleItem("isBlocked").ToString()) + "' , productTime = '" + SqlText(saleItem("_total_hrs").ToString()) + "' , productViews = '" + SqlText(mydataTree("_allot").ToString()) + "' , isExpired = '" & SqlText(saleItem("Expiry")) & "'  WHERE  productID ='" & SqlText(mydataTree("FId").ToString()) & "' AND productCode = '" & SqlText(mydataTree("FUid").ToString()) & "' AND productUserID = '" & SqlText(Mydata("_user_id")) & "' ; "
                            Dim activeConn = sql.CreateConnection(Mydata("_user_id").ToString() + "ZA", Nothing)
                            Dim newRowresult = sql.updateQuery(activeConn, newQueryexpiry, False)
                        End If

                        ''collect saleItem and reactivate if the form is not expired
                        If Int(saleItem("_reactivate")) = 1 Then
                            ''fetch the columns

                            Dim objserializing As New Web.Script.Serialization.JavaScriptSerializer()
                            ' "_backupData" is a JSON list of per-lecture objects keyed fID, aID,
                            ' pc, av, pExt and pt. Each non-null entry restores play count,
                            ' available views, extension and played duration on the matching
                            ' lecture row.
                            Dim listOfDictionaries As List(Of Dictionary(Of String, Object)) = objserializing.Deserialize(Of List(Of Dictionary(Of String, Object)))(saleItem("_backupData").ToString())
                            Dim counter As Integer = 1
                            For Each i In listOfDictionaries
                                If i IsNot Nothing Then

                                    Dim queryPlay = "UPDATE productLectures SET lPlayCount ='" + SqlText(i("pc").ToString()) + "', lAvailableViews ='" + SqlText(i("av").ToString()) + "' , lPlayExtension = '" + SqlText(i("pExt").ToString()) + "', lPlayedDuration = '" + SqlText(i("pt").ToString()) + "' WHERE  lFileID = '" + SqlText(i("fID").ToString()) + "' AND lActID = '" + SqlText(i("aID").ToString()) + "' AND lUserID= '" & SqlText(Mydata("_user_id")) & "' ; "
                                    Dim playresult = sql.updateQuery(docConn, queryPlay, False)
                                End If
                                counter += 1
                            Next
                            Await Dispatcher.BeginInvoke(Sub()
                                                             errorMsg.Text = processedData("errormsg")
                                                         End Sub)
                        End If
                    End If
                    ' On "200" the server's errormsg is shown both in the status line and in a
                    ' message box. Any other code updates only the status line.
                    Await Dispatcher.BeginInvoke(Sub()
                                                     errorMsg.Text = processedData("errormsg")
                                                 End Sub)
                    MessageBox.Show(processedData("errormsg"))


                Else
                    Await Dispatcher.BeginInvoke(Sub()
                                                     errorMsg.Text = processedData("errormsg")
                                                 End Sub)
                End If

            Else
                ' Shown when the first GetWifiMac element is not True. No server request or
                ' database change is made.
                MessageBox.Show("Internet not connected.")
                errorMsg.Text = "Please connect to internet and try again"
            End If
        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ") & " : " & ex.ToString)
        End Try


    End Sub

    ''' <summary>
    ''' Converts any value to text and doubles single quotes so it stays inside a quoted SQL
    ''' literal; for example, O'Hara becomes O''Hara. Nothing or DBNull becomes an empty string.
    ''' updateButton_Click uses this for the values it builds into its queries.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

End Class

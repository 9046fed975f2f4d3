Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Windows
Imports System.Data.SQLite

''' <summary>
''' Window that activates a free product for the user in Mydata. ActivateNewProduct is bound through
''' Handles btnFreeActivate.Click; it calls ActivateProduct for the server reply, then writes the
''' product into the user's local SQLite databases. BtnFreeActivate_Click instead saves the
''' re-encrypted key to a flat file.
''' </summary>
Class activateFreeProduct

    ''' <summary>
    ''' Must hold "_user_id" and "user_pin" before any activation. Item throws KeyNotFoundException
    ''' on a missing key, and the handlers' Catch blocks log it.
    ''' </summary>
    Public Property Mydata As New Dictionary(Of String, Object)
    Dim sql As New sqlite

    ''' <summary>
    ''' Set from freeProductID in ActivateNewProduct and read later by ActivateProduct and the logo
    ''' thread. BtnFreeActivate_Click reads it without assigning it, so it sees the last stored
    ''' value or Nothing.
    ''' </summary>
    Public Property pID() As String = Nothing

    ''' <summary>
    ''' Folder under LocalApplicationData joined with myClasses.folPath. The per-product .sjdb file
    ''' whose creation time is read and the downloaded logos both live here.
    ''' </summary>
    Dim localAppData As String = (Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).ToString + "\" & myClasses.folPath)

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnFreeCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnFreeCancel.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Validates the key and the agreement checkbox, sends the request, and on a code of "200"
    ''' writes one CSV record holding the re-encrypted key.
    ''' </summary>
    Private Async Sub BtnFreeActivate_Click(sender As Object, e As RoutedEventArgs)

        Try
            ' Both buttons stay disabled while the request is awaited, which blocks a second
            ' click. The lines after Try re-enable them on every path, including exceptions.
            btnFreeActivate.IsEnabled = False
            btnFreeCancel.IsEnabled = False


            Dim freeAgree = freeProductConditions.IsChecked
            ' IsChecked is a nullable Boolean. A Nothing value counts as False here, so an
            ' indeterminate checkbox is rejected like an unchecked one.
            If String.IsNullOrEmpty(sharedKey.Text.Trim) = False AndAlso freeAgree Then

                Dim reqParam As Dictionary(Of String, String) = New Dictionary(Of String, String)
                reqParam.Add("zaldenix_regID", Trim(Mydata.Item("_user_id")).ToString)
                reqParam.Add("zaldenix_passPin", Trim(Mydata.Item("user_pin")).ToString)
                reqParam.Add("zaldenix_actID", "OPen")
                reqParam.Add("zaldenix_fileID", Trim(freeProductID.Text).ToString)
                reqParam.Add("zaldenix_keyID", Trim(sharedKey.Text).ToString)
                reqParam("zaldenix_Addr") = "ss"
                reqParam("zaldenix_loation") = "noloc"

                btnFreeActivate.IsEnabled = False
                status.Text = "Requesting information..."
                ' The first element is used as a Boolean through VB string conversion, so it must
                ' read "True" or "False" (or be numeric). Any other text throws
                ' InvalidCastException, which the Catch below handles.
                Dim mspit() As String = myClasses.GetWifiMac()
                If mspit(0) Then


                    status.Text = "Connected ..."
                    ' Awaited on the UI context, so the status updates that follow run back on the
                    ' UI thread.
                    Dim rrec As String = Await myClasses.activateNewFreeProductfx(reqParam)
                    Dim a = MessageBox.Show(rrec)
                    status.Text = "Data recieved..."
                    Dim databack As Dictionary(Of String, Object) = myClasses.jsonToDictionary(rrec)
                    status.Text = "Processing information..."

                    ' The code is compared as text here, whereas ActivateNewProduct compares it
                    ' with the integer 200.
                    If databack("code").ToString() = "200" Then

                        status.Text = "Date validated...please wait..."

                        Dim machineIn As String() = myClasses.Motherboard()
                        Dim _data As Dictionary(Of String, Object) = databack("data")
                        Dim recKey As String = _data("reqItem")
                        Dim asspid = _data("_paid_user")

                        ' The server's Base64 reqItem is decrypted, extended and re-encrypted. For
                        ' dkey "K", pID "P1", user "7", _paid_user "0" and board value "M", okkey
                        ' is "KP170M".
                        Dim dkey = myClasses.get_decrypted(Convert.FromBase64String(recKey))
                        Dim okkey = dkey + pID & (Mydata.Item("_user_id")).Trim & asspid & machineIn(2)
                        Dim enKey = Convert.ToBase64String(myClasses.get_encrypted(okkey))

                        Dim ds As New DataBase

                        ' Create_file receives the name "<user>_<pID>" and returns the path that
                        ' WriteAllLines writes to.
                        Dim asc As String = ds.Create_file(Mydata.Item("_user_id") & "_" & pID)
                        ' arrFile(1) declares two elements, and the second stays Nothing. The file
                        ' therefore holds the record "<user>_<pID>,<pID>,0,<enKey>" followed by an
                        ' empty line.
                        Dim arrFile(1) As String
                        arrFile(0) = Mydata.Item("_user_id") & "_" & pID & "," & pID & ",0," & enKey
                        File.WriteAllLines(asc, arrFile)


                        ' The success message also comes from "errormsg", so a 200 reply must
                        ' carry that key.
                        Dim msgrec = MessageBox.Show(databack("errormsg"))

                    Else

                        '' errormsg
                        If databack.ContainsKey("errormsg") Then
                            status.Text = ""
                            Dim msgrec = MessageBox.Show(databack("errormsg"))

                        Else

                            Dim notexisten = MessageBox.Show("No data found for the request.")
                        End If
                    End If
                Else
                    Dim msgrec = MessageBox.Show("No Internet Please try again")

                End If
            Else
                ' Says which precondition failed, testing the key before the checkbox.
                If String.IsNullOrEmpty(sharedKey.Text.Trim) = True Then
                    MessageBox.Show("No Shared key is provided by the user.")

                ElseIf freeProductConditions.IsChecked = False Then

                    MessageBox.Show("You must agree to term and conditions to proceed.")
                End If
            End If

        Catch ex As Exception
            ' Failures are only written to the console. The buttons are still re-enabled
            ' afterwards.
            Dispatcher.Invoke(Sub() Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString()))

        End Try
        btnFreeCancel.IsEnabled = True
        btnFreeActivate.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Main activation path. It gets the server reply from ActivateProduct, then creates or fills
    ''' the user's "ZA" database, the per-product database and its "BBM" companion database, starts
    ''' the logo download and closes the window.
    ''' </summary>
    Private Async Sub ActivateNewProduct(sender As Object, e As RoutedEventArgs) Handles btnFreeActivate.Click

        Try


            btnFreeCancel.IsEnabled = False
            btnFreeActivate.IsEnabled = False
            ' Must be assigned before ActivateProduct runs, since that method builds its request
            ' from pID.
            pID = freeProductID.Text.Trim.ToString
            Dim freeAgree = freeProductConditions.IsChecked

            ' The first two tests use And, so both are evaluated. AndAlso then skips the checkbox
            ' test when either field is empty.
            If (String.IsNullOrEmpty(pID) = False) And (String.IsNullOrEmpty(sharedKey.Text.Trim) = False) AndAlso freeAgree Then

                ' Single quotes in pID are doubled so the value stays inside its SQL string
                ' literal.
                Dim checkQuery As String = "SELECT [productID],[productUsageType],[productName],[productCode],[productUserID],[productPath],[isExpanded],[productAuthor] ,[isExpired] FROM productUsage WHERE productUserID = '" & Mydata.Item("_user_id") & "' AND productCode = '" & pID.ToString.Replace("'", "''") & "' AND isAvail = 1 ;"
                Dim checkConn As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id") & "ZA", Nothing)
                Dim checkTable As DataTable = sql.SelectData(checkQuery, checkConn)
                status.Text = "Checking information..."

                ' Returns Nothing when input is rejected, there is no connection, or an exception
                ' occurs. fd("code") then throws and the Catch logs it, so the window stays open.
                Dim fd = Await ActivateProduct(pID)
                status.Text = "...Please wait..."
                ' Late-bound comparison: a code received as the string "200" converts and matches
                ' 200.
                If fd("code") = 200 Then


                    Dim machineIn As String() = myClasses.Motherboard()
                    Dim _data As Dictionary(Of String, Object) = fd("data")
                    Dim _sale As Dictionary(Of String, Object) = fd("saleItem")

                    '' update the db file
                    Dim recKey As String = _data("reqItem")
                    Dim enKey As String = ""

                    Dim dkey = myClasses.get_decrypted(Convert.FromBase64String(recKey))
                    ' Same key derivation as the other handler, except a literal 0 replaces
                    ' _paid_user. For dkey "K", pID "P1", user "7" and board value "M" this gives
                    ' "KP170M".
                    Dim okkey = dkey + pID & (Mydata.Item("_user_id")).Trim & 0 & machineIn(2)
                    enKey = Convert.ToBase64String(myClasses.get_encrypted(okkey))

                    '' add to the db file

                    Dim productArray As String() = New String(1) {}


                    'reading id before entering data into the list of installed products
                    status.Text = "Installing ... wait a while..."
                    ' User id and pID are joined with no separator, so "7" and "P1" give "7P1".
                    ' This value becomes productActID and lActID.
                    Dim productID As Object = Mydata.Item("_user_id") & pID.ToString.Replace("'", "''")
                    ' Fifteen values bound by position to the fifteen columns below. Reordering
                    ' either list shifts data between columns. productPath is stored as an empty
                    ' string and created as local time text.
                    Dim query As Object = "'1','" + _data("FId").ToString() + "','" + _data("FName").ToString() + "','" + pID.ToString().Replace("'", "''") + "','" & productID & "','" & _data("_viewType") & "','" & Mydata.Item("_user_id") & "','" + "0" + "','" & (_sale("isBlocked")).ToString() & "','" & (_sale("TotalValidity")).ToString & "','" + "','" & (_data("FAuthor").ToString()) & "','" + "1" + "','" + "1" + "','" & (DateTime.UtcNow().ToLocalTime().ToString) & "'"
                    Dim _activeProdsQ As String = "INSERT INTO productUsage ([openProduct],[productID],[productName],[productCode],[productActID],[productUsageType],[productUserID],[isExpired],[isBlocked],[productExpiry],[productPath],[productAuthor],[isExpanded],[isAvail],[created]) VALUES (" + query + ");"

                    'Insert the active product in the database
                    Dim conn As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id") & "ZA", Nothing)
                    Dim ss = sql.InsertData(_activeProdsQ, conn, Nothing)


                    ' Per-product database named "<user>_<pID>"; the productDetails,
                    ' productVideoMark, productLectures and productEvents tables go here.
                    Dim connProdTable As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString + "_" + pID.ToString, Nothing)
                    ''product table
                    Dim query8 = "CREATE TABLE IF NOT EXISTS productDetails (pName VARCHAR(100), pID VARCHAR(20),pAk VARCHAR(128),pMachineID VARCHAR(128), pUserID VARCHAR(20),pUploadBookMark VARCHAR(1), pUsageType VARCHAR(10), pExpires VARCHAR(30), pValidity VARCHAR(30),pValidityExtnsn VARCHAR(30), pAlreadyExpired VARCHAR(1), pOnlinePlay VARCHAR(1),pOnlineDate VARCHAR(128), pOnlineAfter VARCHAR(1), pBlocked VARCHAR(1), pTimeStamp VARCHAR(40), pFileTimeStamp VARCHAR(40));"
                    sql.CreateNewTable(connProdTable, query8)

                    ''file time stamp
                    Dim filetimestamp As String = File.GetCreationTimeUtc(localAppData + "\" + Mydata.Item("_user_id").ToString + "_" + pID.ToString + ".sjdb").Ticks.ToString
                    ' Sixteen values map by position. The literal '0' lands in pOnlinePlay, Expiry
                    ' in pAlreadyExpired, the file ticks in pTimeStamp and the current ticks in
                    ' pFileTimeStamp. pExpires and pTimeStamp's neighbours follow the column list,
                    ' not the value names.
                    Dim niS = "'" + _data("FName").ToString + "','" + _data("FId").ToString + "','" + _data("reqItem").ToString + "','" + machineIn(2).ToString + "','" + Mydata.Item("_user_id").ToString + "','" + _data("up_bookmark").ToString + "','" + _data("_viewType").ToString + "','" + _sale("TotalValidity").ToString + "','" + _sale("TotalValidityExtnsn").ToString + "','0" + "','" + _sale("LastOnline").ToString + "','" + _data("ComeOnlineAfter").ToString + "','" + _sale("isBlocked").ToString + "','" + _sale("Expiry").ToString + "','" + filetimestamp + "','" + DateTime.UtcNow.Ticks.ToString + "'"
                    ' pAk receives the server's reqItem exactly as received, in Base64.
                    Dim query7 As String = "INSERT INTO productDetails ([pName], [pID],[pAk],[pMachineID], [pUserID], [pUploadBookMark],[pUsageType],[pValidity],[pValidityExtnsn], [pOnlinePlay],[pOnlineDate], [pOnlineAfter], [pBlocked],[pAlreadyExpired],[pTimeStamp] ,[pFileTimeStamp]) VALUES (" + niS + ");"
                    Dim ss1 As Integer = sql.InsertData(query7, connProdTable, Nothing)
                    ''video book mark
                    Dim query9 = "CREATE TABLE If Not EXISTS productVideoMark (vProductID VARCHAR(10), vUserID VARCHAR(10), vFileID VARCHAR(10), vVideoTime VARCHAR(30), vBookmarkText VARCHAR(160), vBookmarkBy VARCHAR(1), vBookmarkDuration VARCHAR(128), vAvail VARCHAR(1), vUploadTimestamp VARCHAR(40), vUploadID VARCHAR(20), vTimestamp VARCHAR(40));"
                    sql.CreateNewTable(connProdTable, query9)

                    ' Page bookmarks use a separate database with the "BBM" suffix, unlike video
                    ' marks, which share the product database.
                    Dim connBBM As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString + "_" + pID.ToString + "BBM", Nothing)
                    ''book mark
                    Dim query10 = "CREATE TABLE If Not EXISTS productBookMark (bProductID VARCHAR(10), bUserID VARCHAR(10), bFileID VARCHAR(10), bPageNum VARCHAR(30), bCommentText VARCHAR(160), bBookmarkBy VARCHAR(1), bLocation VARCHAR(128), bAvail VARCHAR(1), bUploadTimestamp VARCHAR(40), bUploadID VARCHAR(20), bTimestamp VARCHAR(40));"
                    sql.CreateNewTable(connBBM, query10)


                    '' product lectures
                    Dim query11 = "CREATE TABLE If Not EXISTS productLectures (lProductID VARCHAR(10), lUserID VARCHAR(10),lActID VARCHAR(20), lFileID VARCHAR(10), lVideoDuration VARCHAR(30), lPlayedDuration VARCHAR(30), lFileName VARCHAR(80), lMachineID VARCHAR(128),lPlayCount VARCHAR(5), lAvailableViews VARCHAR(20), lPlayExtension VARCHAR(10), lSequence INTEGER(10), lUpdated VARCHAR(40), lAvail VARCHAR(1), lType INTEGER);"
                    sql.CreateNewTable(connProdTable, query11)
                    'Write new lectures
                    For Each st1 In fd("lecs")

                        Dim st = CType(st1, Dictionary(Of String, Object))
                        ' Lecture fields are joined with +, so they must arrive as strings. With a
                        ' number, + on a string tries numeric addition and throws
                        ' InvalidCastException.
                        Dim na As String = "'" + st("IProd") + "','" + productID + "','" + Mydata.Item("_user_id") + "','" + st("IId") + "','" + st("Iduration") + "','" + "0" + "','" + st("IName") + "','" + machineIn(2).ToString + "','" + "0" + "','" + _data("EachView").ToString + "','" + "0" + "','" + st("ISequence") + "','" + st("IAdded") + "','" + st("IAvail") + "','" + st("IType") + "'"

                        Dim lectureQuery As String = "INSERT INTO productLectures ([lProductID], [lActID],[lUserID], [lFileID], [lVideoDuration],[lPlayedDuration], [lFileName], [lMachineID] ,[lPlayCount], [lAvailableViews], [lPlayExtension], [lSequence] , [lUpdated], [lAvail], [lType]) VALUES (" + na + ");"
                        Dim ss7 As Integer = sql.InsertData(lectureQuery, connProdTable, Nothing)
                    Next
                    ''update video events
                    Dim query12 = "CREATE TABLE If Not EXISTS productEvents (vProductID VARCHAR(10), vUserID VARCHAR(10), vFileID VARCHAR(10), vVideoTime VARCHAR(30), vEventType VARCHAR(80), vViewsConsumed VARCHAR(5), vPlaySpeed VARCHAR(5), vTimestamp VARCHAR(40), vTimeSinceLastEvent VARCHAR(20));"
                    sql.CreateNewTable(connProdTable, query12)

                    ''-> update other parties
                    Dim Imgt1 As New Thread(Sub()
                                                Dim WC As New WebClient
                                                Dim newBanner As String = DateTime.Now.Ticks.ToString + Path.GetExtension(fd("_logo"))
                                                Try
                                                    WC.DownloadFile(fd("_logo"), localAppData + "\" + newBanner)
                                                    ' Reached only when DownloadFile succeeds.
                                                    fd("_logo") = newBanner
                                                Catch ex As Exception

                                                End Try
                                                WC.Dispose()

                                                ' Runs whether or not the download succeeded,
                                                ' storing newBanner as logoPath in the user's "ZA"
                                                ' database.
                                                Dim updateT As String = "UPDATE productUsage SET logoPath = '" + newBanner + "' WHERE productCode = '" + pID.ToString.Replace("'", "''") + "' ;"
                                                Dim connNews As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id") & "ZA", Nothing)
                                                Dim newsist As Integer = sql.updateQuery(connNews, updateT, True)
                                            End Sub)
                    Imgt1.Start()

                    ' As in the other handler, the success text is read from "errormsg".
                    Dim msgrec = MessageBox.Show(fd("errormsg"))
                Else


                    Dim msgrec = MessageBox.Show(fd("errormsg"))

                End If

                btnFreeActivate.IsEnabled = True
                ' The window closes after both a 200 reply and a server error. Only failed
                ' validation or an exception keeps it open.
                Me.Close()

            Else
                MessageBox.Show("You must provide activation id and key, and agree to the terms and condition of use")

            End If

        Catch ex As Exception
            Dispatcher.Invoke(Sub() Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString()))

        End Try
        btnFreeCancel.IsEnabled = True
        btnFreeActivate.IsEnabled = True

    End Sub

    ''' <summary>
    ''' Sends the activation request and returns the parsed reply whatever its code. It returns
    ''' Nothing when input is rejected, no connection is reported, or an exception is caught.
    ''' </summary>
    Private Async Function ActivateProduct(productID As String) As Task(Of Dictionary(Of String, Object))

        Dim databack As Dictionary(Of String, Object) = Nothing

        Try

            ' Requires more than three characters after trimming, which is stricter than the
            ' caller's non-empty test. A key of "abc" passes the caller's check but is rejected
            ' here.
            If (freeProductConditions.IsChecked) And (Trim(sharedKey.Text).Length > 3) Then

                Dim reqParam As Dictionary(Of String, String) = New Dictionary(Of String, String)
                reqParam.Add("zaldenix_regID", Trim(Mydata.Item("_user_id")).ToString)
                reqParam.Add("zaldenix_passPin", Trim(Mydata.Item("user_pin")).ToString)
                reqParam.Add("zaldenix_actID", "OPen")
                ' The request uses the pID field, so the caller must assign it before calling.
                reqParam.Add("zaldenix_fileID", Trim(pID).ToString)
                reqParam.Add("zaldenix_keyID", Trim(sharedKey.Text).ToString)
                reqParam("zaldenix_Addr") = "ss"
                reqParam("zaldenix_loation") = "noloc"

                Dim mspit() As String = myClasses.GetWifiMac()
                status.Text = " Checking internet..."

                If mspit(0) Then
                    btnFreeActivate.IsEnabled = False
                    status.Text = "Requesting information..."
                    Dim rrec As String = Await myClasses.activateNewFreeProductfx(reqParam)
                    status.Text = "Data recieved processing, please wait.."
                    databack = myClasses.jsonToDictionary(rrec)
                    ' Both branches return the same dictionary; the only difference is the
                    ' "Updated" status text.
                    If databack("code") = 200 Then
                        status.Text = "Updated"
                        Return databack
                    Else
                        Return databack
                    End If

                Else
                    Dim msgrec = MessageBox.Show("No Internet Please try again")
                End If
            Else
                Dim msgrec = MessageBox.Show("Please enter correct product key, agree to terms of use and press OK")
            End If

        Catch ex As Exception
            Dispatcher.Invoke(Sub() Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString()))

        End Try
        ' Reached on every path that did not return earlier, so it yields Nothing.
        Return databack

    End Function

End Class

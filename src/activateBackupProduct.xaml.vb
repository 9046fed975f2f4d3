' Activates a backup product for the signed-in user from the activation ID and key typed into the
' window. Pressing the activate button first looks the ID up in the user's local SQLite database.
' It then posts the user's credentials with the typed ID and key to a server, and on a 200 reply
' writes the returned bundle, each sub-product and each of their files into bundle_products,
' activeProducts and productFiles. Mydata, filled by the caller, supplies the user's ID, pin and
' mobile number, and the user ID also names the database. Both buttons stay disabled while the
' handler runs and are enabled again once it ends by any branch or the Catch.
Imports System.IO
Imports System.Net.Http
Imports System.Runtime.CompilerServices
Partial Public Class ActivateBackupProduct
    ''' <summary>
    ''' Must hold "userID", "userPin" and "UserMobile" before OK is pressed. A missing key throws
    ''' KeyNotFoundException, which the Catch below logs and shows.
    ''' </summary>
    Public Property Mydata As New Dictionary(Of String, Object)
    ''' <summary>
    ''' One sqlite helper serves the window; every connection, select and insert in
    ''' ActivateProductAsync goes through it.
    ''' </summary>
    Dim sql As New sqlite
    ''' <summary>
    ''' The LocalApplicationData folder joined to folPath with a backslash, worked out once when the
    ''' window is created.
    ''' </summary>
    Dim localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).ToString & "\" & folPath

#Region "Backup fill"
    ''' <summary>
    ''' Opens the purchase page through Process.Start; nothing in this window waits for or reads
    ''' what happens there.
    ''' </summary>
    Private Sub ProceedPurchase_Click(sender As Object, e As RoutedEventArgs) Handles proceedPurchase.Click
        Process.Start("http://shop.example/buy/purchase.php?ic=btn.Tag")
    End Sub
#End Region
    ''' <summary>
    ''' Closing is only possible while closeButton is enabled, and ActivateProductAsync turns it off
    ''' for as long as an activation runs.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As RoutedEventArgs) Handles closeButton.Click
        Close()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so the value stays one SQL string literal when placed between
    ''' quotes, e.g. O'Brien becomes O''Brien. A Nothing value throws NullReferenceException on
    ''' ToString, which ends the activation in the handler's Catch.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' An Async Sub event handler, so any exception has to be caught here; nothing outside can
    ''' observe it. The steps run in a fixed order: local duplicate check, connectivity check,
    ''' server request, then the inserts. Every early stop leaves through Exit Try, so the buttons
    ''' are always enabled again at the end.
    ''' </summary>
    Private Async Sub ActivateProductAsync() Handles activateButton.Click
        Try
            ' Both buttons are turned off before the first Await, so neither a second activation
            ' nor a close can start while the request is pending.
            closeButton.IsEnabled = False
            activateButton.IsEnabled = False
            ' IsChecked is a nullable Boolean; an unchecked or indeterminate box makes the
            ' condition below False or Nothing, and If treats both as not met.
            Dim isPaid = paidProductConditions.IsChecked
            ' And does not short-circuit, so all three parts are evaluated. The ID and key only
            ' count as filled when something is left after trimming, e.g. "   " is rejected.
            If (Not String.IsNullOrEmpty(actID.Text.Trim) And Not String.IsNullOrEmpty(actKey.Text.Trim) And isPaid) Then

                ' The form is built before the local check, but it is only sent if no matching row
                ' exists and the connectivity check passes.
                Dim content As New MultipartFormDataContent()
                ' Trim turns each Mydata value into a string, so numbers stored there are sent as
                ' text. The part names are the server's field names and must stay exactly as
                ' written.
                content.Add(New StringContent(Trim(Mydata("userID")).ToString), "zaldenix_regID")
                content.Add(New StringContent(Trim(Mydata("userPin")).ToString), "zaldenix_passPin")
                content.Add(New StringContent(Trim(Mydata("UserMobile")).ToString), "zaldenix_mobile")
                content.Add(New StringContent(Trim(actID.Text).ToString), "zaldenix_pactId")
                content.Add(New StringContent(Trim(actKey.Text).ToString), "zaldenix_pactKey")

                ' The lookup uses the trimmed ID, as the server receives it.
                Dim query As String = "SELECT ap_id,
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
	                                    ap_deviceID FROM activeProducts WHERE ap_Act_ID = '" & Trim(actID.Text).Replace("'", "''") & "' ;"

                ' The database is chosen by the user ID with "ZA" appended, e.g. user ID 42 opens
                ' the database named 42ZA. The inserts below write to the same database.
                Dim dbConn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                Dim newData = sql.SelectData(query, dbConn)

                ' Status changes made before the first Await replace each other without the UI
                ' thread getting a chance to draw, so mainly "Requesting information..." shows
                ' while the request is pending.
                status.Text = "Checking information..."
                ' The rows written further down store the server's activation ID in ap_Act_ID,
                ' which this lookup compares with the typed ID. Any match stops here, before
                ' anything is sent.
                If newData.Rows.Count > 0 Then
                    MessageBox.Show("The product is already registered by the user.")
                    status.Text = "Product already activated"
                    ' Exit Try jumps past End Try, so the buttons are still enabled again.
                    Exit Try
                End If
                ' Only the first element of the returned value is tested; a false value there
                ' leads to the "No Internet" message and nothing is sent.
                Dim isConnected = myClasses.GetWifiMac()
                status.Text = " Checking internet..."
                If isConnected(0) Then
                    Dim parsedDATAc2

                    status.Text = "Requesting information..."
                    ' The multipart form is posted to weblink with the verify path appended. The
                    ' reply is read by key below, and Await returns control to the UI while the
                    ' request is pending.
                    parsedDATAc2 = Await myClasses.data_with_image(New Uri(weblink + "docs-portal.example/_process/_docs_verify_activate_backup.php"), content)

                    status.Text = "Data recieved processing, please wait.."
                    ' A Nothing response shows a message and ends without sending anything else.
                    If parsedDATAc2 Is Nothing Then
                        status.Text = "No reply from the server"
                        MessageBox.Show("No reply from the server, please try again")
                        Exit Try
                    End If
                    ' Only a code of 200 installs anything; any other code shows the server's
                    ' errormsg text. A reply without a code key ends in the Catch.
                    If parsedDATAc2("code") = 200 Then
                        status.Text = "Parsing data..."
                        status.Text = "Installing...Please wait..."
                        ' Only the first entry of the data array is read as the bundle. Its own
                        ' fields use short keys, and the product fields come from the first
                        ' element of its product array.
                        Dim data = parsedDATAc2("data")(0)


                        Dim pName = data("b")
                        Dim bName = data("n")
                        Dim pID = data("p")
                        Dim adminID = data("o")
                        Dim ap_Act_ID = data("product")(0)("aid")
                        Dim ap_Act_Key = data("product")(0)("ak")
                        Dim ap_Total_Time = data("product")(0)("vt")
                        Dim ap_Total_Count = data("product")(0)("vu")
                        Dim ap_Given_Views = data("product")(0)("v")
                        Dim ap_MasterID = data("product")(0)("mo")
                        Dim ap_isBlocked = data("product")(0)("blokd")
                        Dim ap_Expired = data("product")(0)("ex")
                        Dim addTime = data("product")(0)("add")
                        Dim code = data("cd")
                        Dim aol = data("aol")
                        Dim cam = data("cam")

                        ' A new connection to the same user database is opened for the writes
                        ' instead of reusing the one from the duplicate check.
                        dbConn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                        Dim getAllOldProducts = "SELECT  bp_id,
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
                                bundle_products WHERE 1;"
                        Dim queryResult = sql.SelectData(getAllOldProducts, dbConn)
                        If queryResult.Rows.Count > 0 Then
                            For Each row As DataRow In queryResult.Rows

                            Next
                        End If
                        ' Values are matched to columns by position, with 19 of each, so the
                        ' column list and the VALUES list must change together. The server's cd
                        ' value fills both bp_activation and bp_updated.
                        Dim productINsert = "INSERT INTO bundle_products (  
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
                                ) VALUES(
                                    '" & SqlText(pName) & "' , 
                                    '" & SqlText(Mydata("userID")) & "' , 
                                    '" & SqlText(adminID) & "', 
                                    '" & SqlText(bName) & "',                                       
                                    '" & SqlText(pID) & "',
                                    '" & SqlText(ap_MasterID) & "',
                                    '" & SqlText(addTime) & "',
                                    '" & SqlText(ap_Total_Time) & "',
                                    '" & SqlText(ap_Total_Count) & "',
                                    '" & SqlText(ap_Act_ID) & "',
                                    '" & SqlText(ap_Act_Key) & "',
                                    '" & SqlText(ap_Given_Views) & "',
                                    '" & SqlText(ap_Expired) & "',
                                    '" & SqlText(code) & "', 
                                    '" & SqlText(ap_isBlocked) & "', 
                                    '" & SqlText(aol) & "', 
                                    '" & SqlText(cam) & "',                           
                                    '" & SqlText(deviceID) & "' ,
                                    '" & SqlText(code) & "'
                                );"

                        ' The insert result is only logged; a False result does not stop the
                        ' sub-products and files from being written.
                        Dim bInsertResult = sql.InsertData(productINsert, dbConn, Nothing)
                        If bInsertResult Then
                            Debug.WriteLine("inserted")
                        End If

                        ' Each entry of data("subp") gets one activeProducts row, followed by one
                        ' productFiles row for each of its files. A bundle with 2 sub-products of
                        ' 3 files each writes 1 + 2 + 6 rows.
                        For Each item In data("subp")
                            Debug.WriteLine(item("vname"))

                            Dim getAllOldSubProducts = "SELECT 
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
                                    activeProducts
                                WHERE 1;"
                            Dim queryResult2 = sql.SelectData(getAllOldSubProducts, dbConn)
                            If queryResult2.Rows.Count > 0 Then
                                For Each row As DataRow In queryResult2.Rows

                                Next
                            End If
                            Dim vID = item("vid")
                            Dim subProductName = item("vname")
                            Dim vParent = item("vparent")
                            Dim vOwner = item("vowner")
                            Dim files = item("files")

                            ' 17 columns match 17 values by position. ap_Total_Count gets the
                            ' number of files in the entry, e.g. '3' for three files.
                            ' ap_Given_Views gets the bundle's vu value, ap_Folder is empty,
                            ' ap_isExpanded is '0', and ap_Activated and ap_created both get the
                            ' server's cd value. Every sub-product shares the bundle's activation
                            ' ID and key.
                            Dim activeProductINsert = "INSERT INTO activeProducts (
	                                    ap_pID,
	                                    ap_bundleID,
	                                    ap_userID,
	                                    ap_adminID,
	                                    ap_pName,
	                                    ap_pKey,
                                        ap_Act_ID,
	                                    ap_Act_Key,
	                                    ap_Total_Time,
	                                    ap_Total_Count,
	                                    ap_Given_Views,
                                        ap_isBlocked,
	                                    ap_Folder,
	                                    ap_isExpanded,
	                                    ap_Activated,
	                                    ap_created,
	                                    ap_deviceID

                                ) VALUES(
                                    '" & SqlText(vID) & "' , 
                                    '" & SqlText(pName) & "' , 
                                    '" & SqlText(Mydata("userID")) & "' , 
                                    '" & SqlText(vOwner) & "',  
                                    '" & SqlText(subProductName) & "',  
                                    '" & SqlText(item("e")) & "',
                                    '" & SqlText(ap_Act_ID) & "',
                                    '" & SqlText(ap_Act_Key) & "',
                                    '" & SqlText(item("tt")) & "',
                                    '" & SqlText(files.length) & "',
                                    '" & SqlText(ap_Total_Count) & "',
                                    '" & SqlText(ap_isBlocked) & "',
                                    '', 
                                    '0', 
                                    '" & SqlText(code) & "', 
                                    '" & SqlText(code) & "',                           
                                    '" & SqlText(deviceID) & "'                            
                                );"
                            ' As with the bundle row, a failed insert is only missing from the
                            ' debug output; the loop goes on to the files.
                            Dim result = sql.InsertData(activeProductINsert, dbConn, Nothing)
                            If result Then
                                Debug.WriteLine("inserted")
                            End If

                            ' The files come from the same entry whose count was stored in
                            ' ap_Total_Count above.
                            For Each file In files

                                Dim getAllOldFiles = "SELECT  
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
                                WHERE 1;"
                                Dim queryResult3 = sql.SelectData(getAllOldFiles, dbConn)
                                If queryResult3.Rows.Count > 0 Then
                                    For Each row As DataRow In queryResult3.Rows

                                    Next
                                End If

                                Dim fileID = file("f")
                                Dim fileName = file("n")
                                Dim fileType = file("t")
                                Dim fileDuration = file("d")
                                Dim fileSize = file("s")

                                ' 17 columns match 17 values by position. The watched and extra
                                ' counters and pf_video_time start at '0' and pf_available at '1'.
                                ' pf_pID holds the sub-product's vid and pf_bID holds the bundle's
                                ' b value, which ties each file to the rows written above.
                                ' pf_updated holds Date.Now.Ticks, a count of 100-nanosecond
                                ' intervals, written as text.
                                Dim productFileINsert = "INSERT INTO productFiles (	                                   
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
                                ) VALUES(
                                    '" & SqlText(fileID) & "' , 
                                    '" & SqlText(vID) & "' , 
                                    '" & SqlText(pName) & "' , 
                                    '" & SqlText(Mydata("userID")) & "' , 
                                    '" & SqlText(ap_Act_ID) & "',
                                    '" & SqlText(fileName) & "',
                                    '" & SqlText(vOwner) & "',
                                    '" & SqlText(fileDuration) & "',
                                    '0',  
                                    '0',                                    
                                    '0',
                                    '0',
                                    '" & SqlText(code) & "',
                                    '" & Date.Now.Ticks.ToString & "',
                                    '0',
                                    '1',
                                    '" & SqlText(fileType) & "'                            
                                );"

                                ' The result is only logged, with the file name, when the insert
                                ' succeeds.
                                Dim presult = sql.InsertData(productFileINsert, dbConn, Nothing)
                                If presult Then
                                    Debug.WriteLine("inserted :: " + file("n"))
                                End If

                            Next

                        Next
                        ' A successful install ends here and the buttons are enabled again.
                        status.Text = "Product activated"
                        ' The successful path also leaves through Exit Try so it reaches the
                        ' shared button re-enabling.
                        Exit Try
                    Else
                        ' The server's errormsg is shown both in the status line and in a dialog;
                        ' a reply without that key ends in the Catch instead.
                        status.Text = parsedDATAc2("errormsg")
                        MessageBox.Show(parsedDATAc2("errormsg"))
                    End If

                Else
                    ' Shown when the connectivity check fails; the buttons are enabled again and
                    ' the user can retry.
                    MessageBox.Show("No Internet Please try again")
                End If

            Else
                ' Shown when the ID or key is blank after trimming, or the terms box is not
                ' checked; nothing is queried or sent.
                MessageBox.Show("Please enter correct product key, agree to terms of use and press OK")
            End If

        Catch ex As Exception
            ' Errors go to the console and the user is told. Await resumes this handler on the UI
            ' thread, so Invoke runs the logging synchronously.
            Dispatcher.Invoke(Sub()
                                  ' The method name is lowercased with underscores turned into
                                  ' spaces before the full exception text, e.g. Some_Name becomes
                                  ' some name.
                                  Console.WriteLine((System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower.Replace("_", " ")) + " : " + ex.ToString)
                              End Sub)
            ' The Catch is reached from any step, including a failure partway through the inserts,
            ' after which the rows already written stay in the database.
            status.Text = "Activation failed"
            MessageBox.Show("Activation failed, please try again")
        End Try
        ' Reached after every branch and after the Catch, so the buttons are enabled again.
        activateButton.IsEnabled = True
        ' This runs after every outcome, so the window can always be closed once the handler ends.
        closeButton.IsEnabled = True

    End Sub

End Class

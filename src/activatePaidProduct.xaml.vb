' Redeems a paid-product activation ID and key for the current user and records what the server
' returns in a local SQLite store. The activate handler checks that the terms box is ticked and
' both fields are filled, then rejects an ID that already has a row in activeProducts. It then
' checks connectivity and posts the user's credentials with the typed ID and key as multipart form
' data. On a 200 reply it writes one bundle_products row, one activeProducts row for each "subp"
' entry, and one productFiles row for each file of that entry. Status text and message boxes
' report each stage, and both buttons stay disabled until the handler ends.
Imports System.Net.Http
Imports System.Windows

''' <summary>
''' Code-behind for the activation window; actID, actKey, paidProductConditions, status and the
''' three buttons it uses come from the window's XAML.
''' </summary>
Public Class activatePaidProduct
    ''' <summary>
    ''' The creator must fill this before OK is pressed. The keys userID, userPin and UserMobile are
    ''' read by key, and a missing one throws in the indexer; the Catch below logs and shows that.
    ''' </summary>
    Public Property Mydata As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Every connection in the activate handler is made through this one instance, always with the
    ''' user ID followed by "ZA" as the first argument, so a user's duplicate check and inserts all
    ''' use the same connection name.
    ''' </summary>
    Private sql As New sqlite
    ''' <summary>
    ''' The backslash is added here, so myClasses.folPath is appended as a relative segment under
    ''' the local application data folder.
    ''' </summary>
    Private localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).ToString + "\" & myClasses.folPath

    ''' <summary>
    ''' Opens the purchase page through Process.Start; the whole address, including its query text,
    ''' is a literal, so the same page opens whatever button state there is.
    ''' </summary>
    Private Sub ProceedPurchase_Click(sender As Object, e As RoutedEventArgs) Handles proceedPurchase.Click
        Process.Start("http://shop.example/buy/purchase.php?ic=btn.Tag")
    End Sub

    ''' <summary>
    ''' Has no Handles clause, so it runs only if the XAML wires it to Loaded, and its body is
    ''' empty.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' This button is disabled while an activation is running, so the window cannot be closed
    ''' mid-request.
    ''' </summary>
    Private Sub closeButton_Click(sender As Object, e As RoutedEventArgs) Handles closeButton.Click
        '' to cancel
        Close()
    End Sub

    ''' <summary>
    ''' Doubles each single quote so any value can sit inside a '...' SQL literal, e.g. O'Neil
    ''' becomes O''Neil and is written as 'O''Neil'. A Nothing value throws on ToString, which lands
    ''' in the activate handler's Catch.
    ''' </summary>
    Private Shared Function SqlText(value As Object) As String
        Return value.ToString.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Async Sub bound to the activate button's Click. After the Await the code resumes on the WPF
    ''' UI thread, which is why status and the buttons can be set directly afterwards.
    ''' </summary>
    Private Async Sub ActivateProductAsync() Handles activateButton.Click
        Try
            ' Both buttons are disabled before any check, so a second click cannot start a
            ' parallel activation; the lines after End Try enable them again.
            closeButton.IsEnabled = False

            activateButton.IsEnabled = False
            ' IsChecked is a nullable Boolean. If the box is indeterminate, the And below yields
            ' Nothing, and If treats that as false, so the warning branch runs.
            Dim chk = paidProductConditions.IsChecked
            ' Trim makes a whitespace-only entry count as empty, so "   " in either field gives
            ' the warning instead of a request.
            If Not String.IsNullOrEmpty(actID.Text.Trim) And Not String.IsNullOrEmpty(actKey.Text.Trim) And chk Then
                ' The form is built before the local lookup, but it is only sent if the duplicate
                ' check and the connectivity check both pass.
                Dim content As New MultipartFormDataContent
                ' The three user values and the typed ID and key are trimmed and sent under the
                ' form field names the verification endpoint reads; a missing Mydata key throws
                ' here, before any status text changes.
                content.Add(New StringContent(Trim(Mydata("userID")).ToString), "zaldenix_regID")
                content.Add(New StringContent(Trim(Mydata("userPin")).ToString), "zaldenix_passPin")
                content.Add(New StringContent(Trim(Mydata("UserMobile")).ToString), "zaldenix_mobile")

                content.Add(New StringContent(Trim(actID.Text).ToString), "zaldenix_pactId")
                content.Add(New StringContent(Trim(actKey.Text).ToString), "zaldenix_pactKey")


                ' A local row with this activation ID stops the flow before any network call. The
                ' typed ID, trimmed as the server receives it, goes through SqlText because it is
                ' user input.
                Dim str_query As String = $"SELECT ap_id,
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
	                                    ap_deviceID FROM activeProducts WHERE ap_Act_ID = '{SqlText(Trim(actID.Text))}' ;"
                ' The same per-user connection name is used later for the inserts, so the
                ' duplicate check reads the rows that earlier activations wrote.
                Dim conn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                Dim dt = sql.SelectData(str_query, conn)
                status.Text = "Checking information..."
                ' Exit Try skips the Catch and goes straight to the code after End Try that
                ' enables the buttons again.
                If dt.Rows.Count > 0 Then
                    MessageBox.Show("The product is already registered by the user.")
                    status.Text = "Product already activated"
                    Exit Try
                Else
                    ' Only the first element of the returned value is read, as the internet check;
                    ' a false value leads to the No Internet message.
                    Dim fd = myClasses.GetWifiMac()
                    status.Text = " Checking internet..."

                    If fd(0) Then
                        status.Text = "Requesting information..."

                        ' The reply is typed Object, so every index below is late-bound. A missing
                        ' key or an unexpected shape throws at run time and is reported by the
                        ' Catch.
                        Dim response As Object = Await myClasses.data_with_image(New Uri(myClasses.weblink + "shop.example/_process/_docs_verify_Activate_Paid.php"), content)
                        status.Text = "Data recieved processing, please wait.."

                        If response IsNot Nothing Then
                            ' Any code other than 200 takes the Else branch and shows the server's
                            ' errormsg text.
                            If response("code") = 200 Then
                                status.Text = "Parsing data..."

                                status.Text = "Installing...Please wait..."
                                ' Only the first element of "data" is used; its b, n, p and o
                                ' fields become the bundle ID, name, paid flag and owner.
                                Dim s = response("data")(0)
                                Dim bundleID = s("b")
                                Dim bundleName = s("n")
                                Dim bundlePaid = s("p")
                                Dim adminID = s("o")

                                ' Only the first element of the product array is read. Its ID,
                                ' key, validity, user, views, online, blocked, expired and
                                ' activation values apply to every row written below.
                                Dim actID = s("product")(0)("aid")
                                Dim actKey = s("product")(0)("ak")
                                Dim validity = s("product")(0)("vt")
                                Dim adminName = s("product")(0)("vu")
                                Dim views = s("product")(0)("v")
                                Dim online = s("product")(0)("mo")
                                Dim blocked = s("product")(0)("blokd")
                                Dim expired = s("product")(0)("ex")
                                Dim activation = s("product")(0)("add")

                                Dim cd = s("cd")
                                Dim AoL = s("aol")
                                Dim cam = s("cam")

                                ' A fresh connection replaces the one used for the duplicate check
                                ' before the writes begin.
                                conn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                                Dim str_query_bundles = $"SELECT  bp_id,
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
                                Dim dt_bp = sql.SelectData(str_query_bundles, conn)
                                If dt_bp.Rows.Count > 0 Then
                                    For Each rowNew As DataRow In dt_bp.Rows
                                    Next
                                End If
                                ' Values are positional, so they must stay in the same order as
                                ' the column list, and every value goes in as a quoted text
                                ' literal. Some columns take fields whose names differ:
                                ' bp_offline_time gets "mo", bp_offline_alloted gets "add",
                                ' bp_vtype gets "vt", bp_views gets "vu", bp_validity gets "v",
                                ' and both bp_activation and bp_updated get "cd".
                                Dim str_insert_bundle = $"INSERT INTO bundle_products (  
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
                                    '{SqlText(bundleID)}' , 
                                    '{SqlText(Mydata("userID"))}' , 
                                    '{SqlText(adminID)}', 
                                    '{SqlText(bundleName)}',                                       
                                    '{SqlText(bundlePaid)}',
                                    '{SqlText(online)}',
                                    '{SqlText(activation)}',
                                    '{SqlText(validity)}',
                                    '{SqlText(adminName)}',
                                    '{SqlText(actID)}',
                                    '{SqlText(actKey)}',
                                    '{SqlText(views)}',
                                    '{SqlText(expired)}',
                                    '{SqlText(cd)}', 
                                    '{SqlText(blocked)}', 
                                    '{SqlText(AoL)}', 
                                    '{SqlText(cam)}',                           
                                    '{SqlText(myClasses.deviceID)}' ,
                                    '{SqlText(cd)}'
                                );"
                                ' A false result only skips the debug line; the flow continues to
                                ' the sub-product rows either way.
                                If sql.InsertData(str_insert_bundle, conn, Nothing) Then
                                    Debug.WriteLine("inserted")
                                End If

                                ' Each "subp" entry becomes one activeProducts row, followed by
                                ' its files. For example, two entries holding 3 and 1 files give 2
                                ' product rows and 4 file rows.
                                For Each objA In s("subp")
                                    Debug.WriteLine(objA("vname"))
                                    Dim st_qry As String = $"SELECT 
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
                                    Dim dt_new = sql.SelectData(st_qry, conn)
                                    If dt_new.Rows.Count > 0 Then
                                        For Each row As DataRow In dt_new.Rows
                                        Next
                                    End If
                                    ' vid, vname and vowner feed both the product row and each of
                                    ' its file rows.
                                    Dim parentProduct = objA("vid")
                                    Dim parentName = objA("vname")
                                    Dim parentBid = objA("vparent")
                                    Dim parentAd = objA("vowner")
                                    Dim pfiles = objA("files")
                                    ' Every sub-product row gets the same activation ID and key.
                                    ' That is why the ap_Act_ID lookup at the top of the handler
                                    ' finds these rows and stops a second activation of the same
                                    ' ID. ap_Total_Count is the number of files in the entry,
                                    ' ap_Given_Views takes "vu", ap_Folder is left empty, and
                                    ' ap_isExpanded starts at 0.
                                    Dim str_insert As String = $"INSERT INTO activeProducts (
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
                                    '{SqlText(parentProduct)}' , 
                                    '{SqlText(bundleID)}' , 
                                    '{SqlText(Mydata("userID"))}' , 
                                    '{SqlText(parentAd)}',  
                                    '{SqlText(parentName)}',  
                                    '{SqlText(objA("e"))}',
                                    '{SqlText(actID)}',
                                    '{SqlText(actKey)}',
                                    '{SqlText(objA("tt"))}',
                                    '{SqlText(pfiles.length)}',
                                    '{SqlText(adminName)}',
                                    '{SqlText(blocked)}',
                                    '', 
                                    '0', 
                                    '{SqlText(cd)}', 
                                    '{SqlText(cd)}',                           
                                    '{SqlText(myClasses.deviceID)}'                            
                                );"
                                    ' As with the bundle row, a failed insert is not reported to
                                    ' the user, and the file loop still runs.
                                    If sql.InsertData(str_insert, conn, Nothing) Then
                                        Debug.WriteLine("inserted")
                                    End If

                                    ' One productFiles row per entry of this sub-product's "files"
                                    ' array, tied to it through pf_pID and to the bundle through
                                    ' pf_bID.
                                    For Each objF In pfiles
                                        Dim fselect As String = $"SELECT  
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
                                WHERE 1 ;"
                                        Dim dt_files As DataTable = sql.SelectData(fselect, conn)
                                        If dt_files.Rows.Count > 0 Then
                                            For Each rowf As DataRow In dt_files.Rows
                                            Next
                                        End If
                                        Dim fileID = objF("f")
                                        Dim fileName = objF("n")
                                        Dim filetype = objF("t")
                                        Dim fileTime = objF("d")
                                        Dim fileSize = objF("s")

                                        ' The watched and extra counters and pf_video_time start
                                        ' at 0, and pf_available starts at 1. pf_MasterID takes
                                        ' the sub-product owner, pf_created takes the server's
                                        ' "cd" value, and pf_updated takes DateTime.Now.Ticks, the
                                        ' count of 100-nanosecond intervals of local time since
                                        ' year 1, written as text.
                                        Dim str_fileInsert As String = $"INSERT INTO productFiles (	                                   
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
                                    '{SqlText(fileID)}' , 
                                    '{SqlText(parentProduct)}' , 
                                    '{SqlText(bundleID)}' , 
                                    '{SqlText(Mydata("userID"))}' , 
                                    '{SqlText(actID)}',
                                    '{SqlText(fileName)}',
                                    '{SqlText(parentAd)}',
                                    '{SqlText(fileTime)}',
                                    '0',  
                                    '0',                                    
                                    '0',
                                    '0',
                                    '{SqlText(cd)}',
                                    '{DateTime.Now.Ticks.ToString}',
                                    '0',
                                    '1',
                                    '{SqlText(filetype)}'                            
                                );"
                                        ' The file name comes from the late-bound reply, so the +
                                        ' joins it to the literal at run time.
                                        If sql.InsertData(str_fileInsert, conn, Nothing) Then
                                            Debug.WriteLine("inserted :: " + objF("n"))
                                        End If
                                    Next
                                Next

                                ' Success ends here without closing the window, and the buttons
                                ' are enabled again.
                                status.Text = "Product activated"
                                ' Leaves before the Else branches, so the success status is not
                                ' replaced.
                                Exit Try
                            Else
                                ' The server's own message is shown both in the status line and in
                                ' a message box; the flow then falls through to enable the buttons
                                ' again.
                                status.Text = response("errormsg")
                                MessageBox.Show(response("errormsg"))
                            End If
                        Else
                            ' A Nothing reply from the post lands here, with its own status text,
                            ' and Exit Try skips to enabling the buttons again.
                            status.Text = "No reply from the server"
                            MessageBox.Show("No reply from the server, please try again")
                            Exit Try
                        End If
                    Else
                        ' The status line keeps its "Checking internet..." text, because only the
                        ' message box reports this case.
                        MessageBox.Show("No Internet Please try again")

                    End If
                End If

            Else
                ' Shown when either field is blank or the terms box is not ticked; no database or
                ' network call has been made at this point.
                MessageBox.Show("Please enter correct product key, agree to terms of use and press OK")
            End If
        Catch ex As Exception
            ' Errors are written to the console and the user is told.
            Dispatcher.Invoke(Sub() Console.WriteLine(Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString()))
            ' Overwrites whatever stage text was showing, so the status line no longer tells at
            ' which step the failure happened.
            status.Text = "Activation failed"
            MessageBox.Show("Activation failed, please try again")
        End Try

        ' Reached after every branch and after the Catch, so the buttons are enabled again.
        activateButton.IsEnabled = True
        closeButton.IsEnabled = True


    End Sub
End Class

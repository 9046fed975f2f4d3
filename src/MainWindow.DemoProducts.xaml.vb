' Loads the demo or free product list for the signed-in user when one of two buttons is clicked,
' chosen by the button's Tag (1 for demo, 0 for free). The handler posts the user's credentials
' and the product type to the portal's free-products endpoint. It then mirrors the first returned
' bundle into the local SQLite tables bundle_products, activeProducts and productFiles. Before
' writing, it marks the user's unpaid bundles unavailable, and for an already stored bundle also
' its files, then re-marks those present in the reply as available, so entries the server no
' longer returns stay hidden. Finally it passes the chosen control to listPaidProducts and
' collapses the progress indicator.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SQLite
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions.Regex
Imports Newtonsoft
Imports BoxedAppSDK
Imports System.Drawing.Image
Imports System.Device.Location
Imports Microsoft.Maps.MapControl
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FileSystem
Imports Microsoft.VisualBasic.Strings

Imports System.Drawing
Imports System.ServiceProcess
Imports System.Net.Mail
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography.SHA256
Imports Microsoft.VisualBasic
Imports Microsoft.Win32
Imports Newtonsoft.Json
Imports QRCoder
Imports System.Drawing.Imaging
Imports vb = Microsoft.VisualBasic
Imports System.Windows.Threading
Imports System.Web
Imports System.Net.Http
Imports System.Net.Http.Headers
Partial Public Class MainWindow
    Inherits System.Windows.Window


    ''' <summary>
    ''' Runs as an Async Sub event handler, so no caller awaits it and every failure has to be
    ''' handled inside, which the Try block does. The sender's Tag text both selects the product
    ''' kind and serves as the dictionary key used further down.
    ''' </summary>
    Private Async Sub fxloadDemoProducts(sender As Object, e As RoutedEventArgs)

        ' load Demo Producct
        Try
            ' Holds a single entry, keyed by the Tag text, whose value is the control for the
            ' chosen product kind; the lookups below use the same text as the key.
            Dim postData As New Dictionary(Of String, Object)

            ' Int turns the Tag text into a number and drops any fraction, so "1" takes the demo
            ' branch and "0" the free one. Any other number adds nothing, and the lookup on the
            ' following If then throws, ending in the Catch with the generic message; non-numeric
            ' text already throws here.
            Select Case Int(sender.Tag.ToString())
                Case 1
                    postData.Add("1", myDemoProducts)
                    ' The load button hides and the reload button shows before any network call,
                    ' so the buttons stay swapped even if the fetch later fails.
                    btn_loadDemoProducts.Visibility = Windows.Visibility.Collapsed
                    btn_reloadDemoProduct.Visibility = Windows.Visibility.Visible
                Case 0
                    postData.Add("0", myFreeProducts)
                    btn_loadFreeProducts.Visibility = Windows.Visibility.Collapsed
                    btn_reloadFreeProduct.Visibility = Windows.Visibility.Visible

            End Select
            ' The server is contacted only when the chosen control's Tag is Nothing; otherwise the
            ' handler does nothing more than collapse the progress indicator at the end, and
            ' listPaidProducts is not called.
            If postData.Item(sender.Tag.ToString()).Tag Is Nothing Then
                '**************************Get Free Product From server ***********************************

                Dim cnt As New MultipartFormDataContent
                ' Four form fields go to the endpoint: the trimmed user ID, PIN and mobile number
                ' from Mydata, plus the raw Tag text as the product type.
                cnt.Add(New StringContent(Trim(Mydata("userID")).ToString), "zaldenix_regID")
                cnt.Add(New StringContent(Trim(Mydata("userPin")).ToString), "zaldenix_passPin")
                cnt.Add(New StringContent(Trim(Mydata("UserMobile")).ToString), "zaldenix_mobile")
                cnt.Add(New StringContent(sender.Tag.ToString()), "zaldenix_productType")
                ' The first element of the array from GetWifiMac gates the request. When it is
                ' false, the fetch and all database work are skipped, but the control is still
                ' handed to listPaidProducts below.
                Dim mywifi() = GetWifiMac()
                If (mywifi(0)) Then
                    myProgressProductLoading.Visibility = Windows.Visibility.Visible

                    ' The address is weblink with the path appended directly, so weblink must end
                    ' where the path can follow without a separator being added.
                    Dim updateProductURL As New Uri(weblink + "portal.example/_process/_docs_verify_free_products.php")
                    ' data_with_image posts the multipart body and yields the reply, which is read
                    ' below by the keys "code" and "data"; Nothing is treated as no data fetched.
                    Dim result = Await myClasses.data_with_image(updateProductURL, cnt)
                    ' Exit Sub skips everything after it, including the final line that collapses
                    ' the indicator and the call to listPaidProducts, so the indicator is
                    ' collapsed here first.
                    If result Is Nothing Then
                        MessageBox.Show("No data fetched.")
                        myProgressProductLoading.Visibility = Windows.Visibility.Collapsed
                        Exit Sub
                    Else
                        Dim Conn As SQLiteConnection
                        ' The local database connection is named by the user ID with "ZA"
                        ' appended; the second connection below uses the same name.
                        Conn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                        Dim sqlQuery As String
                        ' Hides every unpaid, currently available bundle of this user before the
                        ' reply is examined. This runs even when the reply code is not 200, in
                        ' which case all those bundles stay hidden.
                        sqlQuery = "UPDATE bundle_products SET bp_avail ='0'
                                        WHERE
	                                        bp_uID = '" & SqlText(Mydata("userID")) & "' AND 
                                            bp_isPaid = '0' AND 
                                            bp_avail ='1' ;"
                        If sql.updateQuery(Conn, sqlQuery, False) <> 0 Then


                        End If
                        ' Only a reply code of 200 leads to further writes; any other code leaves
                        ' just the reset above in effect.
                        If result("code") = 200 Then
                            ' Only the first element of data is read, and below only the first
                            ' element of its product array; any further entries in either array
                            ' are ignored.
                            Dim product = result("data")(0)
                            Dim bundleID = product("b")
                            Dim pName = product("n")
                            Dim price = product("p")
                            Dim adminUserID = product("o")


                            Dim actID = product("product")(0)("aid")
                            Dim actKey = product("product")(0)("ak")
                            Dim vtype = product("product")(0)("vt")
                            Dim actSalePrice = product("product")(0)("vu")
                            Dim actMrp = product("product")(0)("v")
                            Dim actValidityMonths = product("product")(0)("mo")
                            Dim expired = product("product")(0)("blokd")
                            Dim ex = product("product")(0)("ex")
                            Dim actADDTime = product("product")(0)("add")
                            ' blocked, read from key cd, is written into several different columns
                            ' by the inserts below.
                            Dim blocked = product("cd")
                            Dim activation = product("aol")
                            Dim onlinePurchaseTime = product("cam")


                            ' Conn is replaced by a fresh connection under the same name before
                            ' the bundle lookup.
                            Conn = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)
                            ' The existing-bundle check matches bp_adminID against customID, a
                            ' value from outside this method, while the insert further down stores
                            ' adminUserID from the reply in that column, so a stored row is found
                            ' again only when those two agree.
                            Dim sqbitem = "SELECT  bp_id,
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
                                bundle_products WHERE bp_bID = '" & SqlText(bundleID) & "' AND bp_actID = '" & SqlText(actID) & "' AND bp_adminID = '" & SqlText(customID) & "';"

                            Dim ddf As DataTable = sql.SelectData(sqbitem, Conn)

                            ' Existing bundle: its row is made available again, undoing the reset
                            ' above for this bundle only, and all its files are marked unavailable
                            ' so the file loop can re-enable just the ones still in the reply.
                            If ddf.Rows.Count > 0 Then
                                sqlQuery = "UPDATE bundle_products SET bp_avail ='1'
                                        WHERE                                         
	                                        bp_bID = '" & SqlText(bundleID) & "' AND 
	                                        bp_uID = '" & SqlText(Mydata("userID")) & "' AND 
                                            bp_actID = '" & SqlText(actID) & "' AND 
                                            bp_avail ='0' ;"

                                If sql.updateQuery(Conn, sqlQuery, False) <> 0 Then


                                End If
                                ' Example: if the bundle holds files A, B and C and the reply
                                ' lists only A and B, this sets all three to 0 and the file loop
                                ' sets A and B back to 1, leaving C hidden.
                                sqlQuery = "UPDATE productFiles SET pf_available ='0'
                                        WHERE                                         
	                                        pf_bID= '" & SqlText(bundleID) & "' AND 
	                                        pf_uID= '" & SqlText(Mydata("userID")) & "' AND 
                                            pf_Act_ID= '" & SqlText(actID) & "' AND 
                                            pf_available ='1' ;"

                                If sql.updateQuery(Conn, sqlQuery, False) <> 0 Then


                                End If
                            Else

                                ' New bundle: values are matched to the column list by position,
                                ' so a change to one list must be mirrored in the other. bp_avail
                                ' is not among the columns set here, and deviceID comes from
                                ' outside this method.
                                Dim sqlCmd As String = "INSERT INTO bundle_products (  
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
                                    '" & SqlText(bundleID) & "' , 
                                    '" & SqlText(Mydata("userID")) & "' , 
                                    '" & SqlText(adminUserID) & "', 
                                    '" & SqlText(pName) & "',                                       
                                    '" & SqlText(price) & "',
                                    '" & SqlText(actValidityMonths) & "',
                                    '" & SqlText(actADDTime) & "',
                                    '" & SqlText(vtype) & "',
                                    '" & SqlText(actSalePrice) & "',
                                    '" & SqlText(actID) & "',
                                    '" & SqlText(actKey) & "',
                                    '" & SqlText(actMrp) & "',
                                    '" & SqlText(ex) & "',
                                    '" & SqlText(blocked) & "', 
                                    '" & SqlText(expired) & "', 
                                    '" & SqlText(activation) & "', 
                                    '" & SqlText(onlinePurchaseTime) & "',                           
                                    '" & SqlText(deviceID) & "' ,
                                    '" & SqlText(blocked) & "'
                                );"
                                If sql.InsertData(sqlCmd, Conn, Nothing) <> 0 Then

                                End If


                            End If

                            ' bundle products 

                            For Each bundlePR In product("subp")

                                ' Each entry of subp becomes at most one activeProducts row, and
                                ' its files array feeds productFiles; the owner read here is
                                ' stored as the product's admin ID and as each file's master ID.
                                Dim projectId = bundlePR("vid")
                                Dim project_Name = bundlePR("vname")
                                Dim projectParentId = bundlePR("vparent")
                                Dim projectOwner = bundlePR("vowner")
                                Dim files = bundlePR("files")

                                ' The lookup key combines product, bundle, user, activation ID and
                                ' owner, so the same product under another bundle or activation
                                ' gets its own row.
                                sqbitem = "SELECT 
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
                                WHERE   ap_pID = '" & SqlText(projectId) & "' AND 
	                                    ap_bundleID = '" & SqlText(bundleID) & "' AND
	                                    ap_userID = '" & SqlText(Mydata("userID")) & "' AND
                                        ap_Act_ID = '" & SqlText(actID) & "' AND
	                                    ap_adminID  = '" & SqlText(projectOwner) & "' ;"

                                ddf = sql.SelectData(sqbitem, Conn)

                                ' An existing row is left untouched, so its stored totals and
                                ' flags are not refreshed from the reply; only a missing row is
                                ' inserted.
                                If ddf.Rows.Count > 0 Then


                                Else
                                    ' ap_Total_Count receives the length of the files array,
                                    ' ap_Folder is stored empty and ap_isExpanded as 0. As above,
                                    ' values line up with the columns by position.
                                    Dim sqlCmd As String = "INSERT INTO activeProducts (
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
                                    '" & SqlText(projectId) & "' , 
                                    '" & SqlText(bundleID) & "' , 
                                    '" & SqlText(Mydata("userID")) & "' , 
                                    '" & SqlText(projectOwner) & "',  
                                    '" & SqlText(project_Name) & "',  
                                    '" & SqlText(bundlePR("e")) & "',
                                    '" & SqlText(actID) & "',
                                    '" & SqlText(actKey) & "',
                                    '" & SqlText(bundlePR("tt")) & "',
                                    '" & SqlText(files.length) & "',
                                    '" & SqlText(actSalePrice) & "',
                                    '" & SqlText(expired) & "',
                                    '', 
                                    '0', 
                                    '" & SqlText(blocked) & "', 
                                    '" & SqlText(blocked) & "',                           
                                    '" & SqlText(deviceID) & "'                            
                                );"
                                    If sql.InsertData(sqlCmd, Conn, Nothing) <> 0 Then

                                    End If
                                End If

                                ' Each file is matched on file, product, bundle, user and
                                ' activation IDs, the same key the update in the next branch uses.
                                For Each pfile In files
                                    Dim fID = pfile("f")
                                    Dim fName = pfile("n")
                                    Dim mimeType = pfile("t")
                                    Dim duration = pfile("d")
                                    Dim size = pfile("s")

                                    sqbitem = "SELECT  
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
                                WHERE
                                    pf_fID = '" & SqlText(fID) & "' AND 
	                                pf_pID= '" & SqlText(projectId) & "' AND 
	                                pf_bID= '" & SqlText(bundleID) & "' AND 
	                                pf_uID= '" & SqlText(Mydata("userID")) & "' AND 
                                    pf_Act_ID= '" & SqlText(actID) & "' ;"
                                    ddf = sql.SelectData(sqbitem, Conn)
                                    ' A file already stored is switched back to available; the
                                    ' pf_available = 0 condition means rows that are already 1 are
                                    ' not touched.
                                    If ddf.Rows.Count > 0 Then
                                        sqlQuery = "UPDATE productFiles SET pf_available ='1' " &
                                           "                                             
                                        WHERE
                                            pf_fID = '" & SqlText(fID) & "' AND 
	                                        pf_pID= '" & SqlText(projectId) & "' AND 
	                                        pf_bID= '" & SqlText(bundleID) & "' AND 
	                                        pf_uID= '" & SqlText(Mydata("userID")) & "' AND 
                                            pf_Act_ID= '" & SqlText(actID) & "' AND 
                                            pf_available ='0' ;"

                                        If sql.updateQuery(Conn, sqlQuery, False) <> 0 Then

                                        End If

                                    Else

                                        ' New files start available, with watched time, watched
                                        ' views, extra time, extra views and video time all 0;
                                        ' pf_updated gets DateTime.Now.Ticks, the local time as a
                                        ' count of 100-nanosecond intervals, stored as text.
                                        Dim sqlCmd As String = "INSERT INTO productFiles (	                                   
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
                                            '" & SqlText(fID) & "' , 
                                            '" & SqlText(projectId) & "' , 
                                            '" & SqlText(bundleID) & "' , 
                                            '" & SqlText(Mydata("userID")) & "' , 
                                            '" & SqlText(actID) & "',
                                            '" & SqlText(fName) & "',
                                            '" & SqlText(projectOwner) & "',
                                            '" & SqlText(duration) & "',
                                            '0',
                                            '0',
                                            '0',
                                            '0',
                                            '" & SqlText(blocked) & "',
                                            '" & DateTime.Now.Ticks.ToString() & "',
                                            '0',
                                            '1',
                                            '" & SqlText(mimeType) & "'
                                        );"

                                        If sql.InsertData(sqlCmd, Conn, Nothing) <> 0 Then

                                        End If

                                    End If


                                Next
                            Next

                        End If
                    End If

                End If

                ' Sets the chosen control's Tag to Nothing, which it already was for this branch
                ' to run; the call that follows receives the one-entry dictionary built at the
                ' top.
                postData(sender.Tag.ToString()).Tag = Nothing
                listPaidProducts(postData)
            End If
        Catch exc As Exception
            ' Any failure in parsing, SQL or the network ends here with a message. Rows written
            ' before the failure stay in the database.
            Me.Dispatcher.Invoke(Sub()
                                     ' Dispatcher.Invoke runs the message on the window's UI
                                     ' thread; after an Await the handler normally resumes on that
                                     ' thread already, so the call then runs at once.
                                     MessageBox.Show("Unable to load the products. Please try again.")
                                 End Sub)
        End Try
        ' Reached after normal completion and after the Catch, but not after the Exit Sub above,
        ' which collapses the indicator on its own.
        myProgressProductLoading.Visibility = Windows.Visibility.Collapsed
    End Sub


End Class

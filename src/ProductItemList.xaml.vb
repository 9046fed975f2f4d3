Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Imaging
Imports System.Web.Script.Serialization
Imports System.Data.SQLite
''' <summary>
''' A window that lists one product's available lectures for the current user with checkboxes. It
''' lets the user save a request for extra views in a local log database and send it to a remote
''' service. It also lists earlier requests, each with a button that fetches the granted views and
''' writes them into the local databases.
''' </summary>
Public Class ProductItemList

    ''' <summary>
    ''' Must be set before the window loads: "ProdID" is read as a DataRow, and "_user_id" filters
    ''' every query and forms part of every database name used here.
    ''' </summary>
    Public Property Mydata As Dictionary(Of String, Object)
    ''' <summary>
    ''' Taken from Mydata("ProdID") on load; its productActID and productCode columns filter the
    ''' queries, and productCode also picks the per-product database.
    ''' </summary>
    Public Property mydataRow As DataRow 'Represents one row of data in a DataTable

    ''' <summary>
    ''' Helper created in Window_Loaded, so every other handler assumes the window has already
    ''' loaded.
    ''' </summary>
    Dim sql As sqlite
    ''' <summary>
    ''' Bitmaps are built once in the constructor and shared by every list row as its Type icon: the
    ''' files image for lType 0, the film image for any other type.
    ''' </summary>
    Dim ImagFileVideo
    Dim ImagFiles

    Public Sub New()
        ImagFileVideo = New BitmapImage(New Uri("./images/film.png", UriKind.Relative))
        ImagFiles = New BitmapImage(New Uri("./images/files-empty.png", UriKind.Relative))
        Me.InitializeComponent()
    End Sub

    ''' <summary>
    ''' The order matters: mydataRow and sql must exist before listFill and SentRequests run their
    ''' queries.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        mydataRow = Mydata.Item("ProdID")
        sql = New sqlite()
        listFill(False)
        SentRequests()
    End Sub

    ''' <summary>
    ''' Rebuilds the whole lecture list with every item checked or unchecked to match the box, then
    ''' reuses selButton_Click to refresh the summary text and the box state.
    ''' </summary>
    Private Sub selAll_Click(sender As Object, e As RoutedEventArgs)
        If selAll.IsChecked Then
            listFill(True)
        Else
            listFill(False)
        End If
        selButton_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a '...' SQL literal, e.g. O'Neil becomes
    ''' O''Neil; Convert.ToString turns Nothing into an empty string.
    ''' </summary>
    Private Shared Function sqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Reads every request this user has in the "_log" database, then checks which of each
    ''' request's asked lectures are still available in the per-product database. A request becomes
    ''' a list row only if at least one of its lectures is found.
    ''' </summary>
    Private Sub SentRequests()
        Dim srp As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_log", Nothing)
        ' Creating the table first lets a fresh log database answer the SELECT below with zero
        ' rows; rApproved and rAvailed default to 0.
        sql.CreateNewTable(srp, "CREATE TABLE IF NOT EXISTS topUpViewRequests (rUserID VARCHAR(20), rActID VARCHAR(20), rLectAsk TEXT, rLectAskViews VARCHAR(10), rCreated VARCHAR(20), rLectGiven TEXT, rLectGivenViews VARCHAR(10), rApproved INTEGER NOT NULL DEFAULT 0, rAvailed INTEGER NOT NULL DEFAULT 0, rUid VARCHAR(40));")
        Dim uniqueT As String = DateTime.Now.Ticks.ToString()
        Dim getData As String = "SELECT rUserID ,rActID ,rLectAsk ,rLectAskViews,rCreated,rLectGiven, rLectGivenViews,rApproved, rAvailed, rUid FROM topUpViewRequests WHERE rUserID = '" + Mydata.Item("_user_id").ToString() + "' ;"
        Dim requests As DataTable = sql.SelectData(getData, srp)
        Dim requestNumber As Integer = 0

        ' From here srp points at the per-product database, so the lecture lookups below run
        ' there, not in the log database.
        srp = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_" + mydataRow.Item("productCode").ToString(), Nothing)
        If (requests.Rows.Count > 0) Then
            ' The list is cleared only when requests exist; with zero rows the previous items stay
            ' on screen.
            listActiveRequest.Items.Clear()
            For Each row In requests.Rows
                ' rLectAsk holds the JSON written by sendRequest_Click, keyed "0", "1", ... with
                ' file IDs as values.
                Dim lectures As Dictionary(Of String, Object) = myClasses.jsonToDictionary(row("rLectAsk"))
                Dim foundCount As Integer = 0
                Dim fileIds As String = ""
                For Each lec As KeyValuePair(Of String, Object) In lectures
                    ' LIMIT 1 adds at most one match per asked ID. With asked {"0":"A","1":"B"}
                    ' and only B still available, fileIds becomes "B" and foundCount becomes 1.
                    Dim getln As String = "SELECT  lProductID, lUserID,lActID, lFileID, lVideoDuration, lFileName, lMachineID ,lPlayCount, lAvailableViews, lPlayExtension, lSequence , lUpdated, lAvail, lType FROM productLectures WHERE lFileID = '" + lec.Value.ToString().Trim() & "' AND lAvail = 1 AND lUserID = '" + Mydata.Item("_user_id") + "' LIMIT 1 ;"
                    Dim lectt As DataTable = sql.SelectData(getln, srp)
                    If lectt.Rows.Count > 0 Then
                        For Each lct As Object In lectt.Rows
                            Dim sele As New ListViewItem()
                            If foundCount > 0 Then
                                fileIds = fileIds + ", " + lct.item("lFileID").ToString()
                            Else
                                fileIds = lct.item("lFileID").ToString()
                            End If
                            foundCount += 1
                        Next
                    End If
                Next
                If foundCount > 0 Then
                    ' SN counts only the requests that are shown, so skipping a request leaves no
                    ' gap in the numbering.
                    requestNumber += 1
                    Dim add As New requestItems()
                    add.SN = requestNumber
                    add.reqLectures = fileIds
                    add.reqViews = row.Item("rLectAskViews")
                    add.reqDate = row.Item("rCreated")
                    add.givenLectures = row.Item("rLectGiven")
                    add.givenViews = row.Item("rLectGivenViews")
                    add.givenDate = row.Item("rLectGivenViews")
                    add.availed = row.Item("rAvailed")
                    add.availedDate = row.Item("rAvailed")
                    ' rUid identifies the request; requestCheckButton_Click uses the clicked
                    ' button's Tag as this id in its queries and remote call.
                    add.buttonRequest = row.Item("rUid")
                    ' A non-zero rAvailed disables the button, so a request whose views were
                    ' already applied cannot be fetched again.
                    add.buttonRequestEnabled = If(row.Item("rAvailed"), False, True)
                    listActiveRequest.Items.Add(add)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Sets the window title from the productUsage row in the "ZA" database. Then loads this
    ''' product's available lectures, ordered by sequence and then type. Each rebuild replaces any
    ''' per-item selections with checkAll.
    ''' </summary>
    Private Sub listFill(Optional ByVal checkAll As Boolean = False)
        Dim getData As String = "SELECT [productID],[productName],[productCode],[productActID],[productUserID],[productPath],[isExpanded],[productAuthor] ,[isExpired],[created] FROM productUsage WHERE productActID = '" + mydataRow.Item("productActID").ToString() + "' AND productCode = '" + mydataRow.Item("productCode").ToString() + "' AND productUserID = '" & Mydata.Item("_user_id") & "' LIMIT 1 ;"
        Dim rcon As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id") & "ZA", Nothing)
        Dim pds As DataTable = sql.SelectData(getData, rcon)
        ' With LIMIT 1 there is at most one row; if none matches, the title stays as it was.
        If (pds.Rows.Count > 0) Then
            For Each prd In pds.Rows
                Me.Title = prd("productName")
            Next
        End If

        ''get lectures
        Dim lecN As String = "SELECT lProductID, lUserID, lActID, lFileID, lVideoDuration, lFileName, lMachineID ,lPlayCount, lAvailableViews, lPlayExtension, lSequence , lUpdated, lAvail, lType FROM productLectures WHERE lAvail = 1 AND lUserID = '" + Mydata.Item("_user_id") + "' AND lActID = '" & mydataRow.Item("productActID").ToString() & "' ORDER BY lSequence ASC , lType ASC ;"
        Dim lecRC As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_" + mydataRow.Item("productCode").ToString(), Nothing)
        Dim lecR As DataTable = sql.SelectData(lecN, lecRC)
        If (lecR.Rows.Count > 0) Then
            Dim cid As Integer = 0
            ' Cleared only when lectures are found; an empty result leaves the old items in place.
            listActiveProducts.Items.Clear()
            For Each ct As DataRow In lecR.Rows
                cid += 1
                Dim selec = New showItems()
                selec.SN = cid
                selec.Lecture_Name = ct.Item("lFileName")
                selec.File_ID = ct.Item("lFileID")
                selec.Duration = ct.Item("lVideoDuration")
                ' Play_Count is available views plus extension, e.g. 3 + 2 = 5. Available_Views
                ' adds the absolute extension and play count, so with lPlayCount 4 it is 3 + 2 + 4
                ' = 9.
                selec.Play_Count = Int(ct.Item("lAvailableViews")) + Int(ct.Item("lPlayExtension"))
                selec.Available_Views = Int(ct.Item("lAvailableViews")) + Math.Abs(Int(ct.Item("lPlayExtension"))) + Math.Abs(Int(ct.Item("lPlayCount")))
                selec.PlayExtension = ct.Item("lPlayExtension")
                selec.Sequence = ct.Item("lSequence")
                ' Always receives 1 here, because the query keeps only rows with lAvail = 1.
                selec.Disabled = ct.Item("lAvail")
                selec.Type = If(ct.Item("lType") = 0, ImagFiles, ImagFileVideo)
                ' Holds lProductID; sendRequest_Click reads it back as the product id it sends.
                selec.Updated = ct.Item("lProductID")
                selec.Select_Item = ct.Item("lFileID")
                ' The checked state lives on each item; selButton_Click and sendRequest_Click read
                ' itemChecked back from the list.
                selec.itemChecked = (checkAll)
                listActiveProducts.Items.Add(selec)

            Next
        End If
    End Sub


    ''' <summary>
    ''' Counts checked and total items and sets the three-state box: checked when all are selected,
    ''' Nothing (indeterminate) when only some are, unchecked when none are. For example, 2 of 5
    ''' gives "Selected 2 of 5." with an indeterminate box.
    ''' </summary>
    Private Sub selButton_Click(sender As Object, e As RoutedEventArgs)
        Dim totalCount As Integer = 0
        Dim totalSelect As Integer = 0
        selectString.Text = ""
        For Each sI As showItems In listActiveProducts.Items
            If sI.itemChecked Then
                totalSelect = totalSelect + 1
            End If
            totalCount = totalCount + 1
        Next
        If (totalCount = totalSelect) Then
            selAll.IsChecked = True
            selectString.Text = "All " & totalCount & " selected."
        Else
            selAll.IsChecked = Nothing
            selectString.Text = "Selected " & totalSelect & " of " & totalCount & "."
        End If
        ' Overrides the branch above when nothing is checked. This includes an empty list, where 0
        ' = 0 first shows "All 0 selected." and marks the box checked.
        If (totalSelect = 0) Then
            selAll.IsChecked = False
        End If

    End Sub
    ''' <summary>
    ''' Validates the selection and writes a pending request row to the log database. Then it sends
    ''' the request to the remote service and refreshes the request list. The button stays disabled
    ''' while this runs; the early exits re-enable it themselves.
    ''' </summary>
    Private Async Sub sendRequest_Click(sender As Object, e As RoutedEventArgs) Handles reqSend.Click
        Try
            reqSend.IsEnabled = False
            Dim totalCount As Integer = 0
            Dim totalSelect As Integer = 0
            Dim pbID As String = ""
            selectString.Text = ""
            For Each sI As showItems In listActiveProducts.Items
                ' pbID ends up as the last item's Updated value (its lProductID), whether or not
                ' that item is checked.
                pbID = sI.Updated
                If sI.itemChecked Then
                    totalSelect = totalSelect + 1
                End If
                totalCount = totalCount + 1
            Next
            If (totalCount = totalSelect) Then
                selAll.IsChecked = True
                selectString.Text = "All " & totalCount & " selected."
            Else
                selAll.IsChecked = Nothing
                selectString.Text = "Selected " & totalSelect & " of " & totalCount & "."
            End If
            If (totalSelect = 0) Then
                selAll.IsChecked = False
                MessageBox.Show("Please select atleast one item from above list")
                reqSend.IsEnabled = True
                Exit Sub
            End If
            ' Index 0 of reqViews is treated as no choice; otherwise the selected item's Content
            ' text is stored and sent as the requested views.
            If (reqViews.SelectedIndex = 0) Then
                MessageBox.Show("Please select views required")
                reqSend.IsEnabled = True
                Exit Sub
            End If
            ' Keys are running indexes "0", "1", ... so the JSON has the shape SentRequests
            ' expects when it parses rLectAsk.
            Dim selectedItems As New Dictionary(Of String, String)
            Dim selectI As Integer = 0
            For Each sI As showItems In listActiveProducts.Items
                If sI.itemChecked Then
                    selectedItems(selectI.ToString()) = sI.File_ID.ToString()
                    selectI = selectI + 1
                End If
            Next
            Dim sendingLec As String = myClasses.objToJson(selectedItems)

            Dim ss As ComboBoxItem = reqViews.SelectedItem
            Dim selReqView As String = ss.Content.ToString()
            errorMessage.Text = "Please wait sending request..."
            Dim srp As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_log", Nothing)
            ' The user id plus the current tick count is stored as rUid and sent as "uid", so the
            ' later check can match the local row with the remote record.
            Dim uniqueT As String = Mydata.Item("_user_id").ToString() + "_" + DateTime.Now.Ticks.ToString()
            ' Given lectures, given views, approved and availed start empty; rCreated stores only
            ' the short date.
            Dim addR As Object = "INSERT INTO topUpViewRequests (rUserID , rActID ,rLectAsk ,rLectAskViews,rCreated,rLectGiven, rLectGivenViews,rApproved, rAvailed, rUid) VALUES ('" + Mydata.Item("_user_id").ToString() + "','" & mydataRow.Item("productActID") & "','" & sendingLec & "','" & selReqView & "','" & DateTime.Now.Date.ToShortDateString() & "' ,'','' ,'','','" & uniqueT & "');"
            ' The first element of the returned array is converted to Boolean and gates both the
            ' local insert and the remote send.
            Dim sysinfo As String() = myClasses.GetWifiMac()
            If (sysinfo(0)) Then
                Dim addRe As Integer = sql.InsertData(addR, srp, Nothing)
                ' The remote call is made only when InsertData reports at least one row.
                If (addRe > 0) Then
                    Dim bds As New Dictionary(Of String, String)
                    bds.Item("lecs") = sendingLec
                    bds.Item("vivs") = selReqView
                    bds.Item("uid") = uniqueT
                    bds.Item("pid") = pbID
                    bds.Item("actID") = mydataRow.Item("productActID")
                    bds.Item("userid") = Mydata.Item("_user_id").ToString()
                    Dim sysinfor As String() = myClasses.GetWifiMac()
                    Dim conx As String = ""
                    If (sysinfor(0)) Then
                        ' Awaited so the UI thread stays responsive. A reply code of 200 counts as
                        ' success; anything else shows the reply's errormsg. SentRequests runs in
                        ' both cases so the new row appears.
                        conx = Await myClasses.Zaldenix_doc_request_view(bds)
                        Dim reply As Dictionary(Of String, Object) = myClasses.jsonToDictionary(conx)
                        errorMessage.Text = ""
                        If reply.Item("code") = 200 Then
                            MessageBox.Show("Request sent successfully")
                        Else
                            MessageBox.Show(reply.Item("errormsg"))
                        End If
                        SentRequests()
                    Else
                        MessageBox.Show("Please connect to internet")
                    End If
                Else
                    MessageBox.Show("Please connect to internet")
                End If
            Else
                MessageBox.Show("Request failed.Please try again.")
            End If
        Catch ex As Exception
            ' Logs the exception, prefixed with the current method name lowercased and with
            ' underscores turned into spaces.
            Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
            errorMessage.Text = ""
            MessageBox.Show("Request failed.Please try again.")
        End Try
        ' Reached after both the normal path and the catch; the early Exit Sub paths re-enable the
        ' button before leaving.
        reqSend.IsEnabled = True
    End Sub

    ''' <summary>
    ''' Fetches the remote result for the request id in the clicked button's Tag. On code 200 it
    ''' marks the local request approved and availed, then sets the play extension on each granted
    ''' lecture in the per-product database, and finally refreshes the request list.
    ''' </summary>
    Private Async Sub requestCheckButton_Click(sender As Object, e As RoutedEventArgs)
        Dim btn As Button = sender
        btn.IsEnabled = False
        Try
            Dim ss As New Dictionary(Of String, String)
            ' The user id is trimmed before being sent; the request id comes from the button's
            ' Tag.
            ss.Add("zaldenix_regID", Trim(Mydata.Item("_user_id")).ToString())
            ss.Add("zaldenix_reqsID", btn.Tag.ToString())
            errorMessage.Text = "Checking internet connectivity"
            Dim conx As String = ""
            Dim sysinfor As String() = myClasses.GetWifiMac()

            If (sysinfor(0)) Then
                errorMessage.Text = "Connected.. getting data you requested"
                conx = Await myClasses.getViewsUpdateFetch(ss)
                errorMessage.Text = "Got your data.. processing.."
                Dim retur As Dictionary(Of String, Object) = myClasses.jsonToDictionary(conx)
                If (retur.Item("code") = 200) Then
                    ' The reply's data is indexed below by rProduct_ID, rActID, rLectGiven and
                    ' rLectGivenViews.
                    Dim newRow As Object = retur.Item("data")
                    errorMessage.Text = "Updating database ... please wait.."
                    ' ORDER BY _rowid_ DESC LIMIT 1 picks the newest matching productUsage row;
                    ' its productCode names the per-product database updated below.
                    Dim getData As String = "SELECT [productCode] FROM productUsage WHERE productID = '" + sqlText(newRow("rProduct_ID").ToString()) + "' AND productActID = '" + sqlText(newRow("rActID").ToString()) + "' AND productUserID = '" & Mydata.Item("_user_id") & "' ORDER BY _rowid_ DESC LIMIT 1 ;"
                    Dim rcon As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id") & "ZA", Nothing)
                    Dim pds As DataTable = sql.SelectData(getData, rcon)
                    If (pds.Rows.Count > 0) Then
                        For Each prd In pds.Rows
                            errorMessage.Text = "Updating database ... please wait.. almost done."
                            rcon = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_log", Nothing)

                            ' Setting rApproved and rAvailed to '1' makes SentRequests disable
                            ' this request's button from now on.
                            Dim addR As Object = "UPDATE topUpViewRequests SET rLectGivenViews = '" & sqlText(newRow("rLectGivenViews")) & "',rLectGiven = '" & sqlText(newRow("rLectGiven")) & "',rApproved ='1', rAvailed = '1'  WHERE rUserID = '" & Mydata.Item("_user_id").ToString() & "' AND rUid = '" & btn.Tag.ToString() & "' ;"
                            Dim addRe As Integer = sql.updateQuery(rcon, addR, True)
                            rcon = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_" & prd("productCode"), Nothing)
                            ' rLectGiven is split on commas, and each piece is used as an lFileID;
                            ' for example "A,B" runs two updates.
                            Dim newRowC() As String = newRow("rLectGiven").split(",")
                            For Each uss In newRowC
                                ' lPlayExtension is replaced by the granted view count, not added
                                ' to it, and only rows with lAvail = 1 for the returned product
                                ' change.
                                Dim updateQuery As String = "UPDATE productLectures SET lPlayExtension = '" & sqlText(newRow("rLectGivenViews")) & "'  WHERE  lUserID = '" & Mydata.Item("_user_id").ToString() & "' AND lFileID = '" & sqlText(uss.ToString()) & ("' AND lAvail = 1 AND lProductID = '" + sqlText(newRow("rProduct_ID").ToString()) + "' ;")
                                Dim addRg As Integer = sql.updateQuery(rcon, updateQuery, False)
                            Next
                            errorMessage.Text = "Update Done."

                        Next
                        Console.WriteLine(newRow("rLectGiven"))
                    End If
                    ' Shown after a successful update too; the text is whatever the service
                    ' returned in errormsg.
                    MessageBox.Show(retur.Item("errormsg"))
                    SentRequests()
                Else
                    errorMessage.Text = retur.Item("errormsg")
                    MessageBox.Show(retur.Item("errormsg"))
                End If
                errorMessage.Text = ""
            Else
                MessageBox.Show("Please connect to internet.")
            End If
            Dim srp As SQLiteConnection = sql.CreateConnection(Mydata.Item("_user_id").ToString() + "_log", Nothing)
            Dim getRequest As String = "SELECT rUserID ,rLectAsk ,rLectAskViews,rCreated,rLectGiven,rLectGivenViews,rApproved, rAvailed, rUid FROM topUpViewRequests WHERE rUserID = '" + Mydata.Item("_user_id").ToString() + "' AND rUid = '" + btn.Tag.ToString() + "' ;"
            Dim requests As DataTable = sql.SelectData(getRequest, srp)
        Catch ex As Exception
            ' Logs the exception with the same method-name prefix as sendRequest_Click.
            Console.WriteLine(System.Reflection.MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
            errorMessage.Text = ""
            MessageBox.Show("Request check failed.Please try again.")
        End Try

        ' Runs after every outcome, including the catch, so the button can be used again.
        btn.IsEnabled = True
    End Sub


End Class

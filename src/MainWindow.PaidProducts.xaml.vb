' Builds a WPF tree of paid bundles, the products activated under each bundle, and each product's
' files, all read from a local SQLite database. Every parent item passed in is filled with bundle
' nodes whose bp_isPaid matches its key. Each bundle gets product nodes that share its activation
' ID and key, and each product gets file nodes. Before a product's files are listed, its linked
' folder is scanned, and the metadata tail of each matching file maps an item ID to a path. That
' map decides whether a file row gets an open handler or a folder-linking handler. Rows are stored
' in Tag and DataContext so the click handlers can read them later.
Imports System.IO
Imports System.Data.SQLite
Imports System.Text
Imports System.Windows.Interop
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Threading
Imports System.Net.Http
Imports System.Management

Partial Public Class MainWindow
    Inherits Window


    ''' <summary>
    ''' Turns any value into text that can sit between single quotes in the queries below by
    ''' doubling each quote, so O'Brien becomes O''Brien. Convert.ToString gives an empty string for
    ''' Nothing and for DBNull, so a missing value is compared as ''. Every value spliced into the
    ''' three queries goes through it.
    ''' </summary>
    Private Shared Function SqlValue(value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Each key of productType is matched as text against bp_isPaid, and each value is expected to
    ''' be a TreeViewItem that receives one child per bundle. Entries whose value is Nothing are
    ''' skipped. The tree is built synchronously, and one connection serves the bundle, product and
    ''' file queries for a parent item.
    ''' </summary>
    Private Sub listPaidProducts(productType As Dictionary(Of String, Object))

        ' Shown before any query runs and collapsed only after every parent item has been
        ' processed.
        myProgressProductLoading.Visibility = Windows.Visibility.Visible

        For Each dkp In productType
            If dkp.Value IsNot Nothing Then
                Dim pti As TreeViewItem = CType(dkp.Value, TreeViewItem)
                ' Items are cleared for every non-null parent but refilled only while Tag is
                ' Nothing. Tag is set to the bundle table once a bundle is added, so a caller that
                ' wants a fresh list must reset Tag to Nothing first. A parent whose query
                ' returned no rows keeps a Nothing Tag and is queried again on the next call.
                pti.Items.Clear()
                If pti.Tag Is Nothing Then

                    ' The connection name is the current userID with "ZA" appended.
                    Dim sqlcon = sql.CreateConnection(Mydata("userID") & "ZA", Nothing)

                    ' Only bundles that are not blocked and are marked available are listed, and
                    ' the key must equal bp_isPaid as text; for example, key "1" selects rows
                    ' whose bp_isPaid is '1'.
                    Dim strQuery As String = "SELECT  bp_id,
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
                                bundle_products WHERE bp_blocked = '0' AND  bp_avail ='1' AND bp_isPaid = '" & SqlValue(dkp.Key) & "' ;"

                    Dim dt = sql.SelectData(strQuery, sqlcon)
                    If dt.Rows.Count > 0 Then
                        For Each dr As DataRow In dt.Rows
                            ' One node per bundle; its Tag carries the whole bundle row so later
                            ' handlers can read the bundle's IDs.
                            Dim nTVI As New TreeViewItem With {
                                              .Padding = New Thickness(2, 5, 2, 5)
                                          }

                            Dim sp As New StackPanel With {
                                .Orientation = Orientation.Vertical
                            }
                            Dim txb As New TextBlock With {
                                 .FontSize = 16,
                                 .Padding = New Thickness(5, 2, 5, 2),
                                 .VerticalAlignment = VerticalAlignment.Center
                                }

                            Dim sph As New StackPanel With {
                                .Orientation = Orientation.Horizontal
                            }

                            ' The top line holds the folder icon and the name passed through
                            ' shortName with 0, while the tooltip keeps the full name.
                            txb.Text = shortName(CStr(dr("bp_Name")), 0)
                            txb.ToolTip = dr("bp_Name")


                            Dim img = New Image With {
                                .Source = ImagFolderBlue,
                                .Width = 18,
                                .Margin = New Thickness(3, 5, 3, 5)
                            }

                            nTVI.Tag = dr
                            sph.Children.Add(img)
                            sph.Children.Add(txb)
                            sp.Children.Add(sph)
                            Dim sph2 As New StackPanel With {
                                 .Orientation = Orientation.Horizontal
                            }

                            txb = New TextBlock With {
                                .FontSize = 11,
                                .Padding = New Thickness(2),
                                .VerticalAlignment = VerticalAlignment.Center
                            }
                            ' Expiry is the activation date plus bp_validity whole days, and Int
                            ' floors, so a validity of 30.9 adds 30 days. Date.Parse uses the
                            ' current culture and throws on text it cannot read, and nothing here
                            ' catches that. The same Expiry is reused on every product line of
                            ' this bundle.
                            Dim Expiry As Date = Date.Parse(CStr(dr("bp_activation"))).AddDays(Int(dr("bp_validity")))
                            txb.Text = " Expiry : " & Expiry.ToString("d")
                            sph2.Children.Add(txb)
                            txb = New TextBlock With {
                               .FontSize = 11,
                               .Padding = New Thickness(2),
                               .VerticalAlignment = VerticalAlignment.Center
                           }
                            ' The second line of the bundle header shows expiry, validity, type
                            ' and view count, in that order.
                            txb.Text = " Validity : " & dr("bp_validity").ToString & " days"
                            sph2.Children.Add(txb)

                            txb = New TextBlock With {
                                .FontSize = 11,
                                .Padding = New Thickness(2),
                                .VerticalAlignment = VerticalAlignment.Center
                            }
                            txb.Text = " Type : " + dr("bp_vtype")
                            sph2.Children.Add(txb)

                            txb = New TextBlock With {
                               .FontSize = 11,
                               .Padding = New Thickness(2),
                               .VerticalAlignment = VerticalAlignment.Center
                           }
                            txb.Text = " Views : " & dr("bp_views").ToString & "x"
                            sph2.Children.Add(txb)

                            sp.Children.Add(sph2)
                            nTVI.Header = sp
                            ' The node starts collapsed; its products are added beneath it before
                            ' it is attached to the parent.
                            nTVI.IsExpanded = False
                            'Read products active list

                            Dim strProducts As String = "SELECT 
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
                                            WHERE ap_isBlocked ='0' AND  ap_avail ='1' AND  ap_bundleID = '" + SqlValue(dr("bp_bID")) + "' AND ap_adminID = '" + SqlValue(myClasses.customID) + "' AND ap_userID ='" + SqlValue(Mydata("userID")) + "' AND ap_Act_ID ='" + SqlValue(dr("bp_actID")) + "' AND ap_Act_Key = '" + SqlValue(dr("bp_actKey")) + "' ORDER BY  ap_isBlocked ASC, ap_pName ASC ;"

                            ' Products are tied to this bundle by bundle ID and to the same
                            ' activation through bp_actID and bp_actKey, and are also filtered by
                            ' myClasses.customID and the user. A product activated under a
                            ' different key therefore does not appear under this bundle.
                            Dim apf = sql.SelectData(strProducts, sqlcon)
                            If apf.Rows.Count > 0 Then
                                For Each apr As DataRow In apf.Rows

                                    'Read all product files in folder and save their hash names
                                    Dim Path As String = apr("ap_Folder").ToString.Trim()
                                    ' Maps the zaldenix_item_ID read from each file's metadata to
                                    ' that file's full path; file rows are later looked up in it
                                    ' by pf_fID.
                                    Dim filesInFolder As New Dictionary(Of String, String)

                                    ' With no folder set, or a folder that was moved or deleted,
                                    ' nothing is scanned and filesInFolder stays empty.
                                    If Path.Length > 0 AndAlso Directory.Exists(Path) Then
                                        Dim dirZaldenix = New DirectoryInfo(Path)
                                        Dim extensions As String() = {".zaldenix7", ".sjsf"}
                                        ' Extension matching is case-sensitive and includes the
                                        ' dot, so a file ending in ".ZALDENIX7" is not scanned.
                                        Dim filteredFiles = dirZaldenix.GetFiles().Where(Function(file) extensions.Contains(file.Extension)).ToArray()

                                        ' The metadata block is always read from the last ChunkSize
                                        ' bytes (3 MB = 3,145,728 bytes) of each file.
                                        For Each fi In filteredFiles
                                            ' Any failure while reading one file, including one
                                            ' that cannot be opened, is swallowed, and only that
                                            ' file is left out of the map.
                                            Try
                                                Using readAll As FileStream = New FileStream(fi.FullName, FileMode.Open, FileAccess.Read)

                                                    ' A VB array bound is the last index, so ChunkSize -
                                                    ' 1 gives exactly ChunkSize bytes.
                                                    Dim metadataBytes As Byte() = New Byte(myClasses.ChunkSize - 1) {}
                                                    ' A file shorter than ChunkSize gives a negative
                                                    ' position, so Seek throws and the catch skips the
                                                    ' file. Only files at least ChunkSize long can be
                                                    ' matched.
                                                    readAll.Seek(readAll.Length - metadataBytes.Length, SeekOrigin.Begin)

                                                    readAll.Read(metadataBytes, 0, metadataBytes.Length)
                                                    ' ASCII decoding turns each byte above 127 into '?',
                                                    ' so only the plain ASCII part of the tail keeps its
                                                    ' meaning for parsing.
                                                    Dim hidden_info2 As String = Encoding.ASCII.GetString(metadataBytes)
                                                    ' The ASCII text of that tail is split into
                                                    ' key/value pairs; a file whose tail lacks
                                                    ' "zaldenix_item_ID" throws here and is skipped the same
                                                    ' way. Two files with the same ID leave the later
                                                    ' one in the dictionary.
                                                    Dim disec As Dictionary(Of String, String) = myClasses.Split_me2(hidden_info2, ";"c, ":"c)
                                                    'Valid ZALDENIX7 File
                                                    filesInFolder(disec("zaldenix_item_ID")) = fi.FullName

                                                End Using
                                            Catch ex As Exception
                                            End Try

                                        Next

                                    End If

                                    ' One node per active product, placed under the bundle node;
                                    ' its Tag holds the product row.
                                    Dim pap As New TreeViewItem
                                    pap.Padding = New Thickness(2, 3, 2, 3)

                                    pap.Foreground = New SolidColorBrush(Colors.DarkSlateBlue)

                                    Dim spxp As New StackPanel With {
                                        .Orientation = Orientation.Vertical
                                    }
                                    Dim txbp As New TextBlock With {
                                        .FontSize = 16,
                                        .Padding = New Thickness(2),
                                        .VerticalAlignment = VerticalAlignment.Center
                                    }

                                    Dim sphx As New StackPanel With {
                                        .Orientation = Orientation.Horizontal
                                    }
                                    ' The product name is shortened with 0, as bundle names are,
                                    ' and the tooltip keeps the full text.
                                    txbp.Text = shortName(CStr(apr("ap_pName")), 0)
                                    txbp.ToolTip = apr("ap_pName")


                                    Dim imgx = New Image With {
                                        .Source = ImagFolderOrange,
                                        .Width = 18,
                                        .Margin = New Thickness(2)
                                    }

                                    pap.Tag = apr
                                    sphx.Children.Add(imgx)
                                    sphx.Children.Add(txbp)
                                    spxp.Children.Add(sphx)


                                    Dim strFiles As String = "SELECT  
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
                                                        WHERE  pf_uID ='" + SqlValue(Mydata("userID")) + "' AND pf_Act_ID ='" + SqlValue(dr("bp_actID")) + "' AND pf_bID = '" + SqlValue(dr("bp_bID")) + "' AND pf_pID = '" + SqlValue(apr("ap_pID").ToString) + "' AND   pf_available ='1' ORDER BY pf_type DESC, pf_fName ASC ;"

                                    ' Rows come with pf_type descending, so type 1 rows precede
                                    ' type 0 rows, each group sorted by name. Only files marked
                                    ' available are returned.
                                    Dim dtp As DataTable = sql.SelectData(strFiles, sqlcon)
                                    If dtp.Rows.Count > 0 Then

                                        For Each ptpr As DataRow In dtp.Rows
                                            ' This dictionary becomes the file node's Tag.
                                            ' "filedata" always holds the file row, and
                                            ' "__filePath" is added only when the file was found
                                            ' in the folder.
                                            Dim defaultInfo As New Dictionary(Of String, Object)

                                            Dim tvi As New TreeViewItem
                                            tvi.Padding = New Thickness(2, 3, 2, 3)
                                            tvi.Margin = New Thickness(0, 2, 0, 2)

                                            tvi.Foreground = New SolidColorBrush(Colors.SlateGray)
                                            Dim spFile As New StackPanel With {
                                                .Orientation = Orientation.Vertical
                                            }
                                            txb = New TextBlock With {
                                                .FontSize = 14,
                                                .Padding = New Thickness(3),
                                                .VerticalAlignment = VerticalAlignment.Center
                                            }

                                            sph = New StackPanel With {
                                                .Orientation = Orientation.Horizontal
                                            }

                                            ' File names are shortened with 30, unlike the 0 used
                                            ' for bundle and product names; the full name goes
                                            ' into the node's tooltip further down.
                                            txb.Text = shortName(CStr(ptpr("pf_fName")), 30)

                                            Dim tbl As New TextBlock With {
                                                    .FontSize = 11,
                                                    .Padding = New Thickness(1),
                                                    .VerticalAlignment = VerticalAlignment.Center
                                                    }

                                            ' Any nonzero pf_type counts as video, and pf_duration
                                            ' is then read as seconds, so 3725 shows as 01:02:05
                                            ' in TimeSpan's default format. Zero treats
                                            ' pf_duration as a page count.
                                            tbl.Text = If(
                                                    CBool(Int(ptpr("pf_type"))) = True,
                                                      "Duration :  " & " " & TimeSpan.FromSeconds(ptpr("pf_duration")).ToString,
                                                      "Pages : " & ptpr("pf_duration").ToString
                                                    )

                                            'Files found in the folder and missing files just have different colors
                                            If filesInFolder.ContainsKey(ptpr("pf_fID").ToString) Then

                                                ' A file row counts as present only when its pf_fID
                                                ' equals an item ID found in some file's metadata.
                                                ' The stored path lets the open handlers go straight
                                                ' to that file.
                                                defaultInfo("__filePath") = filesInFolder(ptpr("pf_fID").ToString)  'Full path to the file by HashKey
                                                txb.Foreground = New SolidColorBrush(Colors.DarkGreen)
                                                ' DataContext is set before DataContextChanged is
                                                ' hooked, so this assignment does not call
                                                ' fileChanged; only later changes do.
                                                tvi.DataContext = ptpr 'Save file information in case need to call back to play file fast
                                                ' The handler checks test pf_type for exactly 1 and
                                                ' 0, while the text and icon treat any nonzero value
                                                ' as video, so any other value gets no open handler.
                                                ' For type 1 the line also shows watched time; for
                                                ' example, pf_watched_time 600 reads 00:10:00.
                                                If ptpr("pf_type") = 1 Then
                                                    tbl.Text = "Duration :  " & " " & TimeSpan.FromSeconds(ptpr("pf_duration")).ToString & " Watched:  " & " " & TimeSpan.FromSeconds(ptpr("pf_watched_time")).ToString

                                                    AddHandler tvi.MouseDoubleClick, AddressOf OpenPaidFile
                                                    AddHandler tvi.DataContextChanged, AddressOf fileChanged

                                                End If
                                                If ptpr("pf_type") = 0 Then
                                                    AddHandler tvi.MouseDoubleClick, AddressOf openFileOfflineProducts

                                                End If

                                            Else

                                                ' Rows with no matching file get AddFolder on
                                                ' double-click instead of an open handler. Their
                                                ' name keeps the slate-gray colour inherited from
                                                ' the node rather than turning green.
                                                AddHandler tvi.MouseDoubleClick, AddressOf AddFolder

                                            End If
                                            tvi.ToolTip = ptpr("pf_fName")

                                            ' The icon follows the same nonzero rule as the
                                            ' duration text.
                                            Dim img2 = New Image With {
                                                    .Source = If(CBool(Int(ptpr("pf_type"))) = True, ImagFileVideo, ImagBook),
                                                    .Width = 18,
                                                    .Margin = New Thickness(2)
                                                    }

                                            defaultInfo("filedata") = ptpr
                                            tvi.Tag = defaultInfo 'File info for later if we need to play
                                            sph.Children.Add(img2)
                                            sph.Children.Add(txb)
                                            spFile.Children.Add(sph)

                                            sph = New StackPanel With {
                                                    .Orientation = Orientation.Horizontal
                                                    }
                                            sph.Children.Add(tbl)
                                            spFile.Children.Add(sph)
                                            tvi.Header = spFile

                                            pap.Items.Add(tvi)
                                        Next

                                    End If
                                    ' The product summary line: expiry, item count and bundle
                                    ' type.
                                    Dim sphp3 As New StackPanel With {
                                        .Orientation = Orientation.Horizontal
                                    }
                                    txbp = New TextBlock With {
                                        .FontSize = 11,
                                        .Padding = New Thickness(2),
                                        .VerticalAlignment = VerticalAlignment.Center
                                    }
                                    ' This expiry is the bundle's, computed from bp_activation and
                                    ' bp_validity, because product rows here carry no validity of
                                    ' their own.
                                    txbp.Text = " Expiry  " & Expiry.ToString("d")
                                    sphp3.Children.Add(txbp)

                                    txbp = New TextBlock With {
                                        .FontSize = 11,
                                        .Padding = New Thickness(2),
                                        .VerticalAlignment = VerticalAlignment.Center
                                    }
                                    ' The count covers every available file row, including those
                                    ' not found in the folder.
                                    txbp.Text = " Items  " & CStr(dtp.Rows.Count)
                                    sphp3.Children.Add(txbp)

                                    txbp = New TextBlock With {
                                        .FontSize = 11,
                                        .Padding = New Thickness(2),
                                        .VerticalAlignment = VerticalAlignment.Center
                                    }
                                    txbp.Text = " Type  " + dr("bp_vtype")
                                    sphp3.Children.Add(txbp)
                                    spxp.Children.Add(sphp3)
                                    sphp3 = New StackPanel With {
                                        .Orientation = Orientation.Horizontal
                                    }

                                    ' This block is added to the panel empty and filled in by the
                                    ' branch below. Because it is the same object, text set
                                    ' afterwards still shows.
                                    txbp = New TextBlock With {
                                        .FontSize = 11,
                                        .Padding = New Thickness(2),
                                        .VerticalAlignment = VerticalAlignment.Center
                                    }
                                    sphp3.Children.Add(txbp)
                                    ' The button's Tag carries the product row so
                                    ' addFolderPaidProduct can tell which product to link.
                                    ' FindResource throws if the template key is not found.
                                    Dim folderButton As New Button With {
                                                 .Template = FindResource("ButtonBaseControlTemplate1"),
                                                 .Content = "Attach Folder",
                                                 .BorderThickness = New Thickness(0),
                                                 .Padding = New Thickness(5, 1, 5, 1),
                                                 .Margin = New Thickness(1),
                                                 .Height = 18,
                                                 .Background = New SolidColorBrush(Colors.Red),
                                                 .Foreground = New SolidColorBrush(Colors.Yellow),
                                                 .VerticalAlignment = VerticalAlignment.Center,
                                                 .ToolTip = "Allows you to select the folder where files related to this product are. You must link the folder before you can play listed files.",
                                                 .Tag = apr
                                             }


                                    ' Only the stored ap_Folder text decides this label, not
                                    ' whether the folder still exists, so a moved folder still
                                    ' shows "Change" while its files appear as missing. Both
                                    ' branches hook the same handler and differ only in text and
                                    ' colours.
                                    If apr("ap_Folder").ToString.Trim.Length > 0 Then
                                        txbp.Text = " Folder  " & shortName(apr("ap_Folder"), 30)
                                        txbp.ToolTip = apr("ap_Folder")
                                        folderButton.Content = "Change"
                                        folderButton.ToolTip = "Click to change folder location."
                                        folderButton.Background = New SolidColorBrush(Colors.Transparent)
                                        folderButton.Foreground = New SolidColorBrush(Colors.SlateGray)
                                        AddHandler folderButton.Click, AddressOf addFolderPaidProduct
                                    Else
                                        txbp.Text = " No folder connected to product."
                                        folderButton.Content = "Attach folder"
                                        folderButton.ToolTip = "Click to change folder location."
                                        AddHandler folderButton.Click, AddressOf addFolderPaidProduct

                                    End If
                                    sphp3.Children.Add(folderButton)
                                    spxp.Children.Add(sphp3)
                                    pap.Header = spxp
                                    ' The product node goes under its bundle only after its files
                                    ' and folder line are complete.
                                    nTVI.Items.Add(pap)

                                Next

                            End If
                            ' Tag is set to the bundle table once per bundle row, which marks the
                            ' parent as loaded for later calls.
                            pti.Tag = dt
                            pti.Items.Add(nTVI)
                        Next
                    End If
                End If
            End If
        Next

        ' Collapsed after all parents are processed, whether or not any bundle was found.
        myProgressProductLoading.Visibility = Windows.Visibility.Collapsed

    End Sub

End Class

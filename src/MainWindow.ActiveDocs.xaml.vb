' Builds the Active Docs tree in code and wires its buttons and expand events to handlers that
' live elsewhere in MainWindow. activeDocs appends three top-level rows to myTreeViewActive in
' this order: Backup's, Free products, Demo products. Each row's header is a horizontal StackPanel
' holding a fixed-width TextBlock label, and in the Backup row also a button. Child rows are
' StackPanels added straight to Items. Demo products loads its content through fxloadDemoProducts
' when expanded, and loadDemoProducts gives that handler a second entry point.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports System.Data.SQLite
Imports System.Windows.Threading
Imports System.Web.Script.Serialization

Partial Public Class MainWindow
    Inherits Window

#Region "--- Active Docs ---"
    ''' <summary>
    ''' Creates new TreeViewItems each time it runs, so calling it again adds a second copy of every
    ''' row to myTreeViewActive.
    ''' </summary>
    Private Sub activeDocs()
        Try
            ' The My Purchases header pairs a label with an "Activate new" button whose Click goes
            ' to fxActivatePaid.
            Dim myTreeViewItemActive As New TreeViewItem
            ''paid treeviewitem
            Dim myTextBlockMain7 As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelImport7 As New StackPanel With {.Orientation = Orientation.Horizontal}
            ' FindResource throws when the key is not found in the window's resources, so a
            ' missing ButtonBaseControlTemplate1 jumps straight to the Catch before any row is
            ' added.
            Dim myButton7 As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            myButton7.Background = New SolidColorBrush(Colors.Transparent)
            myButton7.Content = "Activate new"
            myButton7.BorderBrush = New SolidColorBrush(Colors.DarkCyan)
            myButton7.Foreground = New SolidColorBrush(Colors.DarkCyan)
            myButton7.ToolTip = "Click for to activate new product"
            myButton7.Tag = ""
            AddHandler myButton7.Click, AddressOf fxActivatePaid

            myTextBlockMain7.Text = "My Purchases"
            ' The 120-unit label width lines up the header buttons in one column across rows with
            ' different label lengths.
            myTextBlockMain7.Width = 120
            myStackPanelImport7.Children.Add(myTextBlockMain7)
            myStackPanelImport7.Children.Add(myButton7)
            myTreeViewItemActive.Header = myStackPanelImport7
            Dim myTextBlockPurchase As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelPurchase As New StackPanel With {.Orientation = Orientation.Horizontal}

            Dim mybuttongr As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            mybuttongr.Content = "Attach folder"
            mybuttongr.ToolTip = "Click for sub products"
            mybuttongr.Tag = ""
            ' The "Attach folder" button under purchases is routed to categoryPurchaseLoad, the
            ' same handler the Free products child button uses below.
            AddHandler mybuttongr.Click, AddressOf categoryPurchaseLoad
            Dim myTreeViewItemGR As New TreeViewItem
            myTextBlockPurchase.Text = "Purchased products list"
            myStackPanelPurchase.Children.Add(myTextBlockPurchase)
            myStackPanelPurchase.Children.Add(mybuttongr)
            myTreeViewItemActive.Tag = Nothing
            AddHandler myTreeViewItemActive.Expanded, Sub()
                                                          Dim expandAction = Sub()
                                                                             End Sub
                                                          expandAction()
                                                      End Sub
            ''backup's
            Dim myTreeViewItemBackup As New TreeViewItem

            Dim myTextBlockMain8 As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelImport8 As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim myButton8 As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            myButton8.Background = New SolidColorBrush(Colors.Transparent)
            myButton8.Content = "Activate Backup"
            myButton8.BorderBrush = New SolidColorBrush(Colors.DarkCyan)
            myButton8.Foreground = New SolidColorBrush(Colors.DarkCyan)
            myButton8.ToolTip = "Click for to activate New product"
            myButton8.Tag = ""
            ' Both Backup buttons, this header one and the "Attach folder" child below, call
            ' ProceedtoActivateBackup, so the two buttons trigger the same action.
            AddHandler myButton8.Click, AddressOf ProceedtoActivateBackup
            myTextBlockMain8.Text = "Backup's"
            myTextBlockMain8.Width = 120
            myStackPanelImport8.Children.Add(myTextBlockMain8)
            myStackPanelImport8.Children.Add(myButton8)
            myTreeViewItemBackup.Header = myStackPanelImport8

            Dim myTextBlockBackup As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelBackup As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim mybuttongrB As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            mybuttongrB.Content = "Attach folder"
            mybuttongrB.ToolTip = "Click for sub products"
            mybuttongrB.Tag = ""
            AddHandler mybuttongrB.Click, AddressOf ProceedtoActivateBackup

            Dim myTreeViewItemBG As New TreeViewItem
            myTextBlockBackup.Text = "Backup Sub Product"
            myStackPanelBackup.Children.Add(myTextBlockBackup)
            myStackPanelBackup.Children.Add(mybuttongrB)

            ' A StackPanel added to Items is not a TreeViewItem, so the TreeView wraps it in its
            ' own item container and it shows as a child row under Backup's.
            myTreeViewItemBackup.Items.Add(myStackPanelBackup)
            ' Backup's is the first row added, so it appears at the top of myTreeViewActive.
            myTreeViewActive.Items.Add(myTreeViewItemBackup)
            ''IV FRee
            Dim myTreeViewItemFree As New TreeViewItem

            Dim myTextBlockMain9 As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelImport9 As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim myButton9 As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            myButton9.Background = New SolidColorBrush(Colors.Transparent)
            myButton9.Content = "Activate Free"
            myButton9.BorderBrush = New SolidColorBrush(Colors.DarkCyan)
            myButton9.Foreground = New SolidColorBrush(Colors.DarkCyan)
            myButton9.ToolTip = "Click for to activate new product"
            myButton9.Tag = ""

            AddHandler myButton9.Click, AddressOf fxActivatePaid
            myTextBlockMain9.Text = "Free products"
            myTextBlockMain9.Width = 120
            myStackPanelImport9.Children.Add(myTextBlockMain9)
            ' This header holds only the label, so the Free products row shows no button of its
            ' own.
            myTreeViewItemFree.Header = myStackPanelImport9

            Dim myTextBlockPurchaseF As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelPurchaseF As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim mybuttongrF As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            mybuttongrF.Content = "Attach folder"
            mybuttongrF.ToolTip = "Click for sub products"
            mybuttongrF.Tag = ""

            ' Clicking the child button sends the button itself as sender to categoryPurchaseLoad,
            ' the same handler the purchases "Attach folder" button uses.
            AddHandler mybuttongrF.Click, AddressOf categoryPurchaseLoad

            Dim myTreeViewItemGRF As New TreeViewItem

            myTextBlockPurchaseF.Text = "Free product item"
            myStackPanelPurchaseF.Children.Add(myTextBlockPurchaseF)
            myStackPanelPurchaseF.Children.Add(mybuttongrF)
            myTreeViewItemFree.Items.Add(myStackPanelPurchaseF)
            ' Free products becomes the second top-level row, after Backup's.
            myTreeViewActive.Items.Add(myTreeViewItemFree)
            ''demo treeviewitem
            Dim myTreeViewItemFreeDemo As New TreeViewItem
            Dim myTextBlockMain6F As New TextBlock With {.FontSize = 16, .Padding = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim myStackPanelImport6F As New StackPanel With {.Orientation = Orientation.Horizontal}
            Dim myButton6F As New Button With {.Template = DirectCast(FindResource("ButtonBaseControlTemplate1"), ControlTemplate)}
            myButton6F.Background = New SolidColorBrush(Colors.Transparent)
            myButton6F.Content = "Activate Free"
            myButton6F.BorderBrush = New SolidColorBrush(Colors.DarkCyan)
            myButton6F.Foreground = New SolidColorBrush(Colors.DarkCyan)
            myButton6F.ToolTip = "Click for to activate new product"
            myButton6F.Tag = ""

            AddHandler myButton6F.Click, AddressOf fxActivatePaid
            myTextBlockMain6F.Text = "Demo products"
            myTextBlockMain6F.Width = 120
            myStackPanelImport6F.Children.Add(myTextBlockMain6F)
            myTreeViewItemFreeDemo.Header = myStackPanelImport6F

            ' The Demo row's Tag starts as Nothing before the Expanded handler is attached.
            myTreeViewItemFreeDemo.Tag = Nothing
            ' The Demo row gets no child items here, so its content comes only from
            ' fxloadDemoProducts when the user expands it.
            AddHandler myTreeViewItemFreeDemo.Expanded, AddressOf fxloadDemoProducts
            ' Demo products is added last, so it sits at the bottom of myTreeViewActive.
            myTreeViewActive.Items.Add(myTreeViewItemFreeDemo)
        Catch ex As Exception
            ' Any exception ends the build early, and rows already added to myTreeViewActive stay
            ' in the tree. For example, a failure while building the Demo row leaves Backup's and
            ' Free products in place.
            Dispatcher.Invoke(Sub()
                              End Sub)
            Exit Sub
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Takes the same sender and RoutedEventArgs as an expand event and passes them unchanged to
    ''' fxloadDemoProducts, so any results come from that handler.
    ''' </summary>
    Private Sub loadDemoProducts(sender As Object, e As RoutedEventArgs)

        fxloadDemoProducts(sender, e)
    End Sub

End Class

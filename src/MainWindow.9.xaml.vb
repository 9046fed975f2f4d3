Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents

Partial Public Class MainWindow
    Inherits Window

    ' Calling the Menu structure of our app

    ' file buttons

    'for current active items area (file button and tree)

    ' to write user messages

    '   sliding image variables

End Class

Public Class DocViewer
    Inherits System.Windows.Controls.DocumentViewer
End Class

' Holds one product record as settable properties, mostly text, plus an image source and two whole
' DataRow objects kept under button-named properties; it has no behaviour of its own.
Imports System.Windows.Media

Public Class showProducts
    Public Property SN As Integer
    Public Property FileName As String
    Public Property FileLink As String
    Public Property changePath As String
    Public Property folderPath As String
    Public Property ImageFile As ImageSource
    Public Property ProdID As String
    Public Property PactID As String
    Public Property buttonUpdate As DataRow
    Public Property buttonRequest As DataRow
    Public Property remButton As String
    Public Property ProdAuthor As String
    Public Property ProdActive As String
    Public Property Created As String
End Class

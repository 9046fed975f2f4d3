' Holds one lecture row as plain properties, mostly strings, plus an image for its type and a
' checked flag.
Imports System.Windows.Media

Public Class showItems
    Public Property SN As Integer
    Public Property Lecture_Name As String
    Public Property File_ID As String
    Public Property Duration As String
    Public Property Play_Count As String
    Public Property Available_Views As String
    Public Property PlayExtension As String
    Public Property Sequence As String
    Public Property Disabled As String
    ''' <summary>
    ''' Holds an image rather than text, using the WPF ImageSource type imported above.
    ''' </summary>
    Public Property Type As ImageSource
    Public Property Updated As String
    Public Property Select_Item As String
    Public Property itemChecked As Boolean
End Class

''' <summary>
''' Holds one request row as plain properties: a serial number, the requested and given lectures,
''' views and dates, availed status, and a request button's caption and enabled state.
''' </summary>
Public Class requestItems
    Public Property SN As Integer
    Public Property reqLectures()
    Public Property reqViews As String
    Public Property reqDate As String
    Public Property givenLectures As String
    Public Property givenViews As String
    Public Property givenDate As String
    Public Property availed As String
    Public Property availedDate As String
    Public Property buttonRequest As String
    Public Property buttonRequestEnabled As Boolean
End Class

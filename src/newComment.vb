''' <summary>
''' Plain data holder of auto-implemented properties, with no logic or validation.
''' </summary>
Public Class newComment
    Public Property SN As Integer
    Public Property BookComment As String
    ''' <summary>
    ''' Typed Object, unlike the String tags, so any value fits.
    ''' </summary>
    Public Property BookCloseTag As Object
    Public Property BookVT As String
    Public Property BookVTTag As String
    Public Property BookCT As String
    Public Property BookCTTag As String
End Class

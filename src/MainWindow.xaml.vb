' Sets up the main window's state and look: dispatcher timers, a tray icon, bitmap image slots,
' view and playback time counters, and a local application-data path built from myClasses.folPath.
' The constructor loads the XAML, makes the window borderless and transparent, and moves
' mainContainer down 10 units from the top. Image fields start as Nothing and the Object counters
' start at a boxed 0.
Imports System.Windows.Threading
Imports System.Windows.Controls
Imports System.Windows.Media.Imaging
Imports System.Windows.Forms

Partial Public Class MainWindow
    Inherits System.Windows.Window


    '----------WINDOW RESIZE PROPERTIES-------------------
    Private timer As DispatcherTimer = New DispatcherTimer()
    Private timerpage As DispatcherTimer = New DispatcherTimer()
    ''' <summary>
    ''' Shared, so every MainWindow instance uses this one ticker rather than getting its own.
    ''' </summary>
    Private Shared deductTicker As DispatcherTimer = New DispatcherTimer()
    Private sliderTimer As DispatcherTimer = New DispatcherTimer
    Private timerSlider As DispatcherTimer = New DispatcherTimer
    Public Property Mydata As Dictionary(Of String, Object)
    ''' <summary>
    ''' Shared and typed Object, so the flag is common to all instances and holds a boxed False
    ''' until it is reassigned.
    ''' </summary>
    Public Shared playerIsOpen As Object = False
    '----------WINDOW RESIZE PROPERTIES-------------------
    Dim slideCount As Integer = 0
    ''' <summary>
    ''' A Windows Forms tray icon, which is why System.Windows.Forms is imported alongside the WPF
    ''' namespaces.
    ''' </summary>
    Dim notifyIcon1 As New NotifyIcon
    Dim newdoc As New DocumentViewer

    Dim sql As New sqlite

    ' Global Declararions
    Dim localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\" & myClasses.folPath & "\"

    Private ImagPlay As BitmapImage
    Private ImagFolderBlue As BitmapImage
    Private ImagFolderOrange As BitmapImage
    Private ImagFolderUnAvailable As BitmapImage
    Private ImagBook As BitmapImage
    Private ImagBookShelf As BitmapImage
    Private ImagClass As BitmapImage
    Private ImagFileVideo As BitmapImage
    Private ImagFiles As BitmapImage
    Private ImagFilesUnAvailable As BitmapImage
    Private ImagFileVideoNew As BitmapImage
    Private ImagFilesNew As BitmapImage
    Private ImagFilesUnAvailableNew As BitmapImage
    Private ImagAuthor As BitmapImage
    Private ImagCloudDownload As BitmapImage
    Private ImagDownloaded As BitmapImage
    Private ImagFree As BitmapImage
    Private ImagPaid As BitmapImage
    Private imageDefaultBrand As Object

    ''' <summary>
    ''' These Object-typed counters start as a boxed Integer 0, so any arithmetic on them is
    ''' resolved at run time.
    ''' </summary>
    Dim tickerStep As Object = 0
    Dim qrTickCount As Object = 0
    Dim heights As Object = 0
    Dim widths As Object = 0

    Dim __filedata As New Dictionary(Of String, String)()

    Dim doc_ID As String = Nothing

    ' global varaibles for watermark  
    Dim isPaidUser As Integer = 0

    Dim fileName As String

    ''' <summary>
    ''' This is System.Drawing.Point rather than the WPF Point, so X and Y are integers, and it
    ''' starts at (0, 0).
    ''' </summary>
    Dim mp As System.Drawing.Point = New System.Drawing.Point()

    Dim sp1 As Grid = Nothing

    Dim ribbon As Grid = Nothing

    Private bookmarksDT As DataTable = Nothing

    Dim gtp As Integer = 0
    Dim totalPlayedVideos As Object = 0


    Dim dw As New sjDocumentViewer

    Private eventHandled As Integer = 0

    Dim viewTime As Object = 0
    Dim videoTime As Object = 0
    Dim updateRountineTime As Object = 0
    Dim totalViewTimeLecture As Object = 0
    Dim totalViewTimeProduct As Object = 0
    Dim currentPlayTime As Object = 0

    Dim totalConsumenTimeAT As Object = 0

    Dim videoSeekerChange As Boolean = True

    Dim sliderThumb As Primitives.Thumb = Nothing

    Dim windowSize As Object

    Dim savedRestoreBounds As Object = Nothing
    Dim loadBookmark As Object = 0

    Public Sub New()
        InitializeComponent()
        ' WPF allows transparency only with WindowStyle None, and both must be set before the
        ' window is shown, which doing it in the constructor ensures.
        Me.WindowStyle = System.Windows.WindowStyle.None
        Me.AllowsTransparency = True
        ' InitializeComponent must run first, because mainContainer stays Nothing until the
        ' generated connector assigns it.
        mainContainer.Margin = New System.Windows.Thickness(0, 10, 0, 0)
    End Sub

End Class

' Keeps a local SQLite database file under LocalApplicationData, inside the folder named by
' myClasses.folPath, and runs schema, insert, update and select statements against it. Main calls
' checkingConnection, which opens the default database through CreateConnection and then builds
' the schema through CreateTable on that connection. InsertData keeps reusing the class-level
' sqlite_conn and creates it only when it is still Nothing. reset_internet starts a thread that
' runs ipconfig repeatedly, first with /release and then with /renew. QuadAnimation is a
' standalone WPF animation helper that does not touch the database.
Imports System.Data
Imports System.Data.SQLite
Imports System.Reflection

Class sqlite
    ''' <summary>
    ''' Shared by checkingConnection and InsertData: once set, later InsertData calls without a
    ''' connection argument run on this connection.
    ''' </summary>
    Dim sqlite_conn As SQLiteConnection = Nothing
    ''' <summary>
    ''' Base folder for every database path that CreateConnection builds.
    ''' </summary>
    Dim localAppData As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)

    Sub Main()
        checkingConnection()
    End Sub
    Sub checkingConnection()
        sqlite_conn = CreateConnection()
        CreateTable(sqlite_conn)
    End Sub
    ''' <summary>
    ''' Returns at once, because the work runs on a separate thread that is started at the end of
    ''' this method.
    ''' </summary>
    Public Sub reset_internet(ByVal kill_net_true As Boolean)
        Dim counter2 = 0
        ' The lambda captures counter2 and kill_net_true, so changes made inside it carry over
        ' from one loop pass to the next.
        Dim oThreadStart As New System.Threading.ThreadStart(
                   Sub()
                       While True
                           ' creates a IPConfig console process object
                           Using ipconfigProcess As New Process
                               Dim ipconfigStartInfo As New ProcessStartInfo
                               ipconfigStartInfo.CreateNoWindow = True ' Hides the Console window so a user won't see the process
                               ipconfigStartInfo.WindowStyle = ProcessWindowStyle.Hidden
                               ' SysNative only exists for a 32-bit process on 64-bit Windows,
                               ' where it reaches the real System32 instead of the redirected one.
                               Dim sysnative As String = "C:\Windows\SysNative\ipconfig.exe"
                               If IO.File.Exists(sysnative) Then
                                   ' x64 bit OS
                                   ipconfigStartInfo.FileName = sysnative
                               Else
                                   ' x86 bit OS
                                   ipconfigStartInfo.FileName = "C:\Windows\System32\ipconfig.exe"
                               End If
                               If kill_net_true Then
                                   ipconfigStartInfo.Arguments = "/release"
                                   ' Clearing the captured flag makes only the first pass release
                                   ' the address; every later pass renews it.
                                   kill_net_true = False
                               Else
                                   ipconfigStartInfo.Arguments = "/renew"
                               End If
                               Console.WriteLine(ipconfigStartInfo.Arguments)
                               ipconfigProcess.StartInfo = ipconfigStartInfo ' sets the StartInfo 
                               ipconfigProcess.Start() ' and starts it 
                               Dim getmac() As String = myClasses.GetWifiMac

                               Threading.Thread.Sleep(1500)
                               Console.WriteLine(getmac(0))
                               ' Exit needs counter2 above 5, so there are at least seven passes:
                               ' one /release and six /renew. Each pass sleeps 1.5 s, about 10.5 s
                               ' in total. After that, getmac(0) is evaluated as a Boolean and
                               ' decides whether the loop stops.
                               If getmac(0) And counter2 > 5 Then
                                   Exit While
                               Else
                                   counter2 = counter2 + 1
                                   Console.WriteLine(counter2)
                               End If
                           End Using
                       End While
                   End Sub)
        ' A new Thread is a foreground thread by default, so it keeps the process alive for as
        ' long as the loop runs.
        Dim oThread As New System.Threading.Thread(oThreadStart)
        oThread.Start()
    End Sub

    ''' <summary>
    ''' Builds the path LocalAppData\folPath\dbName.sjdb, which is ...\renmeLiaSysdba.sjdb by
    ''' default.
    ''' </summary>
    Public Function CreateConnection(Optional ByVal dbName As String = "renmeLiaSysdba", Optional ByVal mergeDBName As String = Nothing) As SQLiteConnection
        ' With default arguments the file is localAppData\folPath\renmeLiaSysdba.sjdb.
        Dim sqlite_conn As New SQLiteConnection("Data Source=" + localAppData + "\" + myClasses.folPath + "\" + dbName + ".sjdb;Version=3;New=True;Compress=True;")
        ' The password is set before Open, so it applies to the database when it is opened.
        sqlite_conn.SetPassword("DB_PASSWORD_PLACEHOLDER")
        Try
            sqlite_conn.Open()
            ' The second file is attached under the alias TEST, so statements can address its
            ' tables as TEST.tableName on this same connection.
            If mergeDBName IsNot Nothing Then
                Dim sqlite_cmd As SQLiteCommand = sqlite_conn.CreateCommand
                sqlite_cmd.CommandText = "ATTACH DATABASE @dbPath as 'TEST'"
                sqlite_cmd.Parameters.AddWithValue("@dbPath", localAppData + "\" + myClasses.folPath + "\" + mergeDBName + ".sjdb")
                sqlite_cmd.ExecuteNonQuery()
            End If
        Catch ex As Exception
            ' Failures are only logged to the console, e.g. "createconnection : ..."; the
            ' connection is still returned even if opening or attaching failed.
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
        End Try
        Return sqlite_conn
    End Function
    ''' <summary>
    ''' A fade from a to b over the given milliseconds with a quadratic ease.
    ''' </summary>
    Public Function QuadAnimation(a As Double, b As Double, milliseconds As Double) As System.Windows.Media.Animation.DoubleAnimation
        ' QuadraticEase keeps its default EasingMode of EaseOut, so the value moves fast near a
        ' and slows down as it nears b.
        Return New System.Windows.Media.Animation.DoubleAnimation(a, b, New System.Windows.Duration(TimeSpan.FromMilliseconds(milliseconds))) With {
            .EasingFunction = New System.Windows.Media.Animation.QuadraticEase()
        }
    End Function
    ''' <summary>
    ''' Runs any statement on conn and returns ExecuteNonQuery's count; the connection stays open
    ''' for the caller.
    ''' </summary>
    Public Function CreateNewTable(conn As SQLiteConnection, Optional ByVal query As String = Nothing) As Integer
        Dim sqlite_cmd As SQLiteCommand = conn.CreateCommand
        sqlite_cmd.CommandText = query
        Dim rows As Integer = sqlite_cmd.ExecuteNonQuery()
        sqlite_cmd.Dispose()
        Return rows
    End Function
    ''' <summary>
    ''' With dispose left True, conn is disposed together with the command. Pass False to run
    ''' several statements on one connection, then dispose it yourself.
    ''' </summary>
    Public Function updateQuery(conn As SQLiteConnection, Optional ByVal query As String = Nothing, Optional ByVal dispose As Boolean = True) As Integer
        Dim sqlite_cmd As SQLiteCommand = conn.CreateCommand
        sqlite_cmd.CommandText = query
        Dim rows As Integer = sqlite_cmd.ExecuteNonQuery
        If dispose Then
            sqlite_cmd.Dispose()
            conn.Dispose()
        End If
        Return rows
    End Function
    ''' <summary>
    ''' conn must already be open, as CreateConnection leaves it. IF NOT EXISTS makes repeated calls
    ''' harmless, and one command object is reused for all five statements.
    ''' </summary>
    Public Sub CreateTable(conn As SQLiteConnection, Optional ByVal query As String = Nothing)
        Dim tempString As String = Nothing
        Dim sqlite_cmd As SQLiteCommand = conn.CreateCommand
        ' Create the below tables based on the requirements

        tempString = "CREATE TABLE IF NOT EXISTS bundle_products (
	                    bp_id	INTEGER,
	                    bp_bID	TEXT NOT NULL,
	                    bp_uID	TEXT NOT NULL,
	                    bp_adminID	TEXT,
	                    bp_Name	TEXT NOT NULL,
	                    bp_isPaid	INTEGER NOT NULL DEFAULT 1,
	                    bp_offline_time	INTEGER NOT NULL DEFAULT 0,
	                    bp_offline_alloted	INTEGER NOT NULL DEFAULT 0,
	                    bp_vtype	TEXT DEFAULT 'AT',
	                    bp_views	REAL NOT NULL DEFAULT 0,
	                    bp_actID	TEXT NOT NULL,
	                    bp_actKey	TEXT NOT NULL,
	                    bp_validity	INTEGER NOT NULL DEFAULT 0,
	                    bp_expired	INTEGER DEFAULT 0,
	                    bp_activation	TEXT,
	                    bp_blocked	INTEGER DEFAULT 0,
	                    bp_online	INTEGER NOT NULL DEFAULT 1,
	                    bp_camera	INTEGER NOT NULL DEFAULT 1,
                        bp_deviceID	TEXT,
	                    bp_updated	VARCHAR(30),
	                    bp_avail	INTEGER NOT NULL DEFAULT 1,
	                    PRIMARY KEY(bp_id AUTOINCREMENT)
                    );"
        ' Executed right away, so a failure here throws before any of the later tables are
        ' created.
        sqlite_cmd.CommandText = tempString
        sqlite_cmd.ExecuteNonQuery()
        tempString = "CREATE TABLE IF NOT EXISTS activeProducts (
                        ap_id	INTEGER,
	                    ap_pID	VARCHAR(30),
	                    ap_bundleID	VARCHAR(30),
	                    ap_userID	VARCHAR(20),
	                    ap_adminID	VARCHAR(50),
	                    ap_pName	VARCHAR(128),
	                    ap_pKey 	VARCHAR(128),
	                    ap_Act_Key	VARCHAR(20),
	                    ap_Act_ID	VARCHAR(20),
	                    ap_Paid	INTEGER NOT NULL DEFAULT 1,
	                    ap_Total_Time	VARCHAR(15),
	                    ap_Total_Count	VARCHAR(10),
	                    ap_Given_Views	REAL NOT NULL DEFAULT 0,
                        ap_isBlocked	INTEGER NOT NULL DEFAULT 0,
	                    ap_Folder	VARCHAR(160),
	                    ap_isExpanded	VARCHAR(1) NOT NULL DEFAULT 0,
	                    ap_Activated	VARCHAR(2),
	                    ap_created	VARCHAR(20),       
	                    ap_deviceID	VARCHAR(30),       
	                    ap_avail	INTEGER NOT NULL DEFAULT 1,       
                    	PRIMARY KEY(ap_id AUTOINCREMENT)
                    );"

        sqlite_cmd.CommandText = tempString
        sqlite_cmd.ExecuteNonQuery()
        tempString = "CREATE TABLE IF NOT EXISTS productFiles (
	                    pf_id	INTEGER,
	                    pf_fID	VARCHAR(30) NOT NULL,
	                    pf_pID	VARCHAR(50) NOT NULL,
	                    pf_bID	VARCHAR(20) NOT NULL,
	                    pf_uID	VARCHAR(25) NOT NULL,
                        pf_Act_ID	VARCHAR(20),
	                    pf_fName	VARCHAR(128),
	                    pf_MasterID	VARCHAR(20),
	                    pf_duration	VARCHAR(20),
	                    pf_watched_time	INTEGER DEFAULT 0,
                        pf_watched_views	INTEGER DEFAULT 0,
	                    pf_extra_time	INTEGER DEFAULT 0,
                        pf_extra_view	INTEGER DEFAULT 0,
	                    pf_created	VARCHAR(30),
	                    pf_updated	VARCHAR(30),
	                    pf_video_time	INTEGER,
                        pf_available	INTEGER DEFAULT 1,
	                    pf_type	VARCHAR(10),	                   
	                    PRIMARY KEY(pf_id AUTOINCREMENT)
                    );"
        sqlite_cmd.CommandText = tempString
        sqlite_cmd.ExecuteNonQuery()

        tempString = "CREATE TABLE IF NOT EXISTS productUsage (productID VARCHAR(30),logoPath VARCHAR(50), productName VARCHAR(128),productCode VARCHAR(20),productActID VARCHAR(20),productUsageType VARCHAR(10),productTime VARCHAR(15),productViews VARCHAR(10),productUserID VARCHAR(20),productAuthor VARCHAR(30),isExpired INTEGER NOT NULL DEFAULT 0,isBlocked INTEGER NOT NULL DEFAULT 0,productExpiry VARCHAR(10),productPath VARCHAR(160),isExpanded VARCHAR(1),isAvail VARCHAR(2), openProduct VACHAR(2), created VARCHAR(20));"
        sqlite_cmd.CommandText = tempString
        sqlite_cmd.ExecuteNonQuery()

        tempString = "CREATE TABLE IF NOT EXISTS premiumUser(prime_actID VARCHAR(20),prime_deviceID	VARCHAR(40),prime_userID VARCHAR(10), prime_Expiry	VARCHAR(15), prime_Expired	VARCHAR(2));"
        sqlite_cmd.CommandText = tempString
        sqlite_cmd.ExecuteNonQuery()


        ' Only the command is disposed; the connection stays open for the caller.
        sqlite_cmd.Dispose()

    End Sub
    ''' <summary>
    ''' Connection precedence: an explicit sqlite_conn1 replaces the stored field for all later
    ''' calls; otherwise the stored connection is used. dbName is used only when nothing is stored
    ''' yet, e.g. InsertData(q, , "x") opens x.sjdb only on a first call.
    ''' </summary>
    Public Function InsertData(ByVal queryString As String, Optional ByVal sqlite_conn1 As SQLiteConnection = Nothing, Optional ByVal dbName As String = Nothing) As Integer
        Dim rowsAffected As Integer
        Try
            If sqlite_conn1 IsNot Nothing Then
                sqlite_conn = sqlite_conn1
            ElseIf sqlite_conn Is Nothing Then
                If dbName Is Nothing Then
                    sqlite_conn = CreateConnection()
                Else
                    sqlite_conn = CreateConnection(dbName)
                End If
            End If
            Dim sqlite_cmd As SQLiteCommand = sqlite_conn.CreateCommand()
            sqlite_cmd.CommandText = queryString
            ' Errors are caught below and reported as 0 rows, so 0 means either no row matched or
            ' the statement failed.
            rowsAffected = sqlite_cmd.ExecuteNonQuery()
            sqlite_cmd.Dispose()
        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
            rowsAffected = 0
        End Try

        Return rowsAffected
    End Function
    Public Function SelectData(ByVal queryString As String, Optional ByVal conn As SQLiteConnection = Nothing) As DataTable

        Try
            ' Fill opens a closed connection itself and closes it again afterwards. Without a
            ' connection the default database is queried.
            Dim mAdapter As New SQLiteDataAdapter(queryString, If(conn, CreateConnection()))

            ' The returned table is always named "mytable", whatever the query selects.
            Dim mtable As New DataTable("mytable")
            mAdapter.Fill(mtable)
            mAdapter.Dispose()
            Return mtable
        Catch ex As Exception
            Console.WriteLine(MethodBase.GetCurrentMethod().Name.ToLower().Replace("_", " ") + " : " + ex.ToString())
        End Try

        ' Reached only after an exception, so callers must check for Nothing before reading rows.
        Return Nothing
    End Function
End Class

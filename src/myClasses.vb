Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Management
Imports System.Net.Http
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading.Tasks
Imports System.Web.Script.Serialization

''' <summary>
''' Shared members every window calls: the data folder, the machine and network checks, the
''' trailer and JSON parsing, the app's cipher and the server calls. Nothing here touches WPF or
''' WMI while the module loads.
''' </summary>
Public Module myClasses

    ''' <summary>
    ''' The data folder under LocalApplicationData that holds the encrypted SQLite files. It is not
    ''' renmeLia_PDF, where DataBase.Create_file writes its plain .sjdb files.
    ''' </summary>
    Public Const folPath As String = "renroRio"

    ''' <summary>The publisher ID that bundle_products and activeProducts rows are filtered by.</summary>
    Public Const customID As String = "PUBLISHER_ID_PLACEHOLDER"

    ''' <summary>
    ''' Length of the licence trailer at the end of a protected file: the same last 3 MB that
    ''' listPaidProducts reads. It holds ASCII "key:value;key:value;" text padded to this length;
    ''' the encrypted content is the part before it.
    ''' </summary>
    Public Const ChunkSize As Integer = 1024 * 1024 * 3

    ' The app's own cipher key (32 characters) and IV (16 characters), placeholders as the
    ' database password is.
    Private Const CIPHER_KEY_PLACEHOLDER As String = "CIPHER_KEY_PLACEHOLDER_32_CHARS_"
    Private Const CIPHER_IV_PLACEHOLDER As String = "CIPHER_IV_16CHRS"

    ''' <summary>
    ''' Process names the watcher in Application leaves alone: the app itself, the processes it
    ''' starts and the Windows processes a session needs.
    ''' </summary>
    Public ReadOnly allowedProcesses As New List(Of String) From {
        "renroRio.exe", "cmd.exe", "taskkill.exe", "ipconfig.exe", "DisplaySwitch.exe", "conhost.exe",
        "System", "Idle", "Registry", "smss.exe", "csrss.exe", "wininit.exe", "winlogon.exe", "services.exe",
        "lsass.exe", "lsm.exe", "svchost.exe", "dwm.exe", "explorer.exe", "taskhost.exe", "taskhostw.exe",
        "taskhostex.exe", "sihost.exe", "ctfmon.exe", "fontdrvhost.exe", "dllhost.exe", "WmiPrvSE.exe",
        "RuntimeBroker.exe", "audiodg.exe", "spoolsv.exe", "SearchIndexer.exe", "SearchProtocolHost.exe",
        "SearchFilterHost.exe", "SearchUI.exe", "SearchApp.exe", "ShellExperienceHost.exe",
        "StartMenuExperienceHost.exe", "TextInputHost.exe", "ApplicationFrameHost.exe", "SecurityHealthService.exe",
        "MsMpEng.exe", "NisSrv.exe", "smartscreen.exe", "consent.exe", "LogonUI.exe", "userinit.exe",
        "UxSms.exe", "wuauclt.exe", "TrustedInstaller.exe", "TiWorker.exe", "backgroundTaskHost.exe",
        "msedge.exe", "chrome.exe", "firefox.exe", "iexplore.exe"}

    Private ReadOnly client As New HttpClient()
    Private board As String() = Nothing

    ''' <summary>The start of every server URL: the user setting weblink, e.g. "https://".</summary>
    Public Property weblink As String
        Get
            Return My.Settings.weblink
        End Get
        Set(value As String)
            My.Settings.weblink = value
        End Set
    End Property

    ''' <summary>The program's version, shown by ResendEmail.</summary>
    Public ReadOnly Property softwareVersion As String
        Get
            Return "Version " & Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString()
        End Get
    End Property

    ''' <summary>This machine's ID, stored with each activation (Motherboard()(2)).</summary>
    Public ReadOnly Property deviceID As String
        Get
            Return Motherboard()(2)
        End Get
    End Property

    ''' <summary>
    ''' {"True" or "False" for "a network is up", the MAC address of the first adapter that is up}.
    ''' </summary>
    Public Function GetWifiMac() As String()
        Dim result As String() = {"False", ""}
        Try
            For Each nic In NetworkInterface.GetAllNetworkInterfaces()
                If nic.OperationalStatus = OperationalStatus.Up AndAlso
                    nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback AndAlso
                    nic.NetworkInterfaceType <> NetworkInterfaceType.Tunnel Then
                    result(0) = "True"
                    result(1) = nic.GetPhysicalAddress().ToString()
                    Exit For
                End If
            Next
        Catch ex As Exception
            Console.WriteLine("getwifimac : " & ex.ToString())
        End Try
        Return result
    End Function

    ''' <summary>
    ''' {manufacturer, product, serial number} of the motherboard (WMI Win32_BaseBoard), read once;
    ''' element 2 is the machine ID. Empty strings where WMI is not available.
    ''' </summary>
    Public Function Motherboard() As String()
        If board Is Nothing Then
            Dim info As String() = {"", "", ""}
            Try
                Using searcher As New ManagementObjectSearcher("SELECT Manufacturer, Product, SerialNumber FROM Win32_BaseBoard")
                    For Each mo As ManagementObject In searcher.Get()
                        info(0) = Convert.ToString(mo("Manufacturer")).Trim()
                        info(1) = Convert.ToString(mo("Product")).Trim()
                        info(2) = Convert.ToString(mo("SerialNumber")).Trim()
                        Exit For
                    Next
                End Using
            Catch ex As Exception
                Console.WriteLine("motherboard : " & ex.ToString())
            End Try
            board = info
        End If
        Return board
    End Function

    ''' <summary>
    ''' Keeps a window out of screen captures (flag True) or lets it be captured again (False).
    ''' Returns whether Windows accepted the change. The window is a System.Windows.Window.
    ''' </summary>
    Public Function ScreenShotProtect(window As Object, flag As Boolean) As Boolean
        Try
            Dim hwnd As IntPtr = New System.Windows.Interop.WindowInteropHelper(CType(window, System.Windows.Window)).EnsureHandle()
            Return NativeMethods.SetWindowDisplayAffinity(hwnd, If(flag, NativeMethods.WDA_MONITOR, NativeMethods.WDA_NONE))
        Catch ex As Exception
            Console.WriteLine("screenshotprotect : " & ex.ToString())
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The key:value pairs of text, e.g. Split_me2("a:1;b:2", ";"c, ":"c) gives {a=1, b=2}. A pair
    ''' splits at its first keySep; spaces and NUL padding around keys and values are dropped,
    ''' pieces without keySep are skipped and a repeated key keeps its last value.
    ''' </summary>
    Public Function Split_me2(text As String, pairSep As Char, keySep As Char) As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        Dim pad As Char() = {" "c, ControlChars.NullChar, ControlChars.Cr, ControlChars.Lf, ControlChars.Tab}
        For Each piece In text.Split(pairSep)
            Dim at = piece.IndexOf(keySep)
            If at > 0 Then
                result(piece.Substring(0, at).Trim(pad)) = piece.Substring(at + 1).Trim(pad)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Parses a JSON object: nested objects become Dictionary(Of String, Object), arrays Object().
    ''' </summary>
    Public Function jsonToDictionary(json As String) As Dictionary(Of String, Object)
        Return CType(ParseJson(json), Dictionary(Of String, Object))
    End Function

    Public Function objToJson(obj As Object) As String
        Return New JavaScriptSerializer().Serialize(obj)
    End Function

    ''' <summary>The rows of a DataTable as a JSON array of {column: value} objects.</summary>
    Public Function GetJson(dt As DataTable) As String
        Dim rows As New List(Of Dictionary(Of String, Object))
        For Each dr As DataRow In dt.Rows
            Dim row As New Dictionary(Of String, Object)
            For Each col As DataColumn In dt.Columns
                row(col.ColumnName) = If(IsDBNull(dr(col)), Nothing, dr(col))
            Next
            rows.Add(row)
        Next
        Return objToJson(rows)
    End Function

    Private Function ParseJson(json As String) As Object
        Return New JavaScriptSerializer() With {.MaxJsonLength = Integer.MaxValue}.DeserializeObject(json)
    End Function

    ''' <summary>The IV bytes of the cipher (AES-CBC, PKCS7) from 16 characters.</summary>
    Public Function CreateIV(text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>The 256-bit key bytes of the cipher (AES-CBC, PKCS7) from 32 characters.</summary>
    Public Function CreateKey(text As String) As Byte()
        Return Encoding.ASCII.GetBytes(text)
    End Function

    ''' <summary>text (UTF-8) encrypted with the app's key: AES-256, CBC, PKCS7 padding.</summary>
    Public Function get_encrypted(text As String) As Byte()
        Using cipher As Aes = NewAppCipher()
            Using enc = cipher.CreateEncryptor()
                Dim plain = Encoding.UTF8.GetBytes(text)
                Return enc.TransformFinalBlock(plain, 0, plain.Length)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The text of bytes made by get_encrypted. Bytes not encrypted with the app's key throw a
    ''' CryptographicException.
    ''' </summary>
    Public Function get_decrypted(bytes As Byte()) As String
        Using cipher As Aes = NewAppCipher()
            Using dec = cipher.CreateDecryptor()
                Return Encoding.UTF8.GetString(dec.TransformFinalBlock(bytes, 0, bytes.Length))
            End Using
        End Using
    End Function

    Private Function NewAppCipher() As Aes
        Dim cipher As Aes = Aes.Create()
        cipher.Mode = CipherMode.CBC
        cipher.Padding = PaddingMode.PKCS7
        cipher.Key = CreateKey(CIPHER_KEY_PLACEHOLDER)
        cipher.IV = CreateIV(CIPHER_IV_PLACEHOLDER)
        Return cipher
    End Function

    ''' <summary>
    ''' Posts multipart form data to uri and returns the reply parsed from JSON (Dictionary(Of
    ''' String, Object) with Object() arrays, for late binding), or Nothing when the request fails or
    ''' the reply is not JSON.
    ''' </summary>
    Public Async Function data_with_image(uri As Uri, content As MultipartFormDataContent) As Task(Of Object)
        Try
            Using response = Await client.PostAsync(uri, content)
                Return ParseJson(Await response.Content.ReadAsStringAsync())
            End Using
        Catch ex As Exception
            Console.WriteLine("data with image : " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Posts fields as a form to weblink + "portal.example/_process/" + page and returns the reply
    ''' text, or Nothing when the request fails.
    ''' </summary>
    Private Async Function PostForm(page As String, fields As Dictionary(Of String, String)) As Task(Of String)
        Try
            Using content As New FormUrlEncodedContent(fields)
                Using response = Await client.PostAsync(New Uri(weblink + "portal.example/_process/" + page), content)
                    Return Await response.Content.ReadAsStringAsync()
                End Using
            End Using
        Catch ex As Exception
            Console.WriteLine(page & " : " & ex.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>Resend verification; the reply is "code:...,errormsg:..." text.</summary>
    Public Function Zaldenix_docs_verify(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_verify.php", data)
    End Function

    ''' <summary>The image strip's URIs as JSON {"code", "data": [uri, ...]}.</summary>
    Public Function Zaldenix_docs_getImages(data As Dictionary(Of String, String), files As Object) As Task(Of String)
        Return PostForm("_docs_getImages.php", data)
    End Function

    Public Function Zaldenix_doc_update_paid(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_update_paid.php", data)
    End Function

    Public Function Zaldenix_doc_update_free(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_update_free.php", data)
    End Function

    Public Function Zaldenix_doc_treeView(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_treeView.php", data)
    End Function

    Public Function UpdateUserViews(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_update_user_views.php", data)
    End Function

    Public Function activateNewFreeProductfx(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_activate_free.php", data)
    End Function

    Public Function Zaldenix_doc_request_view(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_request_view.php", data)
    End Function

    Public Function getViewsUpdateFetch(data As Dictionary(Of String, String)) As Task(Of String)
        Return PostForm("_docs_views_update_fetch.php", data)
    End Function
End Module

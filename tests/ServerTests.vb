Imports System.Data
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Threading.Tasks
Imports Xunit

''' <summary>
''' Server calls of the start and activation paths, each posted through myClasses to the vendor
''' server stand-in (stubs/server) listening on a free port of 127.0.0.1.
''' </summary>
<Collection("default database")>
Public Class ServerTests
    Implements IDisposable

    Private ReadOnly listener As HttpListener
    Private ReadOnly baseUrl As String

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        listener = Global.StubServer.StubServer.Start(port)
        baseUrl = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub

    Private Shared Function Form(ParamArray fields As String()) As MultipartFormDataContent
        Dim content As New MultipartFormDataContent
        For i = 0 To fields.Length - 1 Step 2
            content.Add(New StringContent(fields(i + 1)), fields(i))
        Next
        Return content
    End Function

    <Fact>
    Public Async Function Sign_in_is_answered_with_the_user_record() As Task
        Dim response As Object = Await renroRio.myClasses.data_with_image(New Uri(baseUrl & "portal.example/_process/_docs_signin.php"),
            Form("zaldenix_regID", "u42", "zaldenix_passPin", "1234", "zaldenix_mobile", "5550100"))
        Assert.NotNull(response)
        Assert.Equal("200", response("code").ToString())
        Assert.Equal("u42", response("data")("user_id").ToString())
        Assert.Equal("1234", response("data")("user_pin").ToString())
    End Function

    <Fact>
    Public Async Function Activation_is_refused_with_an_errormsg() As Task
        Dim response As Object = Await renroRio.myClasses.data_with_image(New Uri(baseUrl & "shop.example/_process/_docs_verify_Activate_Paid.php"),
            Form("zaldenix_regID", "u42", "zaldenix_passPin", "1234", "zaldenix_pactId", "A1", "zaldenix_pactKey", "K1"))
        Assert.NotNull(response)
        Assert.Equal("301", response("code").ToString())
        Assert.False(String.IsNullOrEmpty(response("errormsg").ToString()))
    End Function

    <Fact>
    Public Async Function Text_call_update_is_refused() As Task
        renroRio.myClasses.weblink = baseUrl
        Dim reply As String = Await renroRio.myClasses.Zaldenix_doc_update_paid(New Dictionary(Of String, String) From {{"zaldenix_regID", "u42"}, {"zaldenix_passPin", "1234"}})
        Assert.Equal("301", renroRio.myClasses.jsonToDictionary(reply)("code").ToString())
    End Function

    <Fact>
    Public Sub User_tables_exist_after_sqlite_Main_and_CreateTable()
        IO.Directory.CreateDirectory(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), renroRio.myClasses.folPath))
        Dim sql As New renroRio.sqlite
        sql.Main()
        Dim userID = "u" & Guid.NewGuid().ToString("N")
        sql.CreateTable(sql.CreateConnection(userID & "ZA"))
        Dim dt = sql.SelectData("SELECT name FROM sqlite_master WHERE type = 'table'", sql.CreateConnection(userID & "ZA"))
        Dim names = dt.Rows.Cast(Of DataRow).Select(Function(r) r("name").ToString()).ToList()
        Assert.Contains("bundle_products", names)
        Assert.Contains("activeProducts", names)
        Assert.Contains("productFiles", names)
    End Sub
End Class

' Stand-in for the vendor's sign-in and licence server, which can't be had. It listens on
' 127.0.0.1 and answers the _process/_docs_*.php pages that renroRio posts to, from what it is
' sent: sign-in returns the user's record built from the request, resend verification the
' "code:200,errormsg:..." text, images the URIs of the image files in FOLDER (served to a GET, an
' empty list without one), and every activation, product list, update, view and request page
' refuses (code 301), as a licence server stand-in must.
' Start: StubServer.exe PORT [FOLDER], then point the weblink setting at http://127.0.0.1:PORT/
Imports System.Collections.Generic
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Web.Script.Serialization

Public Class StubServer

    Public Shared Sub Main(args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 8080)
        Start(port, If(args.Length > 1, Path.GetFullPath(args(1)), Nothing))
        Console.WriteLine("Stand-in server on http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on http://127.0.0.1:port/ and answers requests on a background thread
    ''' until the returned listener is stopped. The image files of imageFolder are listed and served.
    ''' </summary>
    Public Shared Function Start(port As Integer, Optional imageFolder As String = Nothing) As HttpListener
        Dim images As New List(Of String)
        If imageFolder IsNot Nothing Then
            For Each file In Directory.GetFiles(imageFolder)
                If Regex.IsMatch(file, "\.(png|jpe?g|gif|bmp)$", RegexOptions.IgnoreCase) Then images.Add(Path.GetFileName(file))
            Next
        End If
        Dim imageUris = images.Select(Function(name) "http://127.0.0.1:" & port & "/" & Uri.EscapeDataString(name)).ToArray()
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Dim t As New Thread(Sub()
                                While listener.IsListening
                                    Dim ctx As HttpListenerContext
                                    Try
                                        ctx = listener.GetContext()
                                    Catch ex As Exception
                                        Exit While
                                    End Try
                                    Try
                                        Dim page = Uri.UnescapeDataString(ctx.Request.Url.Segments.Last())
                                        Dim bytes As Byte()
                                        If ctx.Request.HttpMethod = "GET" And images.Contains(page) Then
                                            bytes = File.ReadAllBytes(Path.Combine(imageFolder, page))
                                            ctx.Response.ContentType = "application/octet-stream"
                                        Else
                                            bytes = Encoding.UTF8.GetBytes(Answer(page, ReadForm(ctx.Request), imageUris))
                                            ctx.Response.ContentType = "text/plain; charset=utf-8"
                                        End If
                                        ctx.Response.ContentLength64 = bytes.Length
                                        ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                    Catch ex As Exception
                                        Console.WriteLine(ex.ToString())
                                        ctx.Response.StatusCode = 500
                                    End Try
                                    ctx.Response.Close()
                                End While
                            End Sub)
        t.IsBackground = True
        t.Start()
        Return listener
    End Function

    ''' <summary>The reply for the page named by the last path segment.</summary>
    Private Shared Function Answer(page As String, form As Dictionary(Of String, String), imageUris As String()) As String
        Dim f = Function(key As String) If(form.ContainsKey(key), form(key).Trim(), "")
        Dim json As New JavaScriptSerializer
        Select Case page.ToLowerInvariant()
            Case "_docs_signin.php"
                If f("zaldenix_regID") = "" Or f("zaldenix_passPin") = "" Then
                    Return json.Serialize(New Dictionary(Of String, Object) From {{"code", 301}, {"errormsg", "Registration ID and pass pin are required"}})
                End If
                Dim user As New Dictionary(Of String, Object) From {
                    {"user_id", f("zaldenix_regID")},
                    {"user_pin", f("zaldenix_passPin")},
                    {"user_mobile", f("zaldenix_mobile")},
                    {"user_name", "User " & f("zaldenix_regID")},
                    {"user_email", f("zaldenix_regID") & "@user.example"},
                    {"is_premium", 0}}
                Return json.Serialize(New Dictionary(Of String, Object) From {{"code", 200}, {"errormsg", "Signed in"}, {"data", user}})
            Case "_docs_verify.php"
                ' Split_me2(text, ",", ":") reads this, so the message holds neither separator.
                If f("reg_email") = "" Or f("reg_mobile") = "" Then
                    Return "code:301,errormsg:Registered mobile number and email-id are required"
                End If
                Return "code:200,errormsg:Verification sent to " & f("reg_email").Replace(",", " ").Replace(":", " ")
            Case "_docs_getimages.php"
                Return json.Serialize(New Dictionary(Of String, Object) From {{"code", 200}, {"errormsg", ""}, {"data", imageUris}})
            Case Else
                Return json.Serialize(New Dictionary(Of String, Object) From {{"code", 301}, {"errormsg", "Refused by the stand-in licence server"}})
        End Select
    End Function

    ''' <summary>The form fields of a multipart/form-data or urlencoded body.</summary>
    Private Shared Function ReadForm(request As HttpListenerRequest) As Dictionary(Of String, String)
        Dim form As New Dictionary(Of String, String)
        If Not request.HasEntityBody Then Return form
        Dim body As String
        Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
            body = reader.ReadToEnd()
        End Using
        Dim contentType = If(request.ContentType, "")
        Dim boundary = Regex.Match(contentType, "boundary=""?([^"";]+)""?")
        If boundary.Success Then
            For Each part In body.Split(New String() {"--" & boundary.Groups(1).Value}, StringSplitOptions.None)
                Dim headerEnd = part.IndexOf(vbCrLf & vbCrLf)
                If headerEnd < 0 Then Continue For
                Dim name = Regex.Match(part.Substring(0, headerEnd), "name=""?([^"";\r\n]+)""?")
                If Not name.Success Then Continue For
                Dim value = part.Substring(headerEnd + 4)
                If value.EndsWith(vbCrLf) Then value = value.Substring(0, value.Length - 2)
                form(name.Groups(1).Value) = value
            Next
        Else
            For Each pair In body.Split("&"c)
                If pair = "" Then Continue For
                Dim kv = pair.Split(New Char() {"="c}, 2)
                form(Uri.UnescapeDataString(kv(0).Replace("+", " "))) = If(kv.Length > 1, Uri.UnescapeDataString(kv(1).Replace("+", " ")), "")
            Next
        End If
        Return form
    End Function
End Class

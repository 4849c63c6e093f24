Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Namespace LORVARA.Tests

' 读写同一组设置或环境变量的测试，不与其他测试同时运行
<CollectionDefinition("Shared state", DisableParallelization:=True)>
Public Class SharedStateCollection
End Class

''' <summary>
''' Each instance starts its own SignInServer and points the cloud settings at it, and Dispose
''' clears every cloud setting these tests touch.
''' </summary>
<Collection("Shared state")>
Public Class ModCloudAccountTests
    Implements IDisposable

    ''' <summary>本机的假登录服务：与 ModCloudAccount 调用的 auth/v1 接口同样应答，并记下收到的请求。</summary>
    Private Class SignInServer
        Implements IDisposable
        ''' <summary>
        ''' The free port is chosen when the server object is created; every request goes to this
        ''' address.
        ''' </summary>
        Public ReadOnly Url As String = $"http://127.0.0.1:{FreePort()}/"
        ''' <summary>
        ''' Serve appends to this list under SyncLock. Each entry keeps the path with its query, the
        ''' apikey header, the Authorization header and the parsed JSON body.
        ''' </summary>
        Public ReadOnly Requests As New List(Of (Path As String, ApiKey As String, Bearer As String, Body As JObject))
        Private ReadOnly Listener As New HttpListener

        Public Sub New()
            Listener.Prefixes.Add(Url)
            Listener.Start()
            ' Serve runs on a pool thread, so the constructor returns as soon as the listener is
            ' up.
            Task.Run(AddressOf Serve)
        End Sub

        Private Async Sub Serve()
            Try
                While Listener.IsListening
                    Dim Context = Await Listener.GetContextAsync()
                    Dim Req = Context.Request
                    ' An empty body is recorded as an empty JObject so tests can index it without
                    ' null checks. A body that is not JSON makes JObject.Parse throw, which ends
                    ' the loop.
                    Dim Text = New IO.StreamReader(Req.InputStream).ReadToEnd()
                    Dim Body = If(Text = "", New JObject, JObject.Parse(Text))
                    SyncLock Requests
                        Requests.Add((Req.Url.PathAndQuery, Req.Headers("apikey"), Req.Headers("Authorization"), Body))
                    End SyncLock
                    Dim Answer As String = ""
                    ' A password grant succeeds only for "right", giving at1 and rt1; otherwise it
                    ' gets 400 with an error_description. A refresh always returns at2 and rt2,
                    ' and logout returns 204 with no body. Any other path gets 200 with an empty
                    ' body.
                    Select Case Req.Url.PathAndQuery
                        Case "/auth/v1/token?grant_type=password"
                            If CStr(Body("password")) = "right" Then
                                Answer = "{""access_token"":""at1"",""refresh_token"":""rt1"",""token_type"":""bearer""}"
                            Else
                                Context.Response.StatusCode = 400
                                Answer = "{""error"":""invalid_grant"",""error_description"":""Invalid login credentials""}"
                            End If
                        Case "/auth/v1/token?grant_type=refresh_token"
                            Answer = "{""access_token"":""at2"",""refresh_token"":""rt2""}"
                        Case "/auth/v1/logout"
                            Context.Response.StatusCode = 204
                    End Select
                    Dim Bytes = Encoding.UTF8.GetBytes(Answer)
                    ' Nothing is written for an empty answer, as with the 204 logout reply.
                    If Bytes.Length > 0 Then Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
                    Context.Response.Close()
                End While
            Catch ' 关闭时 GetContextAsync 抛出
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener makes the pending GetContextAsync throw, which ends Serve.
            Listener.Close()
        End Sub
    End Class

    Friend Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free loopback port, and the probe stops at once so the test
        ' server can bind it.
        Dim Probe As New TcpListener(IPAddress.Loopback, 0)
        Probe.Start()
        FreePort = CType(Probe.LocalEndpoint, IPEndPoint).Port
        Probe.Stop()
    End Function

    ''' <summary>只带过期时间（Unix 秒）的访问令牌，签名不校验。</summary>
    Friend Shared Function Jwt(Exp As Long) As String
        ' The header and signature are the fixed strings h and s; only the payload {"exp":Exp} is
        ' encoded. It is base64url: "=" padding removed, "+" turned into "-" and "/" into "_".
        Return "h." & Convert.ToBase64String(Encoding.UTF8.GetBytes($"{{""exp"":{Exp}}}")).TrimEnd("="c).Replace("+", "-").Replace("/", "_") & ".s"
    End Function

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets a fresh server with an empty
    ''' request list.
    ''' </summary>
    Private ReadOnly Server As New SignInServer

    Public Sub New()
        ' The cloud client is pointed at this server before any test body runs.
        Settings.Set("CloudSupabaseUrl", Server.Url)
        Settings.Set("CloudSupabaseAnonKey", "anon")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        ' The logged-out state is restored so later tests in the shared collection see no tokens.
        For Each Key In {"CloudSupabaseUrl", "CloudSupabaseAnonKey", "CloudAccessToken", "CloudRefreshToken", "CloudUserEmail"}
            Settings.Set(Key, "")
        Next
    End Sub

    ' Job: 用邮箱与密码登录，保存令牌与邮箱；被拒绝时给出服务端的说明
    <Fact>
    Public Async Function SignIn_StoresTokensAndEmail_RefusedGivesItsText() As Task
        ' A correct password stores both tokens and the email. Exactly one request is sent, and it
        ' carries the anon key.
        Dim Result = Await ModCloudAccount.SignInAsync("a@example.com", "right")
        Assert.True(Result.Ok)
        Assert.Equal("登录成功！欢迎回来，a@example.com。", Result.Message)
        Assert.Equal("at1", CStr(Settings.Get("CloudAccessToken")))
        Assert.Equal("rt1", CStr(Settings.Get("CloudRefreshToken")))
        Assert.Equal("a@example.com", ModCloudAccount.GetUserEmail())
        Dim Sent = Server.Requests.Single()
        Assert.Equal("anon", Sent.ApiKey)
        Assert.Equal("a@example.com", CStr(Sent.Body("email")))

        ' A refused login returns the server's error_description as its message and leaves the
        ' earlier tokens in place.
        Result = Await ModCloudAccount.SignInAsync("a@example.com", "wrong")
        Assert.False(Result.Ok)
        Assert.Equal("Invalid login credentials", Result.Message)
        Assert.Equal("at1", CStr(Settings.Get("CloudAccessToken")))
    End Function

    ' Job: 令牌将在 5 分钟内过期时先刷新会话；还早时不发请求
    <Fact>
    Public Async Function EnsureValidToken_RefreshesNearExpiry_KeepsALaterOne() As Task
        ' An expiry 100 s away is inside the 5-minute (300 s) window. A refresh is therefore sent
        ' with rt1, and both tokens are replaced while the email is kept.
        Settings.Set("CloudAccessToken", Jwt(GetUnixTimestampUtc() + 100))
        Settings.Set("CloudRefreshToken", "rt1")
        Settings.Set("CloudUserEmail", "a@example.com")
        Assert.True(Await ModCloudAccount.EnsureValidTokenAsync())
        Assert.Equal("rt1", CStr(Server.Requests.Single().Body("refresh_token")))
        Assert.Equal("at2", CStr(Settings.Get("CloudAccessToken")))
        Assert.Equal("rt2", CStr(Settings.Get("CloudRefreshToken")))
        Assert.Equal("a@example.com", ModCloudAccount.GetUserEmail())

        ' With expiry 3600 s away no request is made, so the list still holds only the earlier
        ' refresh.
        Settings.Set("CloudAccessToken", Jwt(GetUnixTimestampUtc() + 3600))
        Assert.True(Await ModCloudAccount.EnsureValidTokenAsync())
        Assert.Single(Server.Requests)
    End Function

    ' Job: 退出登录后令牌与邮箱立即清空，需要登录的功能随之拒绝
    <Fact>
    Public Async Function SignOut_ClearsTokens_ThenRequireLoginRefuses() As Task
        Assert.True((Await ModCloudAccount.SignInAsync("a@example.com", "right")).Ok)
        Assert.True(ModCloudAccount.RequireLogin("聊天室"))

        ' Logout sends the access token held at that moment (at1) as Bearer. Afterwards every
        ' stored value is empty, so IsLoggedIn and RequireLogin both report False.
        Await ModCloudAccount.SignOut()
        Assert.Equal(("/auth/v1/logout", "Bearer at1"), (Server.Requests.Last().Path, Server.Requests.Last().Bearer))
        Assert.Equal("", CStr(Settings.Get("CloudAccessToken")))
        Assert.Equal("", CStr(Settings.Get("CloudRefreshToken")))
        Assert.Equal("", ModCloudAccount.GetUserEmail())
        Assert.False(ModCloudAccount.IsLoggedIn())
        Assert.False(ModCloudAccount.RequireLogin("聊天室"))
    End Function

End Class
End Namespace

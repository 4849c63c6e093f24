Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports MeloongCore
Imports Newtonsoft.Json.Linq

Namespace LORVARA.Tests
''' <summary>
''' Shares the "Shared state" collection, which disables parallel runs, with the cloud account
''' tests, because both write CloudAccessToken and other settings.
''' </summary>
<Collection("Shared state")>
Public Class ModChatTests

    Private Shared Async Function SendAsync(Socket As WebSocket, Json As String) As Task
        ' Each JSON string goes out as one complete text frame.
        Await Socket.SendAsync(Encoding.UTF8.GetBytes(Json), WebSocketMessageType.Text, True, CancellationToken.None)
    End Function

    Private Shared Async Function ReceiveAsync(Socket As WebSocket) As Task(Of JObject)
        ' A single ReceiveAsync reads into a 4096-byte buffer. A message must therefore arrive in
        ' one frame of at most 4096 bytes to parse.
        Dim Buffer(4095) As Byte
        Dim Result = Await Socket.ReceiveAsync(New ArraySegment(Of Byte)(Buffer), CancellationToken.None)
        Return JObject.Parse(Encoding.UTF8.GetString(Buffer, 0, Result.Count))
    End Function

    ' Job: 聊天室连上后先用云端令牌认证，收到历史、消息、在线人数与错误提示，发出的消息到达服务端
    <Fact>
    Public Async Function Connect_AuthsWithToken_RaisesEvents_SendReachesServer() As Task
        Dim Url = $"http://127.0.0.1:{ModCloudAccountTests.FreePort()}/ws/"
        ' The token expires an hour from now, well outside any refresh window.
        Dim Token = ModCloudAccountTests.Jwt(GetUnixTimestampUtc() + 3600)
        Dim Received As New List(Of JObject)
        ' RunContinuationsAsynchronously stops the awaiting test code from running inline on the
        ' server task or event thread that completes these sources.
        Dim SentByClient As New TaskCompletionSource(Of JObject)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim Events As New List(Of String)
        Dim AllArrived As New TaskCompletionSource(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim OnConnected As ModChat.ConnectedEventHandler = Sub(User) Events.Add("hello " & User)
        Dim OnHistory As ModChat.HistoryReceivedEventHandler = Sub(List) Events.Add(String.Join(",", List.Select(Function(M) $"hist {M.Name}:{M.Text}")))
        Dim OnMessage As ModChat.MessageReceivedEventHandler = Sub(M) Events.Add($"msg {M.Name}:{M.Text}@{M.Ts}")
        Dim OnOnline As ModChat.OnlineCountChangedEventHandler = Sub(N) Events.Add($"online {N}")
        Dim OnSystem As ModChat.SystemMessageEventHandler = Sub(Text)
                                                                Events.Add(Text)
                                                                ' The error is the last message the server sends, so
                                                                ' its "⚠" system text shows that every earlier event
                                                                ' has already been raised.
                                                                If Text.StartsWith("⚠") Then AllArrived.TrySetResult()
                                                            End Sub
        AddHandler ModChat.Connected, OnConnected
        AddHandler ModChat.HistoryReceived, OnHistory
        AddHandler ModChat.MessageReceived, OnMessage
        AddHandler ModChat.OnlineCountChanged, OnOnline
        AddHandler ModChat.SystemMessage, OnSystem
        Using Listener As New HttpListener
            Listener.Prefixes.Add(Url)
            Listener.Start()
            ' The server reads the auth frame, then pushes hello, history, message, online count
            ' and error in that order. It then waits for one frame from the client.
            Dim Server = Task.Run(
                Async Function()
                    Dim Context = Await Listener.GetContextAsync()
                    Dim Socket = (Await Context.AcceptWebSocketAsync(Nothing)).WebSocket
                    Received.Add(Await ReceiveAsync(Socket))
                    Await SendAsync(Socket, "{""type"":""hello"",""user"":""a@example.com""}")
                    Await SendAsync(Socket, "{""type"":""hist"",""list"":[{""email"":""b@example.com"",""text"":""早""}]}")
                    Await SendAsync(Socket, "{""type"":""msg"",""user"":""b@example.com"",""name"":""B"",""text"":""hi"",""ts"":1700000000000}")
                    Await SendAsync(Socket, "{""type"":""online"",""n"":3}")
                    Await SendAsync(Socket, "{""type"":""error"",""msg"":""发送太快""}")
                    SentByClient.TrySetResult(Await ReceiveAsync(Socket))
                End Function)
            Try
                ' 未登录时不连接
                Settings.Set("CloudAccessToken", "")
                ' With an empty token ConnectAsync returns False and raises exactly one system
                ' message mentioning re-login; Single fails on zero or several events.
                Assert.False(Await ModChat.ConnectAsync())
                Assert.Contains("重新登录", Events.Single())
                Events.Clear()

                Settings.Set("CloudAccessToken", Token)
                ' The listener prefix uses http, and the client is given the same address with ws.
                Settings.Set("ChatServerUrl", Url.Replace("http://", "ws://"))
                Assert.True(Await ModChat.ConnectAsync())
                Await AllArrived.Task.WaitAsync(TimeSpan.FromSeconds(10))
                ' The expected list fixes both order and wording. The history entry carries only
                ' an email, so "hist b:早" expects the name to be the part before "@". The ts value
                ' comes through unchanged.
                Assert.Equal({"hello a@example.com", "hist b:早", "msg B:hi@1700000000000", "online 3", "⚠ 发送太快"}, Events)
                ' The first frame the server received must be exactly the auth message holding the
                ' stored token, compared in compact form.
                Assert.Equal("{""type"":""auth"",""token"":""" & Token & """}", Received.Single().ToString(Newtonsoft.Json.Formatting.None))

                Await ModChat.SendTextAsync("你好")
                ' Sent text reaches the server as {"type":"msg","text":...} with no other fields.
                Assert.Equal("{""type"":""msg"",""text"":""你好""}", (Await SentByClient.Task.WaitAsync(TimeSpan.FromSeconds(10))).ToString(Newtonsoft.Json.Formatting.None))
            Finally
                ' ModChat's events are shared, so the handlers are removed or they would keep
                ' writing into this test's lists during later tests. The settings are emptied for
                ' the same reason.
                ModChat.Disconnect()
                RemoveHandler ModChat.Connected, OnConnected
                RemoveHandler ModChat.HistoryReceived, OnHistory
                RemoveHandler ModChat.MessageReceived, OnMessage
                RemoveHandler ModChat.OnlineCountChanged, OnOnline
                RemoveHandler ModChat.SystemMessage, OnSystem
                Settings.Set("CloudAccessToken", "")
                Settings.Set("ChatServerUrl", "")
            End Try
        End Using
    End Function

End Class
End Namespace

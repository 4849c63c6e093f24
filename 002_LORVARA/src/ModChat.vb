' Runs a WebSocket chat client held in module-level state. ConnectAsync refreshes the cloud token,
' opens the socket, sends an auth frame, and then starts a background thread running ReceiveLoop.
' ReceiveLoop joins frames into whole UTF-8 texts and passes each one to ProcessMessage, which
' reads the JSON "type" field and raises the matching event through RunInUi. Client, ReceiveThread
' and IsRunning are shared by all methods, and ConnectAsync calls Disconnect first so that a new
' connection replaces the old one.
Imports System.Text
Imports System.Threading
Imports MeloongCore

Namespace LORVARA
    Module ModChat

        ''' <summary>
        ''' Chat entry passed to listeners; history entries keep Ts at 0 and take Name from the
        ''' email's local part.
        ''' </summary>
        Public Class ChatMessage
            Public User As String = ""
            Public Name As String = ""
            Public Text As String = ""
            Public Ts As Long = 0
        End Class

        Public Event Connected(User As String)
        Public Event MessageReceived(Message As ChatMessage)
        Public Event HistoryReceived(Messages As List(Of ChatMessage))
        Public Event OnlineCountChanged(Count As Integer)
        Public Event SystemMessage(Text As String)
        Public Event Disconnected()

        Private Client As Net.WebSockets.ClientWebSocket = Nothing
        Private ReceiveThread As Thread = Nothing
        ''' <summary>
        ''' Checked by ReceiveLoop on every pass, so clearing it in Disconnect ends the loop after
        ''' the pending receive returns.
        ''' </summary>
        Private IsRunning As Boolean = False

        Public ReadOnly Property IsConnected As Boolean
            Get
                Try
                    ' Reading State on a disposed client can throw, so any exception is reported
                    ' as not connected.
                    Return Client IsNot Nothing AndAlso Client.State = Net.WebSockets.WebSocketState.Open
                Catch
                    Return False
                End Try
            End Get
        End Property

        Public Function GetServerUrl() As String
            Try
                ' A blank setting, or any exception while reading it, falls through to the fixed
                ' default URL below.
                Dim url = CStr(Settings.Get("ChatServerUrl", Nothing)).Trim()
                ' 聊天走 /ws 路径，兼容旧配置 /chat
                If url.Contains("workers.dev/chat") Then url = url.Replace("workers.dev/chat", "workers.dev/ws")
                If url <> "" Then Return url
            Catch
            End Try
            Return "wss://chat.example/ws"
        End Function

        Public Sub Disconnect()
            IsRunning = False
            Try
                If Client IsNot Nothing AndAlso Client.State = WebSockets.WebSocketState.Open Then
                    ' The close handshake gets at most 500 ms so that Disconnect never blocks for
                    ' long; a timeout or failure is ignored.
                    Client.CloseAsync(WebSockets.WebSocketCloseStatus.NormalClosure, "bye", Threading.CancellationToken.None).Wait(500)
                End If
            Catch
            End Try
            Try
                Client?.Dispose()
            Catch
            End Try
            ' A null Client also makes the receive loop's While condition false.
            Client = Nothing
        End Sub

        Private Sub ReceiveLoop()
            ' Messages longer than 4096 bytes are collected in received until EndOfMessage, so a
            ' 10,000-byte message arrives as 4096 + 4096 + 1808 bytes and is decoded once.
            Dim buffer = New Byte(4095) {}
            Dim received As New IO.MemoryStream()
            Try
                While IsRunning AndAlso Client IsNot Nothing AndAlso Client.State = WebSockets.WebSocketState.Open
                    ' .Result blocks, which is why this loop runs on its own thread rather than as
                    ' async code.
                    Dim result = Client.ReceiveAsync(New ArraySegment(Of Byte)(buffer), Threading.CancellationToken.None).Result
                    If result.MessageType = WebSockets.WebSocketMessageType.Close Then
                        Exit While
                    End If
                    received.Write(buffer, 0, result.Count)
                    If result.EndOfMessage Then
                        Dim text = Encoding.UTF8.GetString(received.ToArray())
                        ' Clears the stream so that the next message starts empty.
                        received.SetLength(0)
                        ProcessMessage(text)
                    End If
                End While
            Catch
            End Try
            ' Raised once whenever the loop ends, whether by a close frame, an exception or
            ' Disconnect.
            RunInUi(Sub() RaiseEvent Disconnected(), False)
        End Sub

        Private Sub ProcessMessage(Text As String)
            Try
                Dim obj = Newtonsoft.Json.Linq.JObject.Parse(Text)
                ' Types not listed below match no Case and raise no event.
                Dim msgType = CStr(obj("type"))
                Select Case msgType
                    Case "hello"
                        Dim user = CStr(obj("user"))
                        RunInUi(Sub() RaiseEvent Connected(user), False)
                    Case "msg"
                        Dim m As New ChatMessage() With {
                            .User = CStr(obj("user")),
                            .Name = CStr(obj("name")),
                            .Text = CStr(obj("text")),
                            .Ts = CLng(obj("ts"))
                        }
                        RunInUi(Sub() RaiseEvent MessageReceived(m), False)
                    Case "hist"
                        Dim list As New List(Of ChatMessage)
                        For Each item As Newtonsoft.Json.Linq.JObject In CType(obj("list"), Newtonsoft.Json.Linq.JArray)
                            list.Add(New ChatMessage() With {
                                .User = CStr(item("email")),
                                .Name = CStr(item("email")).Split("@"c)(0),
                                .Text = CStr(item("text")),
                                .Ts = 0L
                            })
                        Next
                        RunInUi(Sub() RaiseEvent HistoryReceived(list), False)
                    Case "online"
                        RunInUi(Sub() RaiseEvent OnlineCountChanged(CInt(obj("n"))), False)
                    Case "error"
                        RunInUi(Sub() RaiseEvent SystemMessage("⚠ " & CStr(obj("msg"))), False)
                End Select
            Catch ex As Exception
                ' A malformed message is only logged; the receive loop keeps running.
                Logger.Warn(ex, "解析聊天消息失败", LogBehavior.ToastIfDebug)
            End Try
        End Sub

        Public Async Function ConnectAsync() As Task(Of Boolean)
            Try
                ' Drops any earlier socket before a new one is built.
                Disconnect()
                ' 先刷新 token（避免过期）
                If Not Await ModCloudAccount.EnsureValidTokenAsync() Then
                    RunInUi(Sub() RaiseEvent SystemMessage("云端登录已过期，请先在「更多 → 云端账号」重新登录。"), False)
                    Return False
                End If
                Dim currentToken As String = CStr(Settings.Get("CloudAccessToken", Nothing))
                If currentToken = "" Then
                    RunInUi(Sub() RaiseEvent SystemMessage("请先登录云端账号。"), False)
                    Return False
                End If
                Client = New Net.WebSockets.ClientWebSocket()
                ' Limits only the connect handshake to 10 seconds; later sends and receives use no
                ' timeout.
                Dim cts = New CancellationTokenSource(TimeSpan.FromSeconds(10))
                Await Client.ConnectAsync(New Uri(GetServerUrl()), cts.Token)
                ' 连上后立刻发 auth（token 不放 URL，避免日志泄露）
                Dim authMsg = New Newtonsoft.Json.Linq.JObject(
                    New Newtonsoft.Json.Linq.JProperty("type", "auth"),
                    New Newtonsoft.Json.Linq.JProperty("token", currentToken)).ToString(Newtonsoft.Json.Formatting.None)
                Await SendRawAsync(authMsg)
                ' Set after auth is sent and before the thread starts, because ReceiveLoop exits
                ' at once while this is False.
                IsRunning = True
                ReceiveThread = New Thread(AddressOf ReceiveLoop)
                ' A background thread does not keep the process alive on exit.
                ReceiveThread.IsBackground = True
                ReceiveThread.Name = "LORVARA Chat Receive"
                ReceiveThread.Start()
                Return True
            Catch ex As Exception
                Logger.Warn(ex, "连接聊天服务器失败", LogBehavior.ToastIfDebug)
                RunInUi(Sub() RaiseEvent SystemMessage("连接聊天服务器失败：" & ex.Message), False)
                ' On failure the half-built client is disposed and cleared, so IsConnected reports
                ' False.
                Try
                    Client?.Dispose()
                Catch
                End Try
                Client = Nothing
                Return False
            End Try
        End Function

        Public Async Function SendTextAsync(Text As String) As Task
            Try
                ' While disconnected, the text is silently dropped.
                If IsConnected Then
                    Dim json = New Newtonsoft.Json.Linq.JObject(
                        New Newtonsoft.Json.Linq.JProperty("type", "msg"),
                        New Newtonsoft.Json.Linq.JProperty("text", Text)).ToString(Newtonsoft.Json.Formatting.None)
                    Await SendRawAsync(json)
                End If
            Catch ex As Exception
                Logger.Warn(ex, "发送聊天消息失败", LogBehavior.ToastIfDebug)
            End Try
        End Function

        ''' <summary>
        ''' Expects Client to be set, and sends the whole JSON as a single text frame with
        ''' endOfMessage True.
        ''' </summary>
        Private Async Function SendRawAsync(Json As String) As Task
            Dim buf = Encoding.UTF8.GetBytes(Json)
            Await Client.SendAsync(New ArraySegment(Of Byte)(buf), WebSockets.WebSocketMessageType.Text, True, Threading.CancellationToken.None)
        End Function

    End Module
End Namespace

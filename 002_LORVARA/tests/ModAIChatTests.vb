Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports MeloongCore

Namespace LORVARA.Tests
''' <summary>
''' Each test makes a real ChatStreamAsync call against a local HttpListener that answers a single
''' request with a prepared server-sent-events body.
''' </summary>
Public Class ModAIChatTests

    ''' <summary>
    ''' 在回环地址上回答一次对话请求，返回收到的请求路径与 Authorization 头。
    ''' 给出 Cancel 时不结束回复（Body 为 Nothing 时不作答），300 毫秒后由调用方取消。
    ''' </summary>
    Private Shared Async Function ChatAgainst(Status As Integer, Body As String, Deltas As List(Of String), Calls As List(Of AIChatToolCall),
                                              Optional Cancel As CancellationTokenSource = Nothing) As Task(Of String)
        ' The listener and its server task are started before the settings point the client at
        ' this port, so the request always finds a listener.
        Dim Port = ModCloudAccountTests.FreePort()
        Using Listener As New HttpListener
            Listener.Prefixes.Add($"http://127.0.0.1:{Port}/")
            Listener.Start()
            ' Handles exactly one request. With Body Nothing no status or headers are written, so
            ' the client is still waiting for a response when it is cancelled.
            Dim Server = Task.Run(Async Function()
                                      Dim Context = Await Listener.GetContextAsync()
                                      If Body IsNot Nothing Then
                                          Context.Response.StatusCode = Status
                                          Context.Response.ContentType = "text/event-stream"
                                          Await Context.Response.OutputStream.WriteAsync(Encoding.UTF8.GetBytes(Body))
                                          Await Context.Response.OutputStream.FlushAsync()
                                      End If
                                      ' Without Cancel the response is closed and the stream ends
                                      ' normally. With Cancel it stays open and the token fires
                                      ' 300 ms later, while the client waits for more data.
                                      If Cancel Is Nothing Then Context.Response.Close() Else Cancel.CancelAfter(300)
                                      ' The result is the path, a space, then the Authorization
                                      ' header, e.g. "/v1/chat/completions Bearer sk-test".
                                      Return Context.Request.Url.AbsolutePath & " " & Context.Request.Headers("Authorization")
                                  End Function)
            Settings.Set("AIServiceUrl", $"http://127.0.0.1:{Port}/v1")
            Settings.Set("AIApiKey", "sk-test")
            Try
                Await ChatStreamAsync(New List(Of AIChatMessage) From {New AIChatMessage("user", "你好")},
                                      AddressOf Deltas.Add, If(Cancel Is Nothing, CancellationToken.None, Cancel.Token), Nothing, Sub(c) Calls.AddRange(c))
            Finally
                ' Stopped in Finally so the port is released even when ChatStreamAsync throws. In
                ' that case the exception propagates and the server task is never awaited.
                Listener.Stop()
            End Try
            Return Await Server
        End Using
    End Function

    ' Job: AI 对话的流式回复：按顺序收到各段文字，分段到达的工具调用被拼合
    <Fact>
    Public Async Function ChatStream_DeltasInOrder_ToolCallAssembled() As Task
        Dim Deltas As New List(Of String), Calls As New List(Of AIChatToolCall)
        ' The stream holds two content deltas and a ": keep-alive" comment line that must be
        ' ignored. It also holds one tool call split into two index-0 chunks: the first carries
        ' id, name and {"port":, the second only 25565}. [DONE] ends it.
        Dim Request = Await ChatAgainst(200,
            "data: {""choices"":[{""delta"":{""content"":""你""}}]}" & vbLf & vbLf &
            ": keep-alive" & vbLf &
            "data: {""choices"":[{""delta"":{""content"":""好""}}]}" & vbLf & vbLf &
            "data: {""choices"":[{""delta"":{""tool_calls"":[{""index"":0,""id"":""call_1"",""function"":{""name"":""lorvara_link_create"",""arguments"":""{\""port\"":""}}]}}]}" & vbLf & vbLf &
            "data: {""choices"":[{""delta"":{""tool_calls"":[{""index"":0,""function"":{""arguments"":""25565}""}}]}}]}" & vbLf & vbLf &
            "data: [DONE]" & vbLf & vbLf, Deltas, Calls)

        ' The client appends /chat/completions to the configured /v1 base and sends the key as a
        ' Bearer token.
        Assert.Equal("/v1/chat/completions Bearer sk-test", Request)
        Assert.Equal({"你", "好"}, Deltas)
        Dim [Call] = Assert.Single(Calls)
        ' Fragments with the same index are joined in arrival order: {"port": followed by 25565}
        ' gives {"port":25565}. The id and name come from the first fragment.
        Assert.Equal(("call_1", "lorvara_link_create", "{""port"":25565}"), ([Call].Id, [Call].Name, [Call].Arguments))
    End Function

    ' Job: AI 对话的错误回复：非 2xx 时抛出的错误带有服务端返回的正文
    <Fact>
    Public Async Function ChatStream_ErrorStatus_SurfacesBody() As Task
        ' The 401 body is plain JSON rather than an event stream, yet its text must appear in the
        ' exception message beside the status.
        Dim Ex = Await Assert.ThrowsAsync(Of HttpRequestException)(
            Function() ChatAgainst(401, "{""error"":""invalid api key""}", New List(Of String), New List(Of AIChatToolCall)))
        Assert.Contains("HTTP 401", Ex.Message)
        Assert.Contains("invalid api key", Ex.Message)
    End Function

    ' Job: AI 对话的取消：连接中或等待下一行时取消，报出的是取消而不是超时
    <Fact>
    Public Async Function ChatStream_CancelWhileConnectingOrReading_IsCancellation() As Task
        ' First case: cancelled before any response headers arrive.
        Using Cts As New CancellationTokenSource
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(
                Function() ChatAgainst(200, Nothing, New List(Of String), New List(Of AIChatToolCall), Cts))
        End Using

        ' Second case: one delta is delivered, then the still-open stream is cancelled.
        ' ThrowsAnyAsync also accepts subclasses such as TaskCanceledException.
        Dim Deltas As New List(Of String)
        Using Cts As New CancellationTokenSource
            Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(
                Function() ChatAgainst(200, "data: {""choices"":[{""delta"":{""content"":""你""}}]}" & vbLf & vbLf, Deltas, New List(Of AIChatToolCall), Cts))
        End Using
        ' The delta that arrived before cancellation was still passed to the callback.
        Assert.Equal({"你"}, Deltas)
    End Function

End Class
End Namespace

' Streams a chat reply from an OpenAI-compatible Chat Completions endpoint. ChatStreamAsync reads
' the service settings and builds a JSON request from a system prompt plus the caller's message
' history. It sends the request over one shared HttpClient and reads the server-sent-event body
' line by line. Each line goes to ParseSseLine, which passes text fragments straight to OnDelta
' and merges tool-call fragments into a dictionary keyed by call index; that dictionary lives for
' one ChatStreamAsync call. After the stream ends, calls that have a name are handed to
' OnToolCalls. IsConfigured checks the same two required settings without throwing.
Imports System.IO
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Namespace LORVARA
Module ModAIChat

    ''' <summary>
    ''' AI 对话消息
    ''' </summary>
    Public Class AIChatMessage
        ''' <summary>
        ''' Sent unchanged as the "role" field; "tool" and "assistant" (with ToolCallsData) are
        ''' serialized in special shapes by ChatStreamAsync.
        ''' </summary>
        Public Role As String
        ''' <summary>
        ''' A Nothing Content drops an ordinary message from the request, but a tool message with
        ''' Nothing Content is still sent with "" as its content.
        ''' </summary>
        Public Content As String
        ''' <summary>
        ''' 工具调用 ID（role == "tool" 时有意义）
        ''' </summary>
        Public ToolCallId As String = Nothing
        ''' <summary>
        ''' 工具调用附加（role == "assistant" 且包含 tool_calls 时有意义）
        ''' </summary>
        Public ToolCallsData As JArray = Nothing

        Public Sub New(Role As String, Content As String)
            Me.Role = Role
            Me.Content = Content
        End Sub
    End Class

    ''' <summary>
    ''' 工具调用定义
    ''' </summary>
    Public Class AIChatToolCall
        ''' <summary>
        ''' While streaming, all three fields start as "" and are filled by ParseSseLine; Arguments
        ''' is concatenated from fragments, so it is complete JSON text only after the stream has
        ''' ended.
        ''' </summary>
        Public Id As String
        Public Name As String
        Public Arguments As String

        Public Sub New(Id As String, Name As String, Arguments As String)
            Me.Id = Id
            Me.Name = Name
            Me.Arguments = Arguments
        End Sub
    End Class

    ''' <summary>
    ''' The infinite client timeout stops long streamed replies from being cut off by HttpClient's
    ''' default limit. Timeouts are instead enforced by the Task.WhenAny races against
    ''' ConnectTimeout and IdleTimeout below.
    ''' </summary>
    Private ReadOnly HttpClient As New HttpClient With {.Timeout = Timeout.InfiniteTimeSpan}
    Private Const ConnectTimeout As Integer = 15000 '15 秒连接超时
    Private Const IdleTimeout As Integer = 60000 '60 秒无新数据则超时（AI 流式传输中可能有较长停顿）

    ''' <summary>
    ''' Runs once before the module is first used; a failed ParseAdd is ignored so that the module
    ''' still loads.
    ''' </summary>
    Sub New()
        Try
            HttpClient.DefaultRequestHeaders.UserAgent.ParseAdd("LORVARA2-AI/2.13.1.1.0")
        Catch
            'ignore
        End Try
    End Sub

    ''' <summary>
    ''' 通过 OpenAI 兼容的 Chat Completions API 进行流式对话
    ''' </summary>
    ''' <param name="Messages">对话消息列表</param>
    ''' <param name="OnDelta">每次收到新内容时的回调</param>
    ''' <param name="Token">取消令牌</param>
    ''' <param name="Tools">可选的工具 JSON 数组</param>
    ''' <param name="OnToolCalls">检测到工具调用时的回调</param>
    Public Async Function ChatStreamAsync(Messages As List(Of AIChatMessage),
                                          OnDelta As Action(Of String),
                                          Optional Token As CancellationToken = Nothing,
                                          Optional Tools As JArray = Nothing,
                                          Optional OnToolCalls As Action(Of List(Of AIChatToolCall)) = Nothing) As Task
        '加载配置
        Dim ServiceUrl As String = CStr(Settings.Get("AIServiceUrl")).Trim()
        Dim ApiKey As String = CStr(Settings.Get("AIApiKey")).Trim()
        Dim Model As String = CStr(Settings.Get("AIModel")).Trim()
        ' The setting holds hundredths, so a stored 70 becomes a temperature of 0.7.
        Dim Temperature As Double = CInt(Settings.Get("AITemperature")) / 100.0
        ' The two-character sequence backslash-n becomes a real line break, so a one-line setting
        ' can hold a multi-line prompt.
        Dim SystemPrompt As String = CStr(Settings.Get("AISystemPrompt")).Replace("\n", vbCrLf)

        '校验
        If ServiceUrl = "" Then Throw New InvalidOperationException("尚未配置 AI 服务地址，请点击右上角的设置按钮进行配置。")
        If ApiKey = "" Then Throw New InvalidOperationException("尚未配置 API Key，请点击右上角的设置按钮进行配置。")
        If Model = "" Then Model = "gpt-4o-mini"

        '构造请求 URL
        If Not ServiceUrl.Contains("/chat/completions") Then
            ' A base address ending in "/v1/" becomes ".../v1/chat/completions"; an address that
            ' already contains the path is used as it is.
            ServiceUrl = ServiceUrl.TrimEnd("/"c) & "/chat/completions"
        End If

        '构造请求体
        Dim Body As New JObject
        Body("model") = Model
        Body("temperature") = Temperature
        Body("stream") = True
        Body("max_tokens") = 8192

        '附加工具定义
        If Tools IsNot Nothing AndAlso Tools.Count > 0 Then
            Body("tools") = Tools
        End If

        '构建消息数组：包含 system prompt + 历史消息
        Dim MsgArray As New JArray
        ' The system message always comes first, even when SystemPrompt is empty.
        MsgArray.Add(New JObject(New JProperty("role", "system"), New JProperty("content", SystemPrompt)))
        For Each Msg In Messages
            If Msg.Role = "tool" Then
                '工具结果消息
                If Msg.ToolCallId Is Nothing Then Continue For
                MsgArray.Add(New JObject(
                    New JProperty("role", "tool"),
                    New JProperty("tool_call_id", Msg.ToolCallId),
                    New JProperty("content", If(Msg.Content, ""))
                ))
            ElseIf Msg.Role = "assistant" AndAlso Msg.ToolCallsData IsNot Nothing Then
                '包含工具调用的助手消息
                Dim AssistantMsg As New JObject(New JProperty("role", "assistant"))
                ' Content is omitted rather than sent as null, since an assistant turn that only
                ' calls tools may have no text.
                If Msg.Content IsNot Nothing Then AssistantMsg("content") = Msg.Content
                AssistantMsg("tool_calls") = Msg.ToolCallsData
                MsgArray.Add(AssistantMsg)
            Else
                ' Ordinary messages with Nothing content are dropped, but an empty string is still
                ' sent.
                If Msg.Content Is Nothing Then Continue For
                MsgArray.Add(New JObject(New JProperty("role", Msg.Role), New JProperty("content", Msg.Content)))
            End If
        Next
        Body("messages") = MsgArray

        '发送流式请求
        Dim Request As New HttpRequestMessage(HttpMethod.Post, ServiceUrl)
        Request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", ApiKey)
        Request.Content = New StringContent(Body.ToString(), Encoding.UTF8, "application/json")

        '连接超时保护：手动用 Task.WhenAny 实现对 SendAsync 的超时监控
        Dim ConnectCts = CancellationTokenSource.CreateLinkedTokenSource(Token)
        ' With ResponseHeadersRead, SendAsync completes once the headers arrive, so the body can
        ' then be read as a stream. The linked source lets both user cancellation and the connect
        ' timeout abort the request.
        Dim SendOp = HttpClient.SendAsync(Request, HttpCompletionOption.ResponseHeadersRead, ConnectCts.Token)
        ' The delay also observes Token, so a user cancellation ends this race early as well.
        Dim DelayTask = Task.Delay(ConnectTimeout, Token)
        Dim CompletedTask = Await Task.WhenAny(SendOp, DelayTask)
        If CompletedTask Is DelayTask Then
            ' The abandoned SendAsync is cancelled; reading its Exception marks a later failure as
            ' observed, so it is not raised as an unobserved task exception.
            ConnectCts.Cancel()
            SendOp.ContinueWith(Sub(T)
                                    Dim Ex = T.Exception
                                End Sub, TaskContinuationOptions.OnlyOnFaulted)
            '取消令牌也会让计时任务先结束：此时是用户取消，不是超时
            Token.ThrowIfCancellationRequested()
            Throw New TimeoutException("连接 AI 服务超时，请检查网络或服务地址是否正确。")
        End If
        ' SendOp won the race; awaiting it rethrows any network failure or cancellation.
        Dim Response = Await SendOp

        ' Reading the error body is best effort: if the read fails or the body is blank, the
        ' message says there are no details.
        If Not Response.IsSuccessStatusCode Then
            Dim ErrorBody As String = ""
            Try
                ErrorBody = Await Response.Content.ReadAsStringAsync()
            Catch
                'ignore
            End Try
            Throw New HttpRequestException($"AI 服务返回错误（HTTP {CInt(Response.StatusCode)}）：" & If(ErrorBody.Trim() = "", "无详细信息", ErrorBody.Trim()))
        End If

        '流式接收 SSE 响应
        Dim ToolCallStates As New Dictionary(Of Integer, AIChatToolCall)
        ' The catch rethrows the exception unchanged; the Using block disposes the stream and
        ' reader on every exit path, including timeouts.
        Try
            Using Stream = Await Response.Content.ReadAsStreamAsync(), SReader As New StreamReader(Stream, Encoding.UTF8)
                Dim Line As String
                Do
                    Token.ThrowIfCancellationRequested()
                    '空闲超时保护：手动用 Task.WhenAny 实现对 ReadLineAsync 的超时监控
                    Dim ReadTask = SReader.ReadLineAsync()
                    ' A fresh delay is started for each line, so the 60-second limit measures the
                    ' gap between lines, not the total length of the reply.
                    Dim IdleTask = Task.Delay(IdleTimeout, Token)
                    CompletedTask = Await Task.WhenAny(ReadTask, IdleTask)
                    If CompletedTask Is IdleTask Then
                        ' The pending read is abandoned; this continuation observes any later
                        ' fault so that it is not reported as an unobserved task exception.
                        ReadTask.ContinueWith(Sub(T)
                                                  Dim Ex = T.Exception
                                              End Sub, TaskContinuationOptions.OnlyOnFaulted)
                        Token.ThrowIfCancellationRequested()
                        Throw New TimeoutException("AI 响应超时（长时间未收到新数据）。")
                    End If
                    Line = Await ReadTask
                    ' A Nothing line means the server closed the stream, which is the normal way
                    ' the loop ends.
                    If Line Is Nothing Then Exit Do
                    ParseSseLine(Line, OnDelta, ToolCallStates)
                Loop
            End Using
        Catch ex As Exception
            Throw
        End Try

        '流结束后检查是否有工具调用
        If OnToolCalls IsNot Nothing AndAlso ToolCallStates.Count > 0 Then
            Dim ToolCalls As New List(Of AIChatToolCall)
            For Each [Call] In ToolCallStates.Values
                ' Entries that never received a name, such as an index that got only argument
                ' fragments, are left out.
                If [Call].Name <> "" Then ToolCalls.Add([Call])
            Next
            If ToolCalls.Count > 0 Then OnToolCalls(ToolCalls)
        End If
    End Function

    ''' <summary>
    ''' 解析 SSE 行
    ''' </summary>
    Private Sub ParseSseLine(Line As String, OnDelta As Action(Of String), ToolCallStates As Dictionary(Of Integer, AIChatToolCall))
        ' Leading blanks and tabs are trimmed, and any line that does not begin with "data:" is
        ' ignored.
        Dim Trimmed As String = Line.TrimStart({" "c, ControlChars.Tab})
        If Not Trimmed.StartsWith("data:") Then Return
        ' For example, "data: {...}" yields "{...}". The "[DONE]" sentinel is simply skipped;
        ' reading stops only when the stream closes.
        Dim Data As String = Trimmed.Substring(5).Trim()
        If Data = "" OrElse Data = "[DONE]" Then Return
        ' Any parse or conversion error discards the whole line, along with whatever content it
        ' carried.
        Try
            Dim Json As JObject = JObject.Parse(Data)
            Dim Choices As JArray = TryCast(Json("choices"), JArray)
            If Choices Is Nothing OrElse Choices.Count = 0 Then Return
            ' Only the first choice is read.
            Dim Delta As JToken = Choices(0)("delta")
            If Delta IsNot Nothing Then
                '文本内容
                Dim Content As String = Delta("content")
                ' In VB, Nothing compares equal to "", so both null and empty content are skipped
                ' here.
                If Content <> "" Then
                    OnDelta(Content)
                End If
                '工具调用
                Dim ToolCallsDelta As JToken = Delta("tool_calls")
                If ToolCallsDelta IsNot Nothing Then
                    For Each TC As JObject In ToolCallsDelta
                        ' The index groups the fragments of one call across separate chunks.
                        Dim Index As Integer = TC("index")
                        If Not ToolCallStates.ContainsKey(Index) Then
                            ToolCallStates(Index) = New AIChatToolCall("", "", "")
                        End If
                        Dim State = ToolCallStates(Index)
                        If TC("id") IsNot Nothing Then
                            ' The id and the name are kept from the first chunk that carries them;
                            ' later values are ignored.
                            If State.Id = "" Then State.Id = CType(TC("id"), String)
                        End If
                        Dim FuncNode As JToken = TC("function")
                        If FuncNode IsNot Nothing Then
                            If FuncNode("name") IsNot Nothing Then
                                If State.Name = "" Then State.Name = CType(FuncNode("name"), String)
                            End If
                            If FuncNode("arguments") IsNot Nothing Then
                                ' Fragments are appended in the order they arrive; for example,
                                ' "{\"a\"" followed by ":1}" yields {"a":1}.
                                State.Arguments += CType(FuncNode("arguments"), String)
                            End If
                        End If
                    Next
                End If
            Else
                '非流式响应（message）
                Dim Message As JToken = Choices(0)("message")
                ' Handles a complete, non-streamed reply, in case the server returns a whole
                ' message instead of deltas.
                If Message IsNot Nothing Then
                    Dim Content As String = Message("content")
                    If Content <> "" Then
                        OnDelta(Content)
                    End If
                    Dim ToolCalls As JToken = Message("tool_calls")
                    If ToolCalls IsNot Nothing Then
                        For Each TC As JObject In ToolCalls
                            Dim FuncNode = TC("function")
                            If FuncNode IsNot Nothing Then
                                Dim TID As String = CType(TC("id"), String)
                                Dim TName As String = CType(FuncNode("name"), String)
                                Dim TArgs As String = CType(FuncNode("arguments"), String)
                                ' Each call is added under a key equal to the current count; for
                                ' example, with two entries already present the new call is stored
                                ' at key 2.
                                ToolCallStates(ToolCallStates.Count) = New AIChatToolCall(TID, TName, TArgs)
                            End If
                        Next
                    End If
                End If
            End If
        Catch
            '忽略无法解析的行
        End Try
    End Sub

    ''' <summary>
    ''' 检查 AI 聊天是否已配置
    ''' </summary>
    Public Function IsConfigured() As Boolean
        ' No model is required, since ChatStreamAsync falls back to a default one; any error while
        ' reading the settings counts as not configured.
        Try
            Dim Url As String = CStr(Settings.Get("AIServiceUrl")).Trim()
            Dim Key As String = CStr(Settings.Get("AIApiKey")).Trim()
            Return Url <> "" AndAlso Key <> ""
        Catch
            Return False
        End Try
    End Function

End Module
End Namespace

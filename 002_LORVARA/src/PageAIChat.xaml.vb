' Runs an AI chat panel. User input is appended to a message history and sent with a trimmed
' context window to ModAIChat.ChatStreamAsync. Streamed fragments are queued from the callback and
' drained into the reply bubble by a 30 ms dispatcher timer. When the model returns tool calls,
' Send records the assistant turn with its tool_calls metadata, runs each tool through
' ModLink.ExecuteTool, stores the results as "tool" messages and asks again, for at most four
' rounds. IsStreaming, StreamBubble and StreamCts are shared by Send, the timer tick, the stop
' path and the clear and settings buttons, which refuse to act while a reply is in progress.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Newtonsoft.Json.Linq

Namespace LORVARA
''' <summary>
''' Besides the chat view, the page holds a settings overlay that reads and writes the AI setting
''' keys, and a second tab that hosts a PageAIWeb created on first use.
''' </summary>
Public Class PageAIChat
    Inherits MyPageRight

    ''' <summary>
    ''' Full conversation history, including tool messages. Unlike the visible bubbles it is never
    ''' capped; only GetContext trims what is sent.
    ''' </summary>
    Private ReadOnly Messages As New List(Of AIChatMessage)
    Private FrmAIWeb As PageAIWeb = Nothing

    ''' <summary>
    ''' Bubble of the reply being generated. It is Nothing outside Send, which makes a timer tick
    ''' return early.
    ''' </summary>
    Private StreamBubble As AiMessageBubble = Nothing
    ''' <summary>
    ''' Thread-safe queue, so the streaming callback can enqueue fragments while the UI thread
    ''' drains them.
    ''' </summary>
    Private ReadOnly PendingDeltas As New ConcurrentQueue(Of String)
    ''' <summary>
    ''' Batching fragments every 30 ms means each fragment does not cause its own append and scroll.
    ''' </summary>
    Private ReadOnly StreamTimer As New System.Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(30)}
    Private StreamCts As CancellationTokenSource = Nothing
    Private IsStreaming As Boolean = False

    Private IsFirstEnter As Boolean = True
    ''' <summary>
    ''' At most the 20 newest messages go to the model, while up to 100 bubbles stay on screen.
    ''' </summary>
    Private Const ContextMessageLimit As Integer = 20
    Private Const UiMessageLimit As Integer = 100

    Public Sub New()
        InitializeComponent()
        AddHandler StreamTimer.Tick, AddressOf StreamTimer_Tick
    End Sub

    Private Sub PageAIChat_PageEnter() Handles Me.PageEnter
        ' Setup runs only on the first enter, so coming back to the page keeps the conversation
        ' shown.
        If IsFirstEnter Then
            IsFirstEnter = False
            PageSetupUI.HiddenRefresh()
            AddWelcomeMessage()
            RefreshStatus()
        End If
    End Sub

    Private Sub PageAIChat_PageExit() Handles Me.PageExit
        ' Leaving the page cancels any reply in progress; the cleanup itself happens in Send's
        ' Finally block.
        StopStreaming()
    End Sub

    Private Sub AddWelcomeMessage()
        Dim WelcomeText As String = "你好！我是内置在 LORVARA 启动器中的 AI 助手。" & vbCrLf & vbCrLf &
            "我可以帮你解决 Minecraft 安装、Mod 配置、游戏卡顿、启动器使用等问题，也可以陪你聊天、写作、编程。" & vbCrLf & vbCrLf &
            "首次使用请先点击右上角的设置按钮，填入你的 AI 服务地址与 API Key（支持 OpenAI、DeepSeek、通义千问、Kimi 等兼容接口）。" & vbCrLf & vbCrLf &
            "**提示**：支持 Markdown 渲染（代码块、列表、公式等），长回答输出上限已放宽。"
        Dim Bubble = AddMessageUi("assistant", WelcomeText)
        ' The gray tint is set only here, which marks the welcome bubble apart from real replies.
        Bubble.Viewer.Foreground = New SolidColorBrush(ModSecret.ColorGray3)
        RefreshStatus()
    End Sub

    Private Sub RefreshStatus()
        ' The status stays empty once the service is configured; otherwise it points the user to
        ' the settings button.
        LabStatus.Text = If(ModAIChat.IsConfigured(), "", "（未配置，点击右上角设置）")
    End Sub

    Private Sub Tab_Checked(sender As Object, raiseByMouse As Boolean) Handles BtnTabChat.Check, BtnTabWeb.Check
        If sender Is BtnTabWeb Then
            PanChatView.Visibility = Visibility.Hidden
            PanWebView.Visibility = Visibility.Visible
            EnsureWebViewTab()
        Else
            PanWebView.Visibility = Visibility.Hidden
            PanChatView.Visibility = Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' The web page is created on the first visit to its tab and kept afterwards, so later tab
    ''' switches reuse the same instance.
    ''' </summary>
    Private Sub EnsureWebViewTab()
        If FrmAIWeb Is Nothing Then
            FrmAIWeb = New PageAIWeb
            PanAIWebContainer.Children.Add(FrmAIWeb)
        End If
    End Sub

    Public Sub RefreshAIWebCards()
        ' Does nothing until the web tab has been opened once.
        If FrmAIWeb IsNot Nothing Then FrmAIWeb.RefreshCards()
    End Sub

    Private Function AddMessageUi(Role As String, Text As String) As AiMessageBubble
        Dim IsUser As Boolean = Role = "user"
        ' User bubbles are right-aligned and narrower (430) than assistant bubbles (620).
        Dim Border As New Border With {
            .MaxWidth = If(IsUser, 430, 620),
            .HorizontalAlignment = If(IsUser, HorizontalAlignment.Right, HorizontalAlignment.Left),
            .Margin = New Thickness(0, 6, 0, 6),
            .CornerRadius = New CornerRadius(10),
            .Padding = New Thickness(12, 8, 12, 8)
        }
        If IsUser Then
            Border.Background = FindResource("ColorBrush3")
        Else
            Border.Background = FindResource("ColorBrushGray7")
        End If

        Dim Viewer As New RichTextBox With {
            .IsReadOnly = True,
            .BorderThickness = New Thickness(0),
            .Background = Brushes.Transparent,
            .Padding = New Thickness(0),
            .VerticalScrollBarVisibility = ScrollBarVisibility.Hidden,
            .HorizontalScrollBarVisibility = ScrollBarVisibility.Disabled,
            .Focusable = False,
            .IsInactiveSelectionHighlightEnabled = False
        }
        ' Both roles go through MdRenderer, so user text is also rendered as Markdown.
        Viewer.Document = MdRenderer.Render(Text)
        If IsUser Then Viewer.Foreground = Brushes.White
        Border.Child = Viewer

        PanMessages.Children.Add(Border)
        ' Oldest bubbles are dropped once the panel holds more than 100. For example, adding the
        ' 101st removes index 0. This trims only the display; Messages keeps everything.
        While PanMessages.Children.Count > UiMessageLimit
            PanMessages.Children.RemoveAt(0)
        End While
        PanMsgScroll.ScrollToEnd()
        ' FullText starts as the raw text passed in; Send overwrites it to discard its
        ' placeholder.
        Return New AiMessageBubble With {.Viewer = Viewer, .FullText = Text}
    End Function

    Private Sub BtnSend_Click(sender As Object, e As RoutedEventArgs) Handles BtnSend.Click
        Send()
    End Sub

    Private Sub TxtInput_KeyDown(sender As Object, e As KeyEventArgs) Handles TxtInput.KeyDown
        ' Plain Enter sends. Shift+Enter is not handled here and is left to the text box.
        If e.Key = Key.Enter AndAlso Not Keyboard.Modifiers.HasFlag(ModifierKeys.Shift) Then
            e.Handled = True
            Send()
        End If
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As RoutedEventArgs) Handles BtnStop.Click
        StopStreaming()
    End Sub

    Private Sub StopStreaming()
        ' Cancel only signals the token. Send's awaited call ends, and its Finally resets the
        ' buttons and state.
        If IsStreaming AndAlso StreamCts IsNot Nothing Then
            StreamCts.Cancel()
            LabStatus.Text = "已停止生成"
        End If
    End Sub

    Private Function GetContext() As List(Of AIChatMessage)
        ' Example: with 25 messages, Start = 5. If messages 5 and 6 are tool results, Start moves
        ' to 7. With 20 or fewer messages, Start is 0.
        Dim Start As Integer = Math.Max(0, Messages.Count - ContextMessageLimit)
        '窗口不能以工具结果开头：发起它的 assistant 消息已在窗口之外
        While Start < Messages.Count AndAlso Messages(Start).Role = "tool"
            Start += 1
        End While
        Dim Result As New List(Of AIChatMessage)
        For i = Start To Messages.Count - 1
            Result.Add(Messages(i))
        Next
        Return Result
    End Function

    Private Function GetTools() As JArray
        ' When link control is off, Nothing is passed as the tool list.
        If Not Settings.Get(Of Boolean)("AILinkControl") Then Return Nothing
        Dim Tools As New JArray
        ' Status, stop and peers take an empty parameter object. Create requires an integer port,
        ' and join requires a string code.
        Tools.Add(FunctionTool("lorvara_link_status",
            "查询 LORVARA 启动器联机功能的当前状态，包括是否在房间中、角色（房主/成员）、在线人数、网络延迟。",
            New JObject From {{"type", "object"}, {"properties", New JObject}}))
        Tools.Add(FunctionTool("lorvara_link_create",
            "创建联机房间（作为房主）。需要用户提供 Minecraft 中""对局域网开放""时显示的端口号。",
            New JObject From {
                {"type", "object"},
                {"properties", New JObject From {
                    {"port", New JObject From {{"type", "integer"}, {"description", "对局域网开放的端口号，范围 1024~65535"}}}
                }},
                {"required", New JArray("port")}
            }))
        Tools.Add(FunctionTool("lorvara_link_join",
            "通过邀请码加入联机房间。",
            New JObject From {
                {"type", "object"},
                {"properties", New JObject From {
                    {"code", New JObject From {{"type", "string"}, {"description", "房主提供的邀请码"}}}
                }},
                {"required", New JArray("code")}
            }))
        Tools.Add(FunctionTool("lorvara_link_stop",
            "停止联机并退出当前房间。",
            New JObject From {{"type", "object"}, {"properties", New JObject}}))
        Tools.Add(FunctionTool("lorvara_link_peers",
            "查看当前联机房间的在线玩家与节点信息。",
            New JObject From {{"type", "object"}, {"properties", New JObject}}))
        Return Tools
    End Function

    ''' <summary>
    ''' Wraps a tool as {"type":"function","function":{name, description, parameters}}.
    ''' </summary>
    Private Function FunctionTool(Name As String, Desc As String, Parameters As JObject) As JObject
        Dim Fn As New JObject
        Fn("name") = Name
        Fn("description") = Desc
        Fn("parameters") = Parameters
        Dim Tool As New JObject
        Tool("type") = "function"
        Tool("function") = Fn
        Return Tool
    End Function

    ''' <summary>
    ''' Rebuilds the model's tool calls in the same nested shape. Each id is what the matching tool
    ''' result carries as ToolCallId.
    ''' </summary>
    Private Function BuildToolCallsData(ToolCalls As List(Of AIChatToolCall)) As JArray
        Dim Arr As New JArray
        For Each Call_ In ToolCalls
            Dim Fn As New JObject
            Fn("name") = Call_.Name
            ' The arguments field is left out when the call carried an empty string.
            If Call_.Arguments <> "" Then Fn("arguments") = Call_.Arguments
            Dim Tool As New JObject
            Tool("id") = Call_.Id
            Tool("type") = "function"
            Tool("function") = Fn
            Arr.Add(Tool)
        Next
        Return Arr
    End Function

    ''' <summary>
    ''' Names not in the list are shown unchanged.
    ''' </summary>
    Private Function ToolNameZh(Name As String) As String
        Select Case Name
            Case "lorvara_link_status" : Return "查询联机状态"
            Case "lorvara_link_create" : Return "创建联机房间"
            Case "lorvara_link_join" : Return "加入联机房间"
            Case "lorvara_link_stop" : Return "停止联机"
            Case "lorvara_link_peers" : Return "查看在线节点"
            Case Else : Return Name
        End Select
    End Function

    Private Sub StreamTimer_Tick(sender As Object, e As EventArgs)
        If StreamBubble Is Nothing Then Return
        Dim Delta As String = Nothing
        Dim HasNewData As Boolean = False
        ' Drains everything queued since the last tick in one pass.
        While PendingDeltas.TryDequeue(Delta)
            StreamBubble.Append(Delta)
            HasNewData = True
        End While
        ' Scrolls only when something was appended, so idle ticks don't keep forcing the view to
        ' the bottom.
        If HasNewData Then PanMsgScroll.ScrollToEnd()
    End Sub

    Private Sub BtnClear_Click(sender As Object, e As RoutedEventArgs) Handles BtnClear.Click
        If IsStreaming Then
            Hint("正在生成中，请先停止生成。", HintType.Blue)
            Return
        End If
        ' An empty history has nothing to clear, so no dialog is shown.
        If Messages.Count = 0 Then Return

        ' Only on result 1 are the history and bubbles wiped and the welcome bubble added again.
        If MyMsgBox("确定要清空当前对话吗？清空后无法恢复。", "清空对话", "清空", "取消") = 1 Then
            Messages.Clear()
            PanMessages.Children.Clear()
            AddWelcomeMessage()
        End If
    End Sub

    Private Sub BtnSetting_Click(sender As Object, e As RoutedEventArgs) Handles BtnSetting.Click
        If IsStreaming Then
            Hint("正在生成中，请先停止生成。", HintType.Blue)
            Return
        End If

        TxtServiceUrl.Text = CType(Settings.Get("AIServiceUrl"), String)
        TxtApiKey.Text = CType(Settings.Get("AIApiKey"), String)
        TxtModel.Text = CType(Settings.Get("AIModel"), String)
        ' Temperature is kept as an integer on a 0–200 slider and clamped into that range. It is
        ' displayed divided by 100, e.g. 70 shows as "0.70".
        SliderTemp.Value = Math.Max(0, Math.Min(200, CType(Settings.Get("AITemperature"), Integer)))
        ' The prompt is stored with literal \n sequences and expanded to real line breaks for
        ' editing; saving reverses this.
        TxtSystemPrompt.Text = CType(Settings.Get("AISystemPrompt"), String).Replace("\n", vbCrLf)
        LabTemp.Text = (SliderTemp.Value / 100.0).ToString("0.00")
        CheckHideAI.Checked = Settings.Get(Of Boolean)("UiHiddenAI")
        CheckShowDoubao.Checked = Settings.Get(Of Boolean)("AIShowDoubao")
        CheckShowDeepSeek.Checked = Settings.Get(Of Boolean)("AIShowDeepSeek")
        CheckShowMimo.Checked = Settings.Get(Of Boolean)("AIShowMimo")
        CheckShowGLM.Checked = Settings.Get(Of Boolean)("AIShowGLM")
        CheckShowChatGPT.Checked = Settings.Get(Of Boolean)("AIShowChatGPT")
        CheckLinkControl.Checked = Settings.Get(Of Boolean)("AILinkControl")
        PanSettings.Visibility = Visibility.Visible
        TxtServiceUrl.Focus()
    End Sub

    Private Sub BtnSettingsClose_Click(sender As Object, e As RoutedEventArgs) Handles BtnSettingsClose.Click
        PanSettings.Visibility = Visibility.Hidden
    End Sub

    Private Sub BtnSettingsSave_Click(sender As Object, e As RoutedEventArgs) Handles BtnSettingsSave.Click
        Try
            Settings.Set("AIServiceUrl", TxtServiceUrl.Text.Trim)
            Settings.Set("AIApiKey", TxtApiKey.Text.Trim)
            Settings.Set("AIModel", TxtModel.Text.Trim)
            ' The raw slider value is saved, on the same 0–200 scale that the settings dialog
            ' reads back.
            Settings.Set("AITemperature", SliderTemp.Value)
            ' CRLF is replaced first so each Windows line break becomes a single \n instead of a
            ' stray carriage return followed by \n.
            Settings.Set("AISystemPrompt", TxtSystemPrompt.Text.Replace(vbCrLf, "\n").Replace(vbLf, "\n"))
            Settings.Set("UiHiddenAI", CheckHideAI.Checked)
            Settings.Set("AIShowDoubao", CheckShowDoubao.Checked)
            Settings.Set("AIShowDeepSeek", CheckShowDeepSeek.Checked)
            Settings.Set("AIShowMimo", CheckShowMimo.Checked)
            Settings.Set("AIShowGLM", CheckShowGLM.Checked)
            Settings.Set("AIShowChatGPT", CheckShowChatGPT.Checked)
            Settings.Set("AILinkControl", CheckLinkControl.Checked)
            ' Other pages are refreshed so a changed hide or show option takes effect immediately.
            PageSetupUI.HiddenRefresh()
            RefreshAIWebCards()
            PanSettings.Visibility = Visibility.Hidden
            RefreshStatus()
            Hint("AI 设置已保存。", HintType.Blue)
        Catch ex As Exception
            ' The overlay closes only inside the Try, so after a failure it stays open with the
            ' entered values.
            Hint("保存设置失败：" & ex.Message, HintType.Blue, True)
        End Try
    End Sub

    ''' <summary>
    ''' Async Sub run from the UI thread. It owns StreamBubble and StreamCts for the whole request,
    ''' and its Finally releases them.
    ''' </summary>
    Private Async Sub Send()
        ' The IsStreaming guard stops a second Send while one is in flight, because both would
        ' share StreamBubble and StreamCts.
        If IsStreaming OrElse Not ModCloudAccount.RequireLogin("AI 助手") Then Return
        Dim InputText As String = TxtInput.Text.Trim()
        If InputText = "" Then Return

        ' The user turn is stored before the request, so GetContext includes it.
        Messages.Add(New AIChatMessage("user", InputText))
        AddMessageUi("user", InputText)
        TxtInput.Clear()

        ' The placeholder is shown, but FullText is cleared below so it never becomes part of the
        ' saved reply.
        StreamBubble = AddMessageUi("assistant", "正在思考……")
        ' 占位文字只用于显示，收到第一段回复时被替换
        StreamBubble.FullText = ""
        LabStatus.Text = "正在生成……"
        IsStreaming = True
        BtnSend.Visibility = Visibility.Hidden
        BtnStop.Visibility = Visibility.Visible
        ' A fresh token source is used for each Send and disposed in Finally.
        StreamCts = New CancellationTokenSource()
        StreamTimer.Start()

        Dim Completed As Boolean = False
        ' 本轮回复在气泡文本中的起点：之前是上几轮的回复与工具进度，不属于本轮的 assistant 消息
        Dim RoundStart As Integer = 0
        Try
            ' Agent 循环：最多执行 4 轮工具链
            Dim Round As Integer = 0
            While Round < 4
                Round += 1
                ' Example: round 1 streams "abc" and two tool progress lines are appended. Round 2
                ' then starts at that length, so only its new text is saved as its message.
                RoundStart = StreamBubble.FullText.Length
                Dim PendingToolCalls As List(Of AIChatToolCall) = Nothing

                Dim Context As List(Of AIChatMessage) = GetContext()
                ' The context is rebuilt each round, so tool results from the previous round are
                ' sent back to the model.
                Await ModAIChat.ChatStreamAsync(
                    Context,
                    Sub(Delta) PendingDeltas.Enqueue(Delta),
                    StreamCts.Token,
                    GetTools(),
                    Sub(Tc) PendingToolCalls = Tc)
                ' A direct tick flushes fragments still queued after the await, so FullText is
                ' complete before it is sliced.
                StreamTimer_Tick(Nothing, EventArgs.Empty)

                ' 无工具调用则结束
                If PendingToolCalls Is Nothing OrElse PendingToolCalls.Count = 0 Then
                    ' Having no tool calls means the reply is final. If all four rounds end with
                    ' tool calls, Completed stays false.
                    Completed = True
                    Exit While
                End If

                ' 保存 assistant 消息（含 tool_calls 元数据）
                Dim AiMsg As New AIChatMessage("assistant", StreamBubble.FullText.Substring(RoundStart))
                ' The assistant message with its tool_calls is added before the tool results, so
                ' each result follows the message that asked for it.
                AiMsg.ToolCallsData = BuildToolCallsData(PendingToolCalls)
                Messages.Add(AiMsg)

                ' 执行每个工具并保存结果
                For Each ToolCall In PendingToolCalls
                    ' Progress lines go into the bubble only, and RoundStart of the next round
                    ' skips them.
                    StreamBubble.Append(vbCrLf & "—— [正在执行工具：" & ToolNameZh(ToolCall.Name) & "] ……")
                    PanMsgScroll.ScrollToEnd()
                    ' Tools are called without Await, one after another, and each result string is
                    ' stored as is.
                    Dim Result As String = ModLink.ExecuteTool(ToolCall.Name, ToolCall.Arguments)
                    ' ToolCallId ties this result to the id sent in BuildToolCallsData.
                    Messages.Add(New AIChatMessage("tool", Result) With {.ToolCallId = ToolCall.Id})
                    StreamBubble.Append(vbCrLf & "✔ 工具执行完成：" & ToolNameZh(ToolCall.Name))
                    PanMsgScroll.ScrollToEnd()
                Next
            End While
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' An error replaces the whole bubble, including text and progress from earlier rounds.
            ' Cancellation is caught silently and leaves the partial text shown.
            StreamBubble.SetText("⚠ " & ex.Message)
            StreamBubble.Viewer.Foreground = FindResource("ColorBrushRedLight")
            Hint(ex.Message, HintType.Blue, True)
        Finally
            ' IsStreaming is reset first, so the stop, clear and settings paths become usable
            ' again.
            IsStreaming = False
            StreamTimer.Stop()
            '停止或失败时丢弃未显示的片段，免得并入下一条回复
            PendingDeltas.Clear()

            ' The closing reply is saved only after a normal finish with non-empty text.
            ' Cancelled, failed or round-limited replies add no final assistant message.
            If Completed AndAlso StreamBubble IsNot Nothing AndAlso StreamBubble.FullText.Substring(RoundStart) <> "" Then
                Messages.Add(New AIChatMessage("assistant", StreamBubble.FullText.Substring(RoundStart)))
            End If

            ' With StreamBubble cleared, a late timer tick becomes a no-op.
            StreamBubble = Nothing
            If StreamCts IsNot Nothing Then
                StreamCts.Dispose()
                StreamCts = Nothing
            End If
            BtnSend.Visibility = Visibility.Visible
            BtnStop.Visibility = Visibility.Hidden
            LabStatus.Text = ""

            PanMsgScroll.ScrollToEnd()
            TxtInput.Focus()
        End Try
    End Sub
End Class
End Namespace

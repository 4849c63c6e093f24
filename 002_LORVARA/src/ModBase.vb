Imports System.Net.Http
Imports System.Text
Imports System.Threading
Imports LORVARA.Core.App
Imports LORVARA.Core.IO.Net.Http

Namespace LORVARA
''' <summary>
''' 各处共用的基础功能：线程、系统外壳、数值与网络请求。
''' 这里的代码测试也会用到：WPF 类型只能出现在交给 RunInUi 的 Lambda 里。
''' </summary>
Public Module ModBase

#Region "线程"

    ''' <summary>
    ''' 界面线程的同步上下文，启动时取得。没有界面时（例如测试中）为 Nothing。
    ''' </summary>
    Public UiContext As SynchronizationContext = Nothing
    ''' <summary>
    ''' Compared with the current thread in IsUiThread; set only by UiThreadSet.
    ''' </summary>
    Private UiThread As Thread = Nothing

    ''' <summary>
    ''' 记下界面线程与它的同步上下文。由程序启动时在界面线程上调用。
    ''' </summary>
    Public Sub UiThreadSet(Context As SynchronizationContext)
        UiContext = Context
        UiThread = Thread.CurrentThread
    End Sub

    ''' <summary>
    ''' 当前是否在界面线程上；没有界面时视为是。
    ''' </summary>
    Public Function IsUiThread() As Boolean
        ' With no context, every thread counts as the UI thread, so RunInUi runs work inline, as
        ' in tests.
        Return UiContext Is Nothing OrElse Thread.CurrentThread Is UiThread
    End Function

    ''' <summary>
    ''' 在界面线程上执行。已在界面线程上或没有界面时直接执行。
    ''' </summary>
    ''' <param name="WaitUntilDone">是否等待执行完成。</param>
    Public Sub RunInUi(Action As Action, Optional WaitUntilDone As Boolean = False)
        ' Inline and Send calls let exceptions reach the caller; only the posted branch catches
        ' and logs them, since nobody waits for it.
        If IsUiThread() Then
            Action()
        ElseIf WaitUntilDone Then
            ' Send blocks this thread until the UI thread has run Action.
            UiContext.Send(Sub() Action(), Nothing)
        Else
            UiContext.Post(Sub()
                               Try
                                   Action()
                               Catch ex As Exception
                                   Logger.Error(ex, "在界面线程执行操作失败", LogBehavior.AlertThenFeedback)
                               End Try
                           End Sub, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' 在线程池中执行。
    ''' </summary>
    Public Sub RunInThread(Action As Action)
        ' Exceptions are logged here because an unhandled exception on a pool thread ends the
        ' process.
        ThreadPool.QueueUserWorkItem(Sub()
                                         Try
                                             Action()
                                         Catch ex As Exception
                                             Logger.Error(ex, "后台任务执行失败", LogBehavior.AlertThenFeedback)
                                         End Try
                                     End Sub)
    End Sub

    ''' <summary>
    ''' 在新的后台线程中执行。
    ''' </summary>
    Public Function RunInNewThread(Action As Action, Name As String, Optional Priority As ThreadPriority = ThreadPriority.Normal) As Thread
        ' IsBackground lets the process exit without waiting for this thread; the thread is
        ' returned so the caller can join or inspect it.
        Dim NewThread As New Thread(Sub()
                                        Try
                                            Action()
                                        Catch ex As Exception
                                            Logger.Error(ex, $"线程 {Name} 执行失败", LogBehavior.AlertThenFeedback)
                                        End Try
                                    End Sub) With {.Name = Name, .Priority = Priority, .IsBackground = True}
        NewThread.Start()
        Return NewThread
    End Function

#End Region

#Region "系统"

    ''' <summary>
    ''' 用默认浏览器打开网页。
    ''' </summary>
    Public Sub OpenWebsite(Url As String)
        Try
            ' UseShellExecute must be True for the system to open a URL with its default handler;
            ' failures are shown as alerts instead of thrown.
            Process.Start(New ProcessStartInfo(Url) With {.UseShellExecute = True})
        Catch ex As Exception
            Logger.Error(ex, "无法打开网页（" & Url & "）", LogBehavior.Alert)
        End Try
    End Sub

    ''' <summary>
    ''' 把文本复制到剪贴板。
    ''' </summary>
    Public Sub ClipboardSet(Text As String, Optional ShowHint As Boolean = True)
        ' Runs on the UI thread because the WPF clipboard needs it; a clipboard held by another
        ' program makes SetText throw, which is logged as a warning.
        RunInUi(Sub()
                    Try
                        Clipboard.SetText(Text)
                        If ShowHint Then Hint("已复制：" & Text, HintType.Green)
                    Catch ex As Exception
                        Logger.Warn(ex, "复制到剪贴板失败", LogBehavior.Alert)
                    End Try
                End Sub)
    End Sub

    ''' <summary>
    ''' 图片资源的路径前缀。
    ''' </summary>
    Public Const PathImage As String = "pack://application:,,,/Images/"

#End Region

#Region "数值"

    ''' <summary>
    ''' 本机的标识，每次运行都相同。
    ''' </summary>
    Public ReadOnly Identify As String = Environment.MachineName

    ''' <summary>
    ''' 取 Min 到 Max 之间（含两端）的随机整数。
    ''' </summary>
    Public Function RandomInteger(Min As Integer, Max As Integer) As Integer
        ' Next excludes its upper bound, hence Max + 1: RandomInteger(1, 6) calls Next(1, 7) and
        ' can return 6.
        Return Random.Shared.Next(Min, Max + 1)
    End Function

    ''' <summary>
    ''' 当前的 Unix 时间戳（秒）。
    ''' </summary>
    Public Function GetUnixTimestampUtc() As Long
        Return DateTimeOffset.UtcNow.ToUnixTimeSeconds()
    End Function

#End Region

#Region "网络"

    ''' <summary>
    ''' 以 GET 请求网址并返回正文，失败时抛出异常。请求经由 LORVARA.Core 的 HttpRequest 发出。
    ''' </summary>
    ''' <param name="Encode">正文的编码，默认为 UTF-8。</param>
    ''' <param name="Headers">额外的请求头。</param>
    ''' <param name="Referer">Referer 请求头。</param>
    ''' <param name="Accept">Accept 请求头。</param>
    ''' <param name="Timeout">超时（毫秒）。</param>
    ''' <param name="Token">取消令牌。</param>
    ''' <param name="RetryOnNetworkError">连接失败时是否重试。</param>
    ''' <param name="UserAgent">User-Agent 请求头，默认为启动器名与版本。</param>
    ''' <param name="MakeLog">是否记录这次请求。</param>
    ''' <param name="RetryOnServerError">服务器返回 5xx 时是否重试。</param>
    Public Function NetRequestByClient(Url As String, Optional Encode As Encoding = Nothing, Optional Headers As Dictionary(Of String, String) = Nothing,
                                       Optional Referer As String = Nothing, Optional Accept As String = "*/*", Optional Timeout As Integer = 25000,
                                       Optional Token As CancellationToken = Nothing, Optional RetryOnNetworkError As Boolean = True,
                                       Optional UserAgent As String = Nothing, Optional MakeLog As Boolean = False,
                                       Optional RetryOnServerError As Boolean = True) As String
        If MakeLog Then Logger.Info("发起网络请求：" & Url)
        ' Accept and User-Agent are set first; Referer and the extra headers follow.
        Dim Request = HttpRequest.Create(Url).
            WithHeader("Accept", Accept).
            WithHeader("User-Agent", If(UserAgent, "LORVARA/" & Basics.VersionName))
        If Referer IsNot Nothing Then Request.WithHeader("Referer", Referer)
        If Headers IsNot Nothing Then
            For Each Header In Headers
                Request.WithHeader(Header.Key, Header.Value)
            Next
        End If
        ' The linked source cancels on either the caller's token or the Timeout, which is 25000 ms
        ' by default.
        Using Cts = CancellationTokenSource.CreateLinkedTokenSource(Token)
            Cts.CancelAfter(Timeout)
            Try
                ' Blocks the calling thread until the whole body has been read.
                Using Response = Request.SendAsync(Nothing, RetryOnNetworkError, RetryOnServerError, HttpCompletionOption.ResponseContentRead, 2, Cts.Token).GetAwaiter().GetResult()
                    ' The body is read even for failed responses so it can go into the error
                    ' message.
                    Dim Bytes = Response.Content.ReadAsByteArrayAsync(Cts.Token).GetAwaiter().GetResult()
                    ' Bytes are decoded with Encode, UTF-8 by default, regardless of the charset
                    ' the response declares.
                    Dim Body = If(Encode, Encoding.UTF8).GetString(Bytes)
                    If Not Response.IsSuccessStatusCode Then
                        ' Example: a 404 with an empty body throws "请求 … 失败：HTTP 404"; a non-empty
                        ' body is appended after a comma.
                        Throw New HttpRequestException($"请求 {Url} 失败：HTTP {CInt(Response.StatusCode)}{If(Body = "", "", "，" & Body)}", Nothing, Response.StatusCode)
                    End If
                    Return Body
                End Using
            Catch ex As OperationCanceledException When Not Token.IsCancellationRequested
                ' Reached only when the caller's token is not cancelled, so the cancellation came
                ' from the timeout; a cancellation by the caller passes through as
                ' OperationCanceledException.
                Throw New TimeoutException($"请求 {Url} 超时", ex)
            End Try
        End Using
    End Function

#End Region

End Module
End Namespace

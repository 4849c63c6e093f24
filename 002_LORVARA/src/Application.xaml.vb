Imports System.Windows.Threading
Imports LORVARA.Core.App
Imports LORVARA.Core.App.IoC
Imports LORVARA.Core.IO.Net.Consent
Imports LORVARA.Core.Logging
Imports LORVARA.Core.Mcp

Namespace LORVARA
''' <summary>
''' 程序入口：记下界面线程，接上日志弹窗与网络授权弹窗，创建并显示主窗口，启动库中的服务。
''' </summary>
Public Class Application

    ''' <summary>
    ''' Runs once at startup, in a fixed order: the UI thread is recorded first, log and consent
    ''' handlers are attached before any window exists, and services start only after the main
    ''' window is shown.
    ''' </summary>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' Must come first so RunInUi and IsUiThread in ModBase know the dispatcher thread; until
        ' then they treat every thread as the UI thread.
        UiThreadSet(New DispatcherSynchronizationContext(Dispatcher))
        LogWrapper.Info("App", $"LORVARA {Basics.VersionName}（{Basics.VersionBranch}）正在启动")
        ' 需要窗口的日志（弹窗、调试提示）由界面显示
        Logger.ShowHandler = AddressOf ShowLog
        ' 网络访问的授权：首次运行写入默认白名单，其余用途由用户在弹窗中决定
        NetworkConsentService.SeedDefaults()
        NetworkConsentService.ConsentRequested = AddressOf AskNetworkConsent
        ' FrmMain is assigned before Show, so FormMsgBox can use it as owner once it is visible.
        FrmMain = New FormMain
        MainWindow = FrmMain
        FrmMain.Show()
        ' 启动器的实例与游戏进程交给 MCP 工具与 Discord 状态
        HostBridgeSet()
        ' 库中的服务：生命周期服务（如 Discord 状态）与 MCP 服务
        Lifecycle.Reach(LifecycleState.Loaded)
        If Settings.Get(Of Boolean)("McpEnabled") Then McpServerService.Start()
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' 界面线程上未处理的异常只记录并提示，不让启动器直接崩溃
        e.Handled = True
        ' Only exceptions on the dispatcher thread arrive here; RunInThread and RunInNewThread in
        ' ModBase catch and log their own.
        Logger.Error(e.Exception, "出现了未处理的错误", LogBehavior.AlertThenFeedback)
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        ' Stops the services brought up by Lifecycle.Reach at startup; EndProgram in FormMain
        ' reaches here through Shutdown.
        Lifecycle.StopAll()
        LogWrapper.Info("App", "程序已退出")
    End Sub

    ''' <summary>
    ''' 询问用户是否允许某项网络用途。选择“始终允许”时记入设置。
    ''' </summary>
    Private Shared Function AskNetworkConsent(Info As NetworkPurposeInfo) As Task(Of Boolean)
        Dim Result = MyMsgBox($"{Info.FeatureZh}需要访问网络：{Info.DescriptionZh}{vbCrLf}{vbCrLf}目标：{String.Join("、", Info.Hosts)}",
                              "网络访问：" & Info.TitleZh, "允许", "始终允许", "拒绝", ForceWait:=True)
        ' Result 1 is 允许 and 2 is 始终允许; any other value, such as 3 for 拒绝, denies.
        If Result = 2 Then NetworkConsentService.AllowPermanently(Info.Purpose)
        ' The dialog has already returned, so the answer is wrapped in a finished task to fit the
        ' Task(Of Boolean) handler.
        Return Task.FromResult(Result = 1 OrElse Result = 2)
    End Function

    Private Shared Sub ShowLog(Text As String, Behavior As LogBehavior)
        Select Case Behavior
            Case LogBehavior.ToastIfDebug
                Hint(Text, HintType.Red, False)
            Case LogBehavior.Alert
                MyMsgBox(Text, "提示", IsWarn:=True)
            Case LogBehavior.AlertThenFeedback
                MyMsgBox(Text & vbCrLf & vbCrLf & "如果问题反复出现，请把日志文件夹（LORVARA\Log）发给开发者。", "出现错误", IsWarn:=True)
        End Select
    End Sub

End Class
End Namespace

Imports System.Windows.Threading
Imports LORVARA.Core.App
Imports LORVARA.Core.Logging

Namespace LORVARA
''' <summary>
''' 程序入口：记下界面线程，接上日志弹窗，创建并显示主窗口。
''' </summary>
Public Class Application

    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        UiThreadSet(New DispatcherSynchronizationContext(Dispatcher))
        LogWrapper.Info("App", $"LORVARA {Basics.VersionName}（{Basics.VersionBranch}）正在启动")
        ' 需要窗口的日志（弹窗、调试提示）由界面显示
        Logger.ShowHandler = AddressOf ShowLog
        FrmMain = New FormMain
        MainWindow = FrmMain
        FrmMain.Show()
    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ' 界面线程上未处理的异常只记录并提示，不让启动器直接崩溃
        e.Handled = True
        Logger.Error(e.Exception, "出现了未处理的错误", LogBehavior.AlertThenFeedback)
    End Sub

    Private Sub Application_Exit(sender As Object, e As ExitEventArgs) Handles Me.Exit
        LogWrapper.Info("App", "程序已退出")
    End Sub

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

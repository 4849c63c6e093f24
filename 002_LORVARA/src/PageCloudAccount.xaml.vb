' Shows a cloud account settings page in one of three states: service not configured, logged in or
' logged out. It switches between the login and logged-in panels and updates the status labels to
' match. The sign-in, session refresh and sign-out handlers call the cloud account module and show
' a hint with the outcome. Each handler then calls RefreshStatus, so the display follows the
' module's current state. The configuration panel is loaded only on the first page entry.
Imports LORVARA.ModCloudAccount

Namespace LORVARA
Public Class PageCloudAccount
    Inherits MyPageRight
    '''<summary>是否已初始化</summary>
    Private IsInit As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PageCloudAccount_PageEnter() Handles Me.PageEnter
        ' The flag is set before LoadConfig runs, so later entries skip reloading the settings but
        ' still refresh the status.
        If Not IsInit Then
            IsInit = True
            LoadConfig()
        End If
        RefreshStatus()
    End Sub

    Private Sub LoadConfig()
        SettingService.RefreshSettings(PanConfig)
    End Sub

    '''<summary>刷新账号状态显示</summary>
    Private Sub RefreshStatus()
        ' The configuration check comes first and exits early, so the login state is only read
        ' once the service is configured.
        If Not ModCloudAccount.IsConfigured() Then
            LabCloudStatus.Text = "服务尚未配置"
            LabCloudDetail.Text = "请在下方的服务配置中填入你的 Supabase 项目信息（URL 与 anon public key），并前往 supabase.com 执行初始化 SQL。"
            PanLogin.Visibility = Visibility.Visible
            PanLogged.Visibility = Visibility.Collapsed
            LabStatus.Text = "○ 未配置"
            Exit Sub
        End If
        If IsLoggedIn() Then
            Dim Email As String = GetUserEmail()
            ' If no email is stored, a placeholder name is shown instead of an empty one.
            LabCloudStatus.Text = "已登录：" & If(Email = "", "未知用户", Email)
            LabCloudDetail.Text = "联网功能（AI、联机、远程同乐、服务器下载等）已解锁。"
            PanLogin.Visibility = Visibility.Collapsed
            PanLogged.Visibility = Visibility.Visible
            LabStatus.Text = "● 已登录"
        Else
            LabCloudStatus.Text = "未登录"
            LabCloudDetail.Text = "在配套官网注册账号后，在此输入邮箱与密码登录，即可解锁全部联网功能。"
            PanLogin.Visibility = Visibility.Visible
            PanLogged.Visibility = Visibility.Collapsed
            LabStatus.Text = "○ 未登录"
        End If
    End Sub

    '''<summary>使用邮箱与密码登录</summary>
    Private Async Sub BtnCloudLogin_Click(sender As Object, e As RoutedEventArgs) Handles BtnCloudLogin.Click
        ' Sign-in stops here when RequireConfigured returns False.
        If Not RequireConfigured() Then Exit Sub
        Dim Email As String = TxtCloudEmail.Text.Trim()
        Dim Password As String = TxtCloudPassword.Password
        If Email = "" OrElse Password = "" Then
            Hint("请输入邮箱与密码。", HintType.Blue, True)
            Exit Sub
        End If
        ' The button is disabled while sign-in runs so it cannot be clicked again. It is
        ' re-enabled whether sign-in succeeds or fails.
        BtnCloudLogin.IsEnabled = False
        BtnCloudLogin.Text = "登录中……"
        Dim Result As CloudResult = Await SignInAsync(Email, Password)
        BtnCloudLogin.IsEnabled = True
        BtnCloudLogin.Text = "登录"
        If Result.Ok Then
            Hint(Result.Message, HintType.Green, True)
            ' The password box is cleared only when sign-in succeeds, so the user can correct and
            ' retry after a failure.
            TxtCloudPassword.Password = ""
        Else
            Hint(Result.Message, HintType.Red, True)
        End If
        RefreshStatus()
    End Sub

    '''<summary>打开配套官网的注册页</summary>
    Private Sub BtnCloudSignup_Click(sender As Object, e As RoutedEventArgs) Handles BtnCloudSignup.Click
        Dim WebsiteUrl As String = ""
        ' An error reading the setting is ignored, which leaves the URL empty and leads to the
        ' hint below.
        Try
            WebsiteUrl = CStr(Settings.Get("CloudWebsiteUrl", Nothing))
        Catch
        End Try
        If WebsiteUrl = "" Then
            Hint("尚未配置官网地址（设置项 CloudWebsiteUrl）。可先在 Supabase 中开启邮箱注册后，直接在本页注册。", HintType.Blue, True)
            Exit Sub
        End If
        OpenWebsite(WebsiteUrl)
    End Sub

    '''<summary>刷新云端会话</summary>
    Private Async Sub BtnCloudRefresh_Click(sender As Object, e As RoutedEventArgs) Handles BtnCloudRefresh.Click
        If Await RefreshAsync() Then
            Hint("会话已刷新。", HintType.Green, True)
        Else
            Hint("会话刷新失败，请重新登录。", HintType.Red, True)
        End If
        RefreshStatus()
    End Sub

    Private Async Sub BtnCloudLogout_Click(sender As Object, e As RoutedEventArgs) Handles BtnCloudLogout.Click
        ' The user must pick the first button, "退出" (sign out), which returns 1, to continue
        ' signing out.
        If MyMsgBox("确定要退出云端账号吗？", "退出登录", "退出", "取消") <> 1 Then Exit Sub
        Await SignOut()
        Hint("已退出登录。", HintType.Green, True)
        RefreshStatus()
    End Sub
End Class
End Namespace

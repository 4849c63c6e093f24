' Drives a page for streaming the game to a phone. It shows whether the Sunshine server is
' installed and running, the local address, the hotspot state and a cpolar tunnel for remote
' access, all read through ModRemotePlay. Everything is filled in once, on first entry, through
' RefreshAll; after that, each button re-runs only the refresh for its own section once it has
' acted. The Sunshine button's caption also serves as its state, so RefreshSunshine must run after
' every install, start or stop. Starting a tunnel runs on a worker thread and hands its result
' back to the UI thread through RunInUi.
Imports System.Threading
Imports System.Windows

Namespace LORVARA
Public Class PageRemotePlay
    Inherits MyPageRight

    ''' <summary>
    ''' Guards first-time loading, so later visits to the page keep the labels as the buttons last
    ''' left them instead of querying everything again.
    ''' </summary>
    Private IsInit As Boolean = False
    Private CpolarTunnelOn As Boolean = False

    Private Sub PageRemotePlay_PageEnter() Handles Me.PageEnter
        If Not IsInit Then
            IsInit = True
            RefreshAll()
        End If
    End Sub

    '刷新全部
    Private Sub RefreshAll()
        ' Each refresh writes only its own labels, so the order does not matter; RefreshLan and
        ' RefreshMoonlight both rebuild the same guide text.
        RefreshSunshine()
        RefreshLan()
        RefreshHotspot()
        RefreshCpolar()
        RefreshMoonlight()
    End Sub

    '刷新 Sunshine 状态
    Private Sub RefreshSunshine()
        If ModRemotePlay.IsSunshineInstalled() Then
            Dim Ver = ModRemotePlay.GetSunshineVersion()
            ' The version is appended only when non-empty, so an empty version leaves just the
            ' installed text.
            LabSunshine.Text = "Sunshine 已安装" & If(Ver = "", "", $"（版本 {Ver}）")
            If ModRemotePlay.IsSunshineRunning() Then
                LabSunshineDetail.Text = "服务运行中。可点击下方按钮停止，或打开管理页配置（首次需设置用户名密码）。"
                BtnSunshineAction.Text = "停止 Sunshine"
            Else
                LabSunshineDetail.Text = "服务未运行。点击下方按钮启动串流服务。"
                BtnSunshineAction.Text = "启动 Sunshine"
            End If
        Else
            LabSunshine.Text = "Sunshine 未安装"
            LabSunshineDetail.Text = "点击下方按钮自动下载并安装开源串流服务端（需几分钟，期间会弹出管理员授权）。"
            BtnSunshineAction.Text = "安装 Sunshine"
        End If
        ' Runs on every branch, so the status badge always reflects the running check, even on the
        ' not-installed branch.
        UpdateStatus()
    End Sub

    '刷新局域网
    Private Sub RefreshLan()
        Dim Ip = ModRemotePlay.GetLocalIpv4()
        ' StreamPort is the port Moonlight connects to, and WebPort is the management page.
        LabLan.Text = $"本机地址：{Ip}:{StreamPort}　手机在 Moonlight 中添加该地址即可"
        ' Holds the local address until a tunnel starts and writes its public address here; a
        ' later RefreshLan puts the local address back.
        LabMoonlightAddress.Text = $"{Ip}:{StreamPort}"
        UpdateGuide(Ip)
    End Sub

    '刷新移动热点
    Private Sub RefreshHotspot()
        Dim Ssid = ModRemotePlay.GetHotspotSsid()
        ' An empty SSID is the only signal that no hotspot was detected.
        If Ssid <> "" Then
            LabHotspot.Text = $"移动热点已开启（SSID：{Ssid}）。手机连接该热点后，在 Moonlight 中添加 {ModRemotePlay.GetLocalIpv4()}:{StreamPort}"
        Else
            LabHotspot.Text = "未检测到移动热点。可在 Windows 设置 → 网络和 Internet → 移动热点 中开启（若系统不支持请使用其他方式）。"
        End If
    End Sub

    '刷新 cpolar
    Private Sub RefreshCpolar()
        If ModRemotePlay.IsCpolarTunnelRunning() Then
            LabCpolar.Text = "隧道已开启，公网地址见上方输出。"
            BtnCpolar.Text = "停止隧道"
        Else
            LabCpolar.Text = "未连接。点击「开启隧道」自动创建 cpolar TCP 隧道（需已安装并登录 cpolar，首次请先在官网注册免费账号）。"
            BtnCpolar.Text = "开启隧道"
        End If
    End Sub

    '刷新 Moonlight
    Private Sub RefreshMoonlight()
        UpdateGuide(ModRemotePlay.GetLocalIpv4())
    End Sub

    Private Sub UpdateGuide(Ip As String)
        LabGuide.Text =
            "使用步骤：" & vbCrLf &
            "1. 手机安装 Moonlight（Android 在应用商店 / 官网下载）" & vbCrLf &
            "2. 打开 Moonlight → 右上角添加主机 → 输入上面的主机地址" & vbCrLf &
            "3. 电脑 Sunshine 管理页（localhost:47990）会显示配对码，输入后完成配对" & vbCrLf &
            "4. 进入后选择 Minecraft 画面即可串流；屏幕虚拟按键可在 Moonlight 设置中自定义布局与映射"
    End Sub

    Private Sub UpdateStatus()
        LabStatus.Text = If(ModRemotePlay.IsSunshineRunning(), "● 服务运行中", "○ 服务未运行")
    End Sub

    Private Sub BtnSunshineOpen_Click(sender As Object, e As RoutedEventArgs) Handles BtnSunshineOpen.Click
        OpenWebsite($"http://localhost:{WebPort}")
    End Sub

    Private Sub BtnCopyLan_Click(sender As Object, e As RoutedEventArgs) Handles BtnCopyLan.Click
        Dim Ip = ModRemotePlay.GetLocalIpv4()
        ClipboardSet($"{Ip}:{StreamPort}", False)
        Hint("主机地址已复制！", HintType.Green, True)
    End Sub

    Private Sub BtnRefreshLan_Click(sender As Object, e As RoutedEventArgs) Handles BtnRefreshLan.Click
        RefreshLan()
    End Sub

    Private Sub BtnHotspot_Click(sender As Object, e As RoutedEventArgs) Handles BtnHotspot.Click
        RefreshHotspot()
    End Sub

    Private Sub BtnCpolar_Click(sender As Object, e As RoutedEventArgs) Handles BtnCpolar.Click
        ' Both stopping and starting are gated by the login check; if it fails, the tunnel and the
        ' button are left as they were.
        If Not ModCloudAccount.RequireLogin("cpolar 隧道") Then Return
        If ModRemotePlay.IsCpolarTunnelRunning() Then
            ModRemotePlay.StopCpolarTunnel()
            CpolarTunnelOn = False
            Hint("cpolar 隧道已停止。", HintType.Green, True)
            RefreshCpolar()
        Else
            ' 隧道启动完成前禁用按钮，避免为同一端口并行启动第二个隧道
            BtnCpolar.IsEnabled = False
            RunInNewThread(
                Sub()
                    ' Runs off the UI thread because starting the tunnel blocks. It forwards the
                    ' same StreamPort that the page shows for the local address.
                    Dim Result = ModRemotePlay.StartCpolarTunnel(StreamPort, "cn")
                    ' Label and button updates must run on the UI thread, so the worker hands the
                    ' result back here.
                    RunInUi(
                        Sub()
                            ' 先刷新按钮与默认文字，下面再写入公网地址或错误信息
                            RefreshCpolar()
                            BtnCpolar.IsEnabled = True
                            ' Result is a triple: a success flag, the public address used on
                            ' success, and error text used on failure, which is both written to
                            ' the label and raised as a red hint.
                            If Result.Item1 Then
                                LabCpolar.Text = $"隧道已开启！公网地址：{Result.Item2}" & vbCrLf & "手机在 Moonlight 中添加该地址即可（异地也能连）。"
                                CpolarTunnelOn = True
                                LabMoonlightAddress.Text = Result.Item2
                                Hint("cpolar 隧道已开启！", HintType.Green, True)
                            Else
                                LabCpolar.Text = Result.Item3
                                Hint(Result.Item3, HintType.Red, True)
                            End If
                        End Sub, False)
                End Sub, Nothing, ThreadPriority.Normal)
        End If
    End Sub

    Private Sub BtnCpolarSite_Click(sender As Object, e As RoutedEventArgs) Handles BtnCpolarSite.Click
        OpenWebsite("https://www.cpolar.com")
    End Sub

    Private Sub BtnMoonlight_Click(sender As Object, e As RoutedEventArgs) Handles BtnMoonlight.Click
        OpenWebsite("https://github.com/moonlight-stream/moonlight-android/releases")
    End Sub

    ''' <summary>
    ''' The action is chosen by comparing the button caption with the exact strings RefreshSunshine
    ''' writes, so a caption changed in one place but not the other makes the click do nothing.
    ''' </summary>
    Private Async Sub BtnSunshineAction_Click(sender As Object, e As RoutedEventArgs) Handles BtnSunshineAction.Click
        If Not ModCloudAccount.RequireLogin("远程同乐") Then Return
        If BtnSunshineAction.Text = "安装 Sunshine" Then
            ' Disabled for the whole await so a second click cannot start a parallel install; it
            ' is re-enabled whether or not the install succeeded.
            BtnSunshineAction.IsEnabled = False
            BtnSunshineAction.Text = "安装中……"
            ' Progress messages replace the detail label as they arrive; RefreshSunshine
            ' overwrites the last one when the install finishes.
            Dim Ok = Await ModRemotePlay.InstallSunshineAsync(Sub(Msg) LabSunshineDetail.Text = Msg)
            If Ok Then
                ' Starts the service straight after a successful install; RefreshSunshine below
                ' then reads the running state back into the caption and the status badge.
                ModRemotePlay.StartSunshine()
                Hint("Sunshine 安装完成并已启动！", HintType.Green, True)
            Else
                Hint("Sunshine 安装失败，请重试。", HintType.Red, True)
            End If
            BtnSunshineAction.IsEnabled = True
            RefreshSunshine()
        ElseIf BtnSunshineAction.Text = "启动 Sunshine" Then
            If ModRemotePlay.StartSunshine() Then
                Hint("Sunshine 已启动！", HintType.Green, True)
            Else
                Hint("启动失败，请尝试手动运行 C:\Program Files\Sunshine\sunshine.exe", HintType.Red, True)
            End If
            RefreshSunshine()
        ElseIf BtnSunshineAction.Text = "停止 Sunshine" Then
            ModRemotePlay.StopSunshine()
            Hint("Sunshine 已停止。", HintType.Green, True)
            RefreshSunshine()
        End If
    End Sub

End Class
End Namespace

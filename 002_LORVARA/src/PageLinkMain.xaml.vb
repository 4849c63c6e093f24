Namespace LORVARA
''' <summary>
''' 联机页：经由 ModLink 开启或加入 IPv6 直连房间，并用 ModLAN 发现同一网络中的 LORVARA。
''' </summary>
Public Class PageLinkMain
    Inherits MyPageRight

    ''' <summary>联机的进度，局域网广播据此告诉他人本机的状态。</summary>
    Public Enum LinkStates
        ''' <summary>未联机</summary>
        Waiting
        ''' <summary>已加入房间，正在连接房主</summary>
        Loading
        ''' <summary>房间已开启，或已连上房主</summary>
        Finished
    End Enum

    ''' <summary>
    ''' Host is checked first, so while a room is open the state is Finished even if a guest session
    ''' also exists. A guest counts as Finished only once IsConnected is true; until then the state
    ''' is Loading.
    ''' </summary>
    Public Shared ReadOnly Property LinkState As LinkStates
        Get
            If ModLink.Host IsNot Nothing Then Return LinkStates.Finished
            If ModLink.Guest Is Nothing Then Return LinkStates.Waiting
            Return If(ModLink.Guest.IsConnected, LinkStates.Finished, LinkStates.Loading)
        End Get
    End Property

    ''' <summary>本机房间的邀请码，没有房间时为 ""。</summary>
    Public ReadOnly Property CurrentInviteCode As String
        Get
            ' Gives "" both when no room is open and when the room has no invite code, so callers
            ' only need to compare against "".
            Return If(ModLink.Host?.InviteCode, "")
        End Get
    End Property

    Public Sub New()
        InitializeComponent()
        ' Labels and the device list are redrawn from these shared events, and ModLAN is started
        ' as the page is built. The closing RefreshState fills the labels for whatever link state
        ' already exists.
        AddHandler ModLink.StateChanged, AddressOf RefreshState
        AddHandler ModLAN.DevicesChanged, AddressOf RefreshDevices
        AddHandler ModLAN.PairRequestReceived, AddressOf ModLAN_PairRequestReceived
        AddHandler ModLAN.PairResponseReceived, AddressOf ModLAN_PairResponseReceived
        ModLAN.Start()
        RefreshState()
    End Sub

#Region "房间"

    ''' <summary>
    ''' Rebuilt from ModLink on every call, with host state winning over guest state in the same
    ''' order as LinkState. The code label shows the invite code for a host, the ack code for a
    ''' guest, or nothing.
    ''' </summary>
    Private Sub RefreshState()
        If ModLink.Host IsNot Nothing Then
            LabState.Text = $"房间已开启，目标端口 {ModLink.Host.McPort}。把邀请码发给好友，再放行好友的回执码。"
            LabCode.Text = "邀请码：" & ModLink.Host.InviteCode
        ElseIf ModLink.Guest IsNot Nothing Then
            LabState.Text = If(ModLink.Guest.IsConnected,
                $"已连上房主，延迟 {ModLink.Guest.RttMs} ms。在多人游戏中添加服务器 127.0.0.1:{ModLink.Guest.LocalProxyPort}",
                "正在连接房主……请把回执码发给房主放行。")
            LabCode.Text = "回执码：" & ModLink.Guest.AckCode
        Else
            LabState.Text = "未联机：创建房间，或用邀请码加入好友的房间。"
            LabCode.Text = ""
        End If
        ' One line per peer from GetPeers, read as name, state and rtt_ms. Any state other than
        ' "connected" is shown as still hole-punching; a peer with state "connected" and rtt_ms 35
        ' reads "已连通，延迟 35 ms".
        LabPeers.Text = String.Join(vbCrLf, ModLink.GetPeers().Select(
            Function(p) $"{p("name")}：{If(CStr(p("state")) = "connected", "已连通", "正在打洞")}，延迟 {p("rtt_ms")} ms"))
        ' The copy and stop buttons are hidden only in the Waiting state, so whenever they are
        ' visible either Host or Guest is set.
        BtnCopyCode.Visibility = If(LinkState = LinkStates.Waiting, Visibility.Collapsed, Visibility.Visible)
        BtnStop.Visibility = BtnCopyCode.Visibility
    End Sub

    Private Sub BtnCreate_Click(sender As Object, e As RoutedEventArgs) Handles BtnCreate.Click
        Dim Port As Integer
        ' The text is trimmed first and only 1–65535 passes. For example, " 25565 " is accepted,
        ' while "0", "70000" or "abc" stop here with a red hint and no room is created.
        If Not Integer.TryParse(TxtPort.Text.Trim(), Port) OrElse Port < 1 OrElse Port > 65535 Then
            Hint("请填写 Minecraft 中「对局域网开放」显示的端口号。", HintType.Red)
            Return
        End If
        Try
            ' Create reports failure as non-empty text and success as "". An exception is logged
            ' with an alert instead of leaving the click handler.
            Dim ErrorText = ModLink.Create(Port)
            Hint(If(ErrorText = "", "房间已开启，请把邀请码发给好友。", ErrorText), If(ErrorText = "", HintType.Green, HintType.Red))
        Catch ex As Exception
            Logger.Warn(ex, "创建房间失败", LogBehavior.Alert)
        End Try
    End Sub

    Private Sub BtnAccept_Click(sender As Object, e As RoutedEventArgs) Handles BtnAccept.Click
        Dim Message As String = ""
        ' The hint shows whatever text Message holds after AcceptAck. The box is cleared only on
        ' success, so a mistyped code can still be corrected.
        Dim Ok = ModLink.AcceptAck(TxtAck.Text, Message)
        Hint(Message, If(Ok, HintType.Green, HintType.Red))
        If Ok Then TxtAck.Text = ""
    End Sub

    Private Sub BtnJoin_Click(sender As Object, e As RoutedEventArgs) Handles BtnJoin.Click
        JoinRoom(TxtInvite.Text, Nothing)
    End Sub

    ''' <summary>
    ''' 用邀请码加入房间。房间来自局域网中的设备时，直接把回执码发给它请求放行。
    ''' </summary>
    Private Sub JoinRoom(Code As String, HostIp As String)
        Try
            ' A non-empty result means the join failed. After a "" result Guest.AckCode is read,
            ' so Join must have set Guest before returning.
            Dim ErrorText = ModLink.Join(Code)
            If ErrorText <> "" Then
                Hint(ErrorText, HintType.Red)
            ElseIf HostIp IsNot Nothing Then
                ' HostIp is set only when joining from a discovered device, and then the ack code
                ' goes straight to that address. A manual join leaves the user to pass the code on
                ' by hand.
                ModLAN.SendPairRequest(HostIp, "join", ModLink.Guest.AckCode)
                Hint("已加入房间，正在请求房主放行……", HintType.Green)
            Else
                Hint("已加入房间，请复制回执码发给房主放行。", HintType.Green)
            End If
        Catch ex As Exception
            Logger.Warn(ex, "加入房间失败", LogBehavior.Alert)
        End Try
    End Sub

    Private Sub BtnCopyCode_Click(sender As Object, e As RoutedEventArgs) Handles BtnCopyCode.Click
        ' Prefers the host's invite code and falls back to the guest's ack code.
        ClipboardSet(If(ModLink.Host?.InviteCode, ModLink.Guest?.AckCode))
    End Sub

    Private Sub BtnStop_Click(sender As Object, e As RoutedEventArgs) Handles BtnStop.Click
        ModLink.Stop()
    End Sub

#End Region

#Region "局域网发现"

    ''' <summary>
    ''' The panel is cleared and rebuilt on every call, with a placeholder line when no device is
    ''' known.
    ''' </summary>
    Private Sub RefreshDevices()
        PanDevices.Children.Clear()
        Dim Devices = ModLAN.GetDevices()
        If Devices.Count = 0 Then PanDevices.Children.Add(New TextBlock With {.Text = "暂未发现同一网络中的 LORVARA。", .Opacity = 0.6})
        For Each Device In Devices
            Dim Row As New DockPanel With {.Margin = New Thickness(0, 0, 0, 8)}
            ' 对方的房间已开启时才带有邀请码
            If Device.InviteCode <> "" Then
                ' The Click lambda captures these locals, so each row's button joins its own
                ' device's room.
                Dim Code = Device.InviteCode, Ip = Device.Ip
                Dim BtnJoinDevice As New MyButton With {.Text = "加入", .Width = 100, .Height = 30}
                DockPanel.SetDock(BtnJoinDevice, Dock.Right)
                AddHandler BtnJoinDevice.Click, Sub() JoinRoom(Code, Ip)
                Row.Children.Add(BtnJoinDevice)
            End If
            ' The numbers follow the order of LinkStates (Waiting 0, Loading 1, Finished 2). Any
            ' other value shows as idle.
            Dim StateText = If(Device.State = 2, "联机中", If(Device.State = 1, "正在联机", "空闲"))
            Row.Children.Add(New TextBlock With {.Text = $"{Device.Name}（{Device.Ip}）：{StateText}", .VerticalAlignment = VerticalAlignment.Center})
            PanDevices.Children.Add(Row)
        Next
    End Sub

    ''' <summary>
    ''' 他人请求加入时，用本机房间的邀请码回应；请求带有回执码时，经确认后放行。
    ''' </summary>
    Private Sub ModLAN_PairRequestReceived(FromIp As String, FromName As String, Want As String, Code As String)
        ' The answer can be positive only while this machine hosts a room. A request without a
        ' code only asks for the invite code and is answered without prompting.
        Dim Ok = CurrentInviteCode <> ""
        If Ok AndAlso Code <> "" Then
            Dim Message As String = "已拒绝 " & FromName & " 的联机请求。"
            ' Because of AndAlso, AcceptAck runs only after the user picks 放行. A refusal keeps the
            ' preset message and shows it as a blue hint.
            Ok = MyMsgBox($"{FromName}（{FromIp}）请求加入你的房间。", "联机请求", "放行", "拒绝") = 1 AndAlso ModLink.AcceptAck(Code, Message)
            Hint(Message, If(Ok, HintType.Green, HintType.Blue))
        End If
        ' The invite code is sent only when Ok; for example, with no room open the reply is
        ' (False, "").
        ModLAN.SendPairResponse(FromIp, Ok, If(Ok, CurrentInviteCode, ""))
    End Sub

    Private Sub ModLAN_PairResponseReceived(Ok As Boolean, Code As String)
        ' A False reply covers both a refusal and a host whose room is gone, so the text names
        ' both cases.
        Hint(If(Ok, "房主已放行，正在连接……", "对方拒绝了联机请求，或房间已关闭。"), If(Ok, HintType.Green, HintType.Red))
    End Sub

#End Region

End Class
End Namespace

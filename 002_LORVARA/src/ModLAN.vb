' Finds other instances on the local network over UDP and exchanges pairing messages with them. A
' listen thread binds one socket to the fixed port and parses incoming compact JSON packets. A
' broadcast thread announces this instance through that same socket every few seconds and drops
' devices that have gone quiet. Both threads update the device table under Lock, and each
' notification goes through ModBase.RunInUi before an event is raised. Sending needs the socket
' that the listen thread creates, so anything sent before it exists is skipped without error.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports MeloongCore
Imports MeloongCore.Extensions
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace LORVARA
Module ModLAN

    ''' <summary>
    ''' 局域网发现模块（UDP 广播）：在固定端口监听/广播，发现同网段的 LORVARA2 实例。
    ''' </summary>

    Private Const LANPort As Integer = 4456
    ''' <summary>
    ''' Created by ListenLoop and reused by SendTo and BroadcastLoop; Stop closes it to unblock the
    ''' pending Receive.
    ''' </summary>
    Private Udp As UdpClient = Nothing
    ''' <summary>
    ''' Cleared by Stop, or by ListenLoop when the socket cannot be created, which ends both loops
    ''' at their next check.
    ''' </summary>
    Private IsRunning As Boolean = False
    ''' <summary>
    ''' Each loop compares its thread field with the current thread, so a thread left over from an
    ''' earlier Start exits instead of running alongside the new one.
    ''' </summary>
    Private BroadcastThread As Thread = Nothing
    Private ListenThread As Thread = Nothing

    ''' <summary>我自己的稳定 UUID（用于过滤自己）。</summary>
    Private MyUuid As String = ""

    ''' <summary>已发现的设备，按 UUID 索引。仅在 Lock 内访问。</summary>
    Public ReadOnly Devices As New Dictionary(Of String, LANDevice)
    Private ReadOnly Lock As New Object

    Public Class LANDevice
        Public Uuid As String = ""
        Public Name As String = "未知玩家"
        Public Ip As String = ""
        ''' <summary>0 空闲 / 1 正在开始 / 2 已开始</summary>
        Public State As Integer = 0
        Public InviteCode As String = ""
        ''' <summary>
        ''' Refreshed on every discovery packet; BroadcastLoop removes the entry once this is more
        ''' than 15 seconds old.
        ''' </summary>
        Public LastSeen As Date = Date.MinValue
    End Class

    ''' <summary>设备列表发生变化时触发。保证在主线程触发。</summary>
    Public Event DevicesChanged()
    ''' <summary>收到来自他人的配对请求。保证在主线程触发。</summary>
    Public Event PairRequestReceived(FromIp As String, FromName As String, Want As String, Code As String)
    ''' <summary>收到来自他人的配对响应。保证在主线程触发。</summary>
    Public Event PairResponseReceived(Ok As Boolean, Code As String)

    ''' <summary>启动局域网发现服务。</summary>
    Public Sub Start()
        If IsRunning Then Return
        IsRunning = True
        ' ListenLoop ignores packets carrying this value, since our own broadcasts arrive on the
        ' same port.
        MyUuid = ModBase.Identify.GetStableHashCode().ToString()

        ' The listener creates the socket, and the broadcaster skips sending while Udp is still
        ' Nothing.
        ListenThread = New Thread(AddressOf ListenLoop) With {.IsBackground = True, .Name = "LORVARA LAN Listen"}
        ListenThread.Start()
        BroadcastThread = New Thread(AddressOf BroadcastLoop) With {.IsBackground = True, .Name = "LORVARA LAN Broadcast"}
        BroadcastThread.Start()
        Logger.Info("局域网发现服务已启动（端口 " & LANPort & "）", LogBehavior.None)
    End Sub

    ''' <summary>停止局域网发现服务。</summary>
    Public Sub [Stop]()
        If Not IsRunning Then Return
        IsRunning = False
        Try
            ' Closing makes the blocked Receive throw, which ends ListenLoop; the ? covers a Stop
            ' before the socket exists.
            Udp?.Close()
        Catch
        End Try
        SyncLock Lock
            Devices.Clear()
        End SyncLock
        Logger.Info("局域网发现服务已停止", LogBehavior.None)
    End Sub

    ''' <summary>获取当前发现的设备列表（快照）。该方法可在任意线程调用。</summary>
    Public Function GetDevices() As List(Of LANDevice)
        SyncLock Lock
            ' The list is new, but it holds the same LANDevice objects that the listen thread
            ' keeps updating.
            Return Devices.Values.OrderBy(Function(d) d.Name).ToList()
        End SyncLock
    End Function

    ''' <summary>向目标 IP 发送 v1 配对请求。</summary>
    ''' <param name="Want">"join"（请求对方邀人）或 "invite"（请求对方被邀）</param>
    Public Sub SendPairRequest(TargetIp As String, Want As String, Optional Code As String = "")
        ' Keys are single letters: t is the kind ("d" discovery, "r" request, "s" response), u the
        ' sender UUID, n the name, w the wanted role, and c an invite code.
        Dim Msg As New JObject From {
            {"t", "r"},
            {"u", MyUuid},
            {"n", GetDisplayName()},
            {"w", Want},
            {"c", Code}
        }
        SendTo(TargetIp, Msg)
        Logger.Info($"已向 {TargetIp} 发送配对请求（{Want}）", LogBehavior.None)
    End Sub

    ''' <summary>向目标 IP 发送 v1 配对响应。</summary>
    Public Sub SendPairResponse(TargetIp As String, Ok As Boolean, Optional Code As String = "")
        ' o is read back by the listener as the Ok argument of PairResponseReceived.
        Dim Msg As New JObject From {
            {"t", "s"},
            {"u", MyUuid},
            {"n", GetDisplayName()},
            {"o", Ok},
            {"c", Code}
        }
        SendTo(TargetIp, Msg)
    End Sub

    ''' <summary>
    ''' Every 3 seconds the loop sends one discovery broadcast and sweeps expired devices, so a peer
    ''' can miss about five broadcasts before it is dropped.
    ''' </summary>
    Private Sub BroadcastLoop()
        ' Stop 后很快又 Start 时，旧线程醒来即退出
        While IsRunning AndAlso BroadcastThread Is Thread.CurrentThread
            Try
                If Udp IsNot Nothing Then
                    SendTo(IPAddress.Broadcast.ToString(), BuildDiscMessage())
                End If
            Catch
            End Try
            '清除过期设备：对方都离开、不再有发现包时也要定时清除
            Dim ToRemove As New List(Of String)
            SyncLock Lock
                For Each Item In Devices.Keys
                    ' For example, a device last seen 16 seconds ago gives 16 > 15 and is removed,
                    ' while one seen exactly 15 seconds ago stays until the next sweep.
                    If (Date.Now - Devices(Item).LastSeen).TotalSeconds > 15 Then ToRemove.Add(Item)
                Next
                ' Keys are collected first because removing from a Dictionary while enumerating
                ' its Keys would throw.
                For Each Item In ToRemove
                    Devices.Remove(Item)
                Next
            End SyncLock
            ' DevicesChanged fires here only when something actually expired.
            If ToRemove.Count > 0 Then ModBase.RunInUi(Sub()
                                                           RaiseEvent DevicesChanged()
                                                       End Sub, False)
            ' This 3-second interval must stay well under the 15-second expiry used above.
            Thread.Sleep(3000)
        End While
    End Sub

    Private Function BuildDiscMessage() As JObject
        ' A failure while reading the link page leaves these defaults: state 0 and no code.
        Dim State = 0, Code = ""
        Try
            If FrmLinkMain IsNot Nothing Then
                If PageLinkMain.LinkState = PageLinkMain.LinkStates.Finished Then
                    ' Only a finished link advertises its invite code; Loading reports state 1
                    ' without one.
                    State = 2 : Code = FrmLinkMain.CurrentInviteCode
                ElseIf PageLinkMain.LinkState = PageLinkMain.LinkStates.Loading Then
                    State = 1
                End If
            End If
        Catch
        End Try
        ' If(Code, "") keeps c a string even when CurrentInviteCode is Nothing.
        Return New JObject From {
            {"t", "d"},
            {"u", MyUuid},
            {"n", GetDisplayName()},
            {"s", State},
            {"c", If(Code, "")}
        }
    End Function

    Private Sub ListenLoop()
        Dim OwnUdp As UdpClient = Nothing
        Try
            OwnUdp = New UdpClient(LANPort)
            Udp = OwnUdp
            Udp.EnableBroadcast = True
            ' Receive overwrites Remote with the sender of each packet.
            Dim Remote As New IPEndPoint(IPAddress.Any, 0)
            While IsRunning AndAlso ListenThread Is Thread.CurrentThread
                Dim Data As Byte() = Nothing
                Try
                    ' Any Receive failure, including the one caused by Stop closing the socket,
                    ' ends the loop.
                    Data = Udp.Receive(Remote)
                Catch
                    Exit While ' 端口已关闭
                End Try
                Try
                    ' Malformed JSON and any other error while handling one packet go to the inner
                    ' catch, which logs it and continues with the next packet.
                    Dim Json As JObject = JObject.Parse(Encoding.UTF8.GetString(Data))
                    Dim [Type] As String = CType(Json("t"), String)
                    Dim Uuid As String = CType(Json("u"), String)
                    ' A missing u reads as Nothing, which VB compares equal to "", so such packets
                    ' are dropped like our own.
                    If Uuid = "" OrElse Uuid = MyUuid Then Continue While
                    ' By the same Nothing-equals-empty rule, a missing or empty n becomes the
                    ' default name.
                    Dim DispName As String = If(CType(Json("n"), String) = "", "未知玩家", CType(Json("n"), String))
                    ' Copied to a string now because the next Receive overwrites Remote, possibly
                    ' before the UI callbacks run.
                    Dim SrcIp As String = Remote.Address.ToString()
                    Select Case [Type]
                        Case "d" ' v1 发现
                            SyncLock Lock
                                Dim Dev As LANDevice = Nothing
                                ' Entries are keyed by UUID, so a peer whose IP changes keeps one
                                ' entry that is updated in place.
                                If Not Devices.TryGetValue(Uuid, Dev) Then
                                    Dev = New LANDevice With {.Uuid = Uuid, .Name = DispName, .Ip = SrcIp}
                                    Devices(Uuid) = Dev
                                End If
                                Dev.LastSeen = Date.Now
                                Dev.Name = DispName
                                Dev.Ip = SrcIp
                                Dev.State = CType(Json("s"), Integer)
                                ' The code is kept only for state 2, matching what
                                ' BuildDiscMessage sends.
                                Dev.InviteCode = If(Dev.State = 2, CType(Json("c"), String), "")
                            End SyncLock
                            ' This is raised for every discovery packet, even when nothing
                            ' changed.
                            ModBase.RunInUi(Sub()
                                                RaiseEvent DevicesChanged()
                                            End Sub, False)
                        Case "r" ' 配对请求
                            ' Json, SrcIp and DispName are declared inside the loop, so each
                            ' queued callback sees its own packet.
                            ModBase.RunInUi(Sub()
                                                RaiseEvent PairRequestReceived(SrcIp, DispName, CType(Json("w"), String), CType(Json("c"), String))
                                            End Sub, False)
                        Case "s" ' 配对响应
                            ModBase.RunInUi(Sub()
                                                RaiseEvent PairResponseReceived(CType(Json("o"), Boolean), CType(Json("c"), String))
                                            End Sub, False)
                    End Select
                Catch ex As Exception
                    Logger.Warn(ex, "解析局域网消息失败", LogBehavior.ToastIfDebug)
                End Try
            End While
        Catch ex As Exception
            ' Reached when creating or configuring the socket fails; errors that arrive after Stop
            ' are not logged.
            If IsRunning Then Logger.Warn(ex, "局域网监听异常", LogBehavior.ToastIfDebug)
            ' 端口被占用等无法监听时结束服务，以便之后再次 Start
            If ListenThread Is Thread.CurrentThread Then IsRunning = False
        Finally
            Try
                ' 只关闭本线程打开的端口：重新 Start 后 Udp 已是新线程的端口
                OwnUdp?.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Every message goes to the fixed port on the target; an unparsable IP or a send error is
    ''' logged, not thrown.
    ''' </summary>
    Private Sub SendTo(TargetIp As String, Json As JObject)
        Try
            If Udp Is Nothing Then Return
            Dim Data As Byte() = Encoding.UTF8.GetBytes(Json.ToString(Formatting.None))
            Udp.Send(Data, Data.Length, New IPEndPoint(IPAddress.Parse(TargetIp), LANPort))
        Catch ex As Exception
            Logger.Warn(ex, "发送局域网消息失败", LogBehavior.ToastIfDebug)
        End Try
    End Sub

    ''' <summary>获取本机显示名。</summary>
    Private Function GetDisplayName() As String
        Try
            ' Keys are tried in order and the first non-empty value wins; a key whose read fails
            ' is skipped, and the fixed name below is the last resort.
            Dim Candidates = {"LoginMsName", "CacheMsName", "LoginLegacyName", "CacheAuthName"}
            For Each Key In Candidates
                Try
                    Dim Value As String = CStr(Settings.Get(Key, Nothing))
                    If Value <> "" Then Return Value
                Catch : End Try
            Next
        Catch
        End Try
        Return "玩家"
    End Function

End Module
End Namespace

Imports System.Net
Imports LORVARA.Core.Link.Ipv6Direct
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace LORVARA
''' <summary>
''' IPv6 直连联机：同一时间只有一个房主会话或成员会话。联机页与 AI 的联机工具都经由这里。
''' </summary>
Public Module ModLink

    ''' <summary>作为房主开启的房间，没有时为 Nothing。</summary>
    Public Host As Ipv6HostSession = Nothing
    ''' <summary>作为成员加入的房间，没有时为 Nothing。</summary>
    Public Guest As Ipv6GuestSession = Nothing

    ''' <summary>房间开启、关闭，或好友、延迟变化时触发。保证在主线程触发。</summary>
    Public Event StateChanged()

    ''' <summary>
    ''' Both sessions' StateChanged events and this module's own changes are routed through here.
    ''' </summary>
    Private Sub OnSessionChanged()
        RunInUi(Sub() RaiseEvent StateChanged())
    End Sub

    ''' <summary>
    ''' 取本机最优的公网 IPv6 地址；没有时返回 Nothing。
    ''' </summary>
    Private Function GetPublicIpv6() As IPAddress
        ' Takes the first address the detector lists; an empty list gives Nothing through the
        ' null-conditional.
        Return Ipv6AddressDetector.GetPublicIpv6Addresses().FirstOrDefault()?.Address
    End Function

    ''' <summary>
    ''' 以 Minecraft 对局域网开放的端口开启房间。成功时返回 ""，否则返回原因。
    ''' </summary>
    Public Function Create(Port As Integer) As String
        ' Create and Join both refuse while either field is set, so at most one of Host and Guest
        ' is non-null.
        If Host IsNot Nothing OrElse Guest IsNot Nothing Then Return "已在联机房间中，请先停止联机。"
        Dim Address = GetPublicIpv6()
        If Address Is Nothing Then Return "未检测到可用的公网 IPv6 地址，无法创建房间。请确认网络已开启 IPv6。"
        ' The handler is attached after Start returns, and the event is raised once by hand so the
        ' page sees the new room.
        Host = Ipv6HostSession.Start(Address, Port)
        AddHandler Host.StateChanged, AddressOf OnSessionChanged
        OnSessionChanged()
        Return ""
    End Function

    ''' <summary>
    ''' 用房主的邀请码加入房间。成功时返回 ""，否则返回原因；邀请码不是房主生成的时抛出 ArgumentException。
    ''' 加入后需把 Guest.AckCode 发给房主。
    ''' </summary>
    Public Function Join(Code As String) As String
        If Host IsNot Nothing OrElse Guest IsNot Nothing Then Return "已在联机房间中，请先停止联机。"
        Dim Invite As InviteCodePayload = Nothing, ErrorText As String = ""
        ' The code is decoded before any address lookup, so a malformed code reports the codec's
        ' error even on a network without IPv6.
        If Not InviteCodeCodec.TryDecode(Code, Invite, ErrorText) Then Return ErrorText
        Dim Address = GetPublicIpv6()
        If Address Is Nothing Then Return "未检测到可用的公网 IPv6 地址，无法加入房间。请确认网络已开启 IPv6。"
        Guest = Ipv6GuestSession.Start(Address, Invite)
        AddHandler Guest.StateChanged, AddressOf OnSessionChanged
        OnSessionChanged()
        Return ""
    End Function

    ''' <summary>
    ''' 房主放行好友的回执码，返回是否成功与说明。
    ''' </summary>
    Public Function AcceptAck(Code As String, ByRef Message As String) As Boolean
        If Host Is Nothing Then
            Message = "尚未创建房间。"
            Return False
        End If
        ' The session decides whether the code is valid and fills Message.
        Return Host.TryAcceptGuestAck(Code, Message)
    End Function

    ''' <summary>
    ''' 停止联机，关闭当前的房间。
    ''' </summary>
    Public Sub [Stop]()
        If Host Is Nothing AndAlso Guest Is Nothing Then Return
        ' 先清空再关闭，关闭过程中触发的状态变化读到的已是未联机
        Dim OldHost = Host, OldGuest = Guest
        Host = Nothing
        Guest = Nothing
        ' Disposal is waited on synchronously, so Stop blocks the calling thread until each
        ' session has closed.
        OldHost?.DisposeAsync().AsTask().GetAwaiter().GetResult()
        OldGuest?.DisposeAsync().AsTask().GetAwaiter().GetResult()
        Logger.Info("已停止联机", LogBehavior.None)
        OnSessionChanged()
    End Sub

    ''' <summary>
    ''' 当前的联机状态。
    ''' </summary>
    Public Function GetStatus() As JObject
        If Host IsNot Nothing Then
            ' rtt_ms is the worst round-trip among the peers, so 30 and 80 give 80. With no peers,
            ' DefaultIfEmpty makes it 0.
            Dim Peers = Host.GetPeers()
            Return New JObject From {
                {"state", "hosting"}, {"role", "host"}, {"peer_count", Peers.Count},
                {"rtt_ms", Peers.Select(Function(p) p.RttMs).DefaultIfEmpty(0).Max()},
                {"mc_port", Host.McPort}, {"invite_code", Host.InviteCode}}
        ElseIf Guest IsNot Nothing Then
            ' A guest always has exactly one peer, the host, and reaches the game through the
            ' loopback address and the local proxy port.
            Return New JObject From {
                {"state", If(Guest.IsConnected, "connected", "connecting")}, {"role", "guest"}, {"peer_count", 1},
                {"rtt_ms", Guest.RttMs}, {"local_address", "127.0.0.1:" & Guest.LocalProxyPort}, {"ack_code", Guest.AckCode}}
        End If
        ' The idle reply carries no rtt, port or code fields.
        Return New JObject From {{"state", "idle"}, {"role", "none"}, {"peer_count", 0}}
    End Function

    ''' <summary>
    ''' 当前房间的节点：房主看到各位好友，成员看到房主。
    ''' </summary>
    Public Function GetPeers() As JArray
        Dim Result As New JArray
        If Host IsNot Nothing Then
            ' Friends are named by their virtual id, and any state other than Connected is shown
            ' as punching.
            For Each Peer In Host.GetPeers()
                Result.Add(New JObject From {
                    {"id", Peer.VirtualId}, {"name", "好友 #" & Peer.VirtualId},
                    {"state", If(Peer.State = DirectPeerState.Connected, "connected", "punching")}, {"rtt_ms", Peer.RttMs}})
            Next
        ElseIf Guest IsNot Nothing Then
            ' A guest lists the host under the fixed id 1.
            Result.Add(New JObject From {
                {"id", 1}, {"name", "房主 #1"}, {"state", If(Guest.IsConnected, "connected", "punching")}, {"rtt_ms", Guest.RttMs}})
        End If
        Return Result
    End Function

    ''' <summary>
    ''' 执行 AI 的联机工具（lorvara_link_*），返回 JSON 文本；失败时为 {"error": 原因}。
    ''' </summary>
    Public Function ExecuteTool(Name As String, ArgsJson As String) As String
        Dim Result As JObject
        Try
            ' Blank arguments mean an empty object. Malformed JSON throws and is caught below,
            ' coming back as an error object.
            Dim Args As JObject = If(String.IsNullOrWhiteSpace(ArgsJson), New JObject, JObject.Parse(ArgsJson))
            Dim ErrorText As String = ""
            Select Case Name
                ' Status does nothing in the Select and falls through to the shared status reply.
                Case "lorvara_link_status"
                Case "lorvara_link_create" : ErrorText = Create(Args.Value(Of Integer)("port"))
                Case "lorvara_link_join" : ErrorText = Join(Args.Value(Of String)("code"))
                ' Stop reports no error, so the reply is the status, which is now idle.
                Case "lorvara_link_stop" : [Stop]()
                Case "lorvara_link_peers"
                    ' Peers returns early with its own shape, the role plus the peer array,
                    ' instead of the full status.
                    Return New JObject From {{"role", GetStatus()("role")}, {"peers", GetPeers()}}.ToString(Formatting.None)
                Case Else : ErrorText = "未知的工具：" & Name
            End Select
            ' The other tools answer with the fresh status on success, or with an error object
            ' holding the reason.
            Result = If(ErrorText = "", GetStatus(), New JObject From {{"error", ErrorText}})
        Catch ex As Exception
            ' Exceptions, such as the ArgumentException from Join, become an error object with the
            ' message instead of reaching the caller.
            Logger.Warn(ex, $"执行联机工具 {Name} 失败", LogBehavior.None)
            Result = New JObject From {{"error", ex.Message}}
        End Try
        Return Result.ToString(Formatting.None)
    End Function

End Module
End Namespace

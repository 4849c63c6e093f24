/*
 * Runs the joining side of a direct IPv6 link. It binds a UDP socket and a loopback TCP listener,
 * turns the host's invite into an acknowledgement code, and drives a UdpReliablePeer keyed with
 * the host's token and secret. Four background tasks share one cancellation source. The receive
 * loop feeds the peer only datagrams from the host endpoint, and the probe loop pings. The accept
 * loop turns each local TCP client into a tunnel stream. A LAN announcer is given a callback that
 * reports connection state, a room label and the proxy port. Peer events update the connection
 * flags and raise StateChanged, and DisposeAsync tears everything down.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Ipv6Direct;

public sealed class Ipv6GuestSession : IAsyncDisposable
{
    private const string LOG_MODULE = "Link";

    private readonly Socket _udp;
    private readonly IPEndPoint _hostEndpoint;
    private readonly UdpReliablePeer _peer;
    private readonly TcpListener _localProxy;
    /// <summary>
    /// Keyed by socket error code and shared by the send and receive paths, so each distinct code
    /// is logged once per session.
    /// </summary>
    private readonly ConcurrentDictionary<int, byte> _loggedErrors = new();
    private readonly CancellationTokenSource _cts = new();
    private readonly Task _recvTask;
    private readonly Task _probeTask;
    private readonly Task _acceptTask;
    private readonly Task _lanAnnounceTask;
    private int _connectedLogged;
    /// <summary>
    /// Latch set to 1 with Interlocked and read with Volatile; nothing in this class resets it to
    /// 0.
    /// </summary>
    private int _hasConnected;

    public string AckCode { get; }
    public IPEndPoint HostEndpoint => _hostEndpoint;
    public ushort LocalProxyPort { get; }

    // 必须完成可靠通道认证；若房主支持上报状态，还需收到“远端 MC 服务端可访问”的应用层状态；
    // 只拿到邀请码本身不能证明 MC 服务端已经成功启动并允许连接。
    public bool IsConnected => _peer.IsReachable &&
        (!_peer.RemoteGameServerStatusSupported || _peer.RemoteGameServerAvailable);
    /// <summary>
    /// Stays true after the link drops, unlike IsConnected, so callers can tell "never connected"
    /// from "lost".
    /// </summary>
    public bool HasConnected => Volatile.Read(ref _hasConnected) != 0;
    public int RttMs => _peer.RttMs;
    public bool HostRequiresOnlineAuth => _peer.RemoteRequiresOnlineAuth;

    public event Action? StateChanged;

    private Ipv6GuestSession(
        Socket udp,
        IPAddress localPublicIpv6,
        ushort localUdpPort,
        InviteCodePayload hostInvite,
        TcpListener localProxy)
    {
        _udp = udp;
        // The same normalization is applied to every received source address, so the Equals check
        // in ReceiveLoopAsync compares like with like.
        _hostEndpoint = TunnelBridgeHelper.NormalizeEndpoint(new IPEndPoint(hostInvite.Address, hostInvite.Port));
        _localProxy = localProxy;
        LocalProxyPort = (ushort)((IPEndPoint)localProxy.LocalEndpoint).Port;

        // Eight random bytes that go into both the ack code and the peer, so the host can tell one
        // guest session from another.
        var peerId = RandomNumberGenerator.GetBytes(8);
        AckCode = InviteCodeCodec.Encode(
            InviteCodeCodec.CreateGuestAck(hostInvite, localPublicIpv6, localUdpPort, peerId));

        _peer = new UdpReliablePeer(
            hostInvite.Token, hostInvite.Secret, peerId, isHost: false,
            sendRawAsync: SendToHostAsync);

        _peer.OnReachabilityChanged += reachable =>
        {
            // Here plain reachability is enough to set the latch, while the heartbeat handler
            // below also requires the host's game server status.
            if (reachable) Interlocked.Exchange(ref _hasConnected, 1);
            StateChanged?.Invoke();
        };
        _peer.OnConnectedOrHeartbeat += rtt =>
        {
            if (IsConnected) Interlocked.Exchange(ref _hasConnected, 1);
            // Exchange returns the previous value, so only the first heartbeat writes the
            // connected log line.
            if (Interlocked.Exchange(ref _connectedLogged, 1) == 0)
                LogWrapper.Info(LOG_MODULE, $"[Guest] 已与 房主 #1 连通，延迟 {rtt} ms，本地代理端口 {LocalProxyPort}，房主 LORVARA 账户标记={(_peer.RemoteRequiresOnlineAuth ? "在线/外置" : "离线")}");
            StateChanged?.Invoke();
        };

        var ep = _udp.LocalEndPoint as IPEndPoint;
        LogWrapper.Info(LOG_MODULE, $"[Guest] 客户端已启动：本地端口 {ep?.Port ?? localUdpPort}，目标 房主 #1，" +
            $"本地 MC 代理 127.0.0.1:{LocalProxyPort}");

        // The tasks start inside the constructor, so the session is live as soon as Start returns.
        _recvTask = Task.Run(() => ReceiveLoopAsync(_cts.Token));
        _probeTask = Task.Run(() => ProbeLoopAsync(_cts.Token));
        _acceptTask = Task.Run(() => AcceptLocalMcLoopAsync(_cts.Token));
        _lanAnnounceTask = Task.Run(() => LanBroadcastHelper.RunAnnouncerAsync(
            () => (IsConnected, "好友的 MC 房间", LocalProxyPort), _cts.Token));
    }

    public static Ipv6GuestSession Start(IPAddress localPublicIpv6, InviteCodePayload hostInvite)
    {
        // The secret keys the reliable peer, so a guest ack or an invite without a secret cannot
        // be used here.
        if (hostInvite.Kind != InviteKind.HostInvite || hostInvite.Secret is null)
            throw new ArgumentException("必须使用房主生成的邀请码（第二段以 H 开头）。", nameof(hostInvite));

        var udp = TunnelBridgeHelper.BindUdpSocket(localPublicIpv6, "[Guest]");
        // The port is read back after binding, so the ack code advertises the port the socket
        // actually holds.
        var udpPort = (ushort)((IPEndPoint)udp.LocalEndPoint!).Port;
        var proxy = TunnelBridgeHelper.BindRandomLocalTcpListener();
        return new Ipv6GuestSession(udp, localPublicIpv6, udpPort, hostInvite, proxy);
    }


    private async ValueTask SendToHostAsync(ReadOnlyMemory<byte> data)
    {
        try
        {
            // Failures are caught below and do not propagate to the peer, so a send that fails
            // just drops the datagram.
            await _udp.SendToAsync(data, SocketFlags.None, _hostEndpoint, _cts.Token).ConfigureAwait(false);
        }
        catch (SocketException se)
        {
            // 仅在首次出现该错误码时打日志，避免目标不可达时刷屏。
            if (_loggedErrors.TryAdd(se.ErrorCode, 1))
                LogWrapper.Warn(LOG_MODULE, $"[Guest] UDP 发送到 房主 #1 出现 Socket 错误 ({se.SocketErrorCode}/{se.ErrorCode}): {se.Message}");
        }
        catch
        {
            // 其余异常（会话已释放、取消等）静默丢弃。
        }
    }

    private async Task ReceiveLoopAsync(CancellationToken ct)
    {
        // This buffer is reused on every iteration, so HandleIncomingPacket must finish with the
        // span before the next receive.
        var buffer = new byte[2048];
        EndPoint remoteAny = new IPEndPoint(IPAddress.IPv6Any, 0);

        while (!ct.IsCancellationRequested)
        {
            try
            {
                var result = await _udp.ReceiveFromAsync(buffer, SocketFlags.None, remoteAny, ct).ConfigureAwait(false);
                if (result.RemoteEndPoint is not IPEndPoint ep) continue;
                // Datagrams from any address other than the host are dropped silently.
                if (!TunnelBridgeHelper.NormalizeEndpoint(ep).Equals(_hostEndpoint)) continue;
                _peer.HandleIncomingPacket(buffer.AsSpan(0, result.ReceivedBytes));
            }
            catch (OperationCanceledException) { break; }
            catch (SocketException se)
            {
                if (_loggedErrors.TryAdd(se.ErrorCode, 1))
                    LogWrapper.Warn(LOG_MODULE, $"[Guest] UDP 接收出现 Socket 错误 ({se.SocketErrorCode}/{se.ErrorCode}): {se.Message}");
            }
            catch { }
        }
    }

    private async Task ProbeLoopAsync(CancellationToken ct)
    {
        // 启动后先连发几个打洞探测包，加速双向穿透。
        for (var i = 0; i < 3 && !ct.IsCancellationRequested && !IsConnected; i++)
        {
            try
            {
                await _peer.SendPingAsync().ConfigureAwait(false);
                if (i < 2) await Task.Delay(40, ct).ConfigureAwait(false);
            }
            catch (OperationCanceledException) { return; }
            catch { break; }
        }
        while (!ct.IsCancellationRequested)
        {
            try
            {
                // Pings every 300 ms while the peer is unreachable and every 1200 ms once it is
                // reachable.
                await Task.Delay(_peer.IsReachable ? 1200 : 300, ct).ConfigureAwait(false);
                await _peer.SendPingAsync().ConfigureAwait(false);
            }
            catch (OperationCanceledException) { break; }
            catch { }
        }
    }

    private async Task AcceptLocalMcLoopAsync(CancellationToken ct)
    {
        while (!ct.IsCancellationRequested)
        {
            try
            {
                var tcp = await _localProxy.AcceptTcpClientAsync(ct).ConfigureAwait(false);
                // Clients whose address IsLocalProxyClient rejects are closed without opening a
                // tunnel stream.
                if (tcp.Client.RemoteEndPoint is not IPEndPoint remoteEp ||
                    !TunnelBridgeHelper.IsLocalProxyClient(remoteEp.Address))
                {
                    tcp.Dispose();
                    continue;
                }
                tcp.NoDelay = true;
                // Each connection is handled in its own task so the accept loop can take the next
                // client at once.
                _ = Task.Run(async () =>
                {
                    using var _ = tcp;
                    var netStream = tcp.GetStream();
                    try
                    {
                        // Every local TCP connection gets its own reliable stream over the shared
                        // UDP link.
                        var remoteStream = _peer.OpenStream();
                        await TunnelBridgeHelper.PumpBidirectionalAsync(tcp, netStream, remoteStream, ct).ConfigureAwait(false);
                    }
                    finally
                    {
                        // The finally block runs before the using disposes tcp, so the stream is
                        // closed ahead of its client.
                        await netStream.DisposeAsync();
                    }
                });
            }
            catch (OperationCanceledException) { break; }
            catch { }
        }
    }
    public async ValueTask DisposeAsync()
    {
        // Cancelling first lets the loops exit. Stopping the listener and disposing the socket
        // breaks any pending accept or receive. The token source is disposed last because the
        // tasks still hold its token.
        _cts.Cancel();
        _localProxy.Stop();
        _udp.Dispose();
        await _peer.DisposeAsync().ConfigureAwait(false);

        try { await _recvTask.ConfigureAwait(false); } catch { }
        try { await _probeTask.ConfigureAwait(false); } catch { }
        try { await _acceptTask.ConfigureAwait(false); } catch { }
        try { await _lanAnnounceTask.ConfigureAwait(false); } catch { }

        _cts.Dispose();
    }
}

/*
 * Runs the hosting side of a direct IPv6 link. It binds a UDP socket, draws a random token and
 * per-session secret, and publishes them in an invite code. A guest is admitted only through
 * TryAcceptGuestAck, which verifies the ack and adds a PeerEntry keyed by normalized endpoint. The
 * receive loop delivers datagrams only to endpoints already in that table. Each entry owns a
 * UdpReliablePeer whose accepted streams are bridged to the local MC port on loopback. The probe
 * loop pings every peer, and disconnected peer ids are revoked. _peerCreateLock guards peer
 * creation, removal and the revocation set.
 */
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Ipv6Direct;

public sealed class Ipv6HostSession : IAsyncDisposable
{
    private const string LOG_MODULE = "Link";

    private readonly Socket _udp;
    private readonly uint _token;
    private readonly TunnelSecret _secret = TunnelSecret.Create();
    private readonly ushort _udpPort;
    private readonly IPAddress _publicAddress;
    private readonly bool _requireOnlineAuth;
    /// <summary>
    /// One entry per normalized endpoint; TryAcceptGuestAck also keeps each PeerId bound to only
    /// one endpoint.
    /// </summary>
    private readonly ConcurrentDictionary<IPEndPoint, PeerEntry> _peers = new();
    /// <summary>
    /// Guards the compound check-then-add on _peers and every access to _revokedPeerIds, which is a
    /// plain HashSet and not thread-safe.
    /// </summary>
    private readonly object _peerCreateLock = new();
    /// <summary>
    /// Hex strings of disconnected peer ids; entries are added on disconnect and none are removed
    /// during the session.
    /// </summary>
    private readonly HashSet<string> _revokedPeerIds = new(StringComparer.Ordinal);
    private readonly ConcurrentDictionary<int, byte> _loggedErrors = new();
    private readonly CancellationTokenSource _cts = new();
    private readonly Task _recvTask;
    private readonly Task _probeTask;
    private int _mcPort;
    private int _mcConnectWarned;
    private int _nextPeerId;
    /// <summary>
    /// Stored as ints so they can be read and written with Volatile; a known flag of 0 means peers
    /// are told the status is unknown.
    /// </summary>
    private int _lanServerStatusKnown;
    private int _lanServerAvailable;

    public string InviteCode { get; }
    public IPAddress PublicAddress => _publicAddress;
    public ushort UdpPort => _udpPort;
    public bool RequireOnlineAuth => _requireOnlineAuth;

    public int McPort
    {
        get => Volatile.Read(ref _mcPort);
        set
        {
            // Clamping maps 0 to 1 and 70000 to 65535. Exchange returns the old value, so only a
            // real port change clears availability; setting the same port keeps the known status.
            var nextPort = Math.Clamp(value, 1, 65535);
            if (Interlocked.Exchange(ref _mcPort, nextPort) != nextPort) ClearLanServerAvailability();
        }
    }

    public event Action? StateChanged;

    public void SetLanServerAvailability(int port, bool available)
    {
        // Reports for any port other than the current one are ignored, so a stale check on an old
        // port cannot mark the new one.
        if (port != McPort) return;
        Volatile.Write(ref _lanServerAvailable, available ? 1 : 0);
        // Availability is written before the known flag, and the peer callback reads the known
        // flag first. A reader that sees known = 1 therefore also sees the matching availability.
        Volatile.Write(ref _lanServerStatusKnown, 1);
        StateChanged?.Invoke();
    }

    public void ClearLanServerAvailability()
    {
        Volatile.Write(ref _lanServerStatusKnown, 0);
        Volatile.Write(ref _lanServerAvailable, 0);
        StateChanged?.Invoke();
    }

    private Ipv6HostSession(
        Socket udp, IPAddress publicAddress, ushort udpPort,
        uint token, int mcPort, bool requireOnlineAuth)
    {
        _udp = udp;
        _publicAddress = publicAddress;
        _udpPort = udpPort;
        _token = token;
        _mcPort = mcPort;
        _requireOnlineAuth = requireOnlineAuth;

        // The invite carries the public address, the UDP port, the token and the secret created by
        // the field initializer.
        InviteCode = InviteCodeCodec.Encode(new InviteCodePayload(
            InviteKind.HostInvite, publicAddress, udpPort, token, _secret,
            null, null, true));

        var ep = _udp.LocalEndPoint as IPEndPoint;
        LogWrapper.Info(LOG_MODULE, $"[Host] 房间已启动：本机 IPv6 已脱敏，UDP 监听端口 {ep?.Port ?? udpPort}，" +
            $"目标 MC 端口 {mcPort}，LORVARA 账户标记={(requireOnlineAuth ? "在线/外置" : "离线")}");

        _recvTask = Task.Run(() => ReceiveLoopAsync(_cts.Token));
        _probeTask = Task.Run(() => ProbeLoopAsync(_cts.Token));
    }

    public static Ipv6HostSession Start(IPAddress publicIpv6, int initialMcPort, bool requireOnlineAuth = false)
    {
        var socket = TunnelBridgeHelper.BindUdpSocket(publicIpv6, "[Host]");
        var ep = (IPEndPoint)socket.LocalEndPoint!;
        var token = BitConverter.ToUInt32(RandomNumberGenerator.GetBytes(4));
        // Zero is replaced by a fixed non-zero value, so the token is never 0.
        if (token == 0) token = 0x50434C36;
        return new Ipv6HostSession(socket, publicIpv6, (ushort)ep.Port, token, initialMcPort, requireOnlineAuth);
    }

    public bool TryAcceptGuestAck(string ackCode, out string message)
    {
        // Checks run cheapest first: decode, then kind, then the token and secret check. Only a
        // verified ack reaches the lock.
        if (!InviteCodeCodec.TryDecode(ackCode, out var ack, out message))
            return false;
        if (ack.Kind != InviteKind.GuestAck)
        {
            message = "这不是好友发来的回执码（回执码的第二段以 A 开头）。";
            return false;
        }
        if (!InviteCodeCodec.VerifyGuestAck(ack, _token, _secret))
        {
            message = "回执码认证失败或与当前房间不匹配，请重新生成并复制回执码。";
            return false;
        }

        var ep = TunnelBridgeHelper.NormalizeEndpoint(new IPEndPoint(ack.Address, ack.Port));
        bool peerExists;
        PeerEntry entry;
        lock (_peerCreateLock)
        {
            // A revoked PeerId is refused even when its ack verifies, so an old ack cannot rejoin
            // after a manual disconnect.
            if (_revokedPeerIds.Contains(Convert.ToHexString(ack.PeerId)))
            {
                message = "该好友已被房主断开，请好友重新连接并发送新的回执码。";
                return false;
            }
            peerExists = _peers.TryGetValue(ep, out var existingPeer);
            // Same endpoint with a different PeerId is refused. Same endpoint with the same PeerId
            // sets peerExists, and the existing entry is returned unchanged.
            if (existingPeer is not null && !existingPeer.PeerId.AsSpan().SequenceEqual(ack.PeerId))
            {
                message = "该端口已绑定另一个好友会话，请好友重新加入并生成回执码。";
                return false;
            }
            // Scans every entry so one PeerId cannot be bound to two endpoints.
            foreach (var item in _peers)
            {
                if (!item.Key.Equals(ep) && item.Value.PeerId.AsSpan().SequenceEqual(ack.PeerId))
                {
                    message = "该好友会话已绑定其他端口，请好友重新加入并生成回执码。";
                    return false;
                }
            }
            // Called while holding _peerCreateLock; the nested lock inside GetOrCreatePeerEntry
            // re-enters the same monitor.
            entry = GetOrCreatePeerEntry(ep, false, ack.PeerId);
        }
        // 由房主主动向好友发一轮打洞探测包，双方同时穿透 NAT/防火墙。
        _ = SendPunchBurstAsync(entry.Peer, _cts.Token);
        LogWrapper.Info(LOG_MODULE, $"[Host] 已添加 好友 #{entry.VirtualId}，正在连发打洞探测包");
        StateChanged?.Invoke();
        message = peerExists
            ? $"好友 #{entry.VirtualId} 已放行，已保留原连接，可继续输入其他好友的回执码。"
            : $"已添加 好友 #{entry.VirtualId}，正在双向打洞，可继续输入其他好友的回执码。";
        return true;
    }

    /// <summary>
    /// Reachable peers show as Connected and all others as Punching, ordered by VirtualId.
    /// </summary>
    public IReadOnlyList<DirectPeerSnapshot> GetPeers() =>
        _peers.Select(kv => new DirectPeerSnapshot(kv.Key, kv.Value.Peer.IsReachable
                ? DirectPeerState.Connected
                : DirectPeerState.Punching,
            kv.Value.Peer.RttMs, kv.Value.DirectNoAck, kv.Value.AddedUtc, kv.Value.VirtualId))
        .OrderBy(p => p.VirtualId)
        .ToList();

    public async ValueTask<bool> DisconnectPeerAsync(int virtualId)
    {
        PeerEntry removed;
        // Removal and revocation happen under one lock, so a concurrent TryAcceptGuestAck cannot
        // re-add the guest between them.
        lock (_peerCreateLock)
        {
            var found = _peers.FirstOrDefault(kv => kv.Value.VirtualId == virtualId);
            // With no match, FirstOrDefault returns a default pair whose Value is null, and the
            // method returns false.
            if (found.Value is null || !_peers.TryRemove(found.Key, out removed!)) return false;
            // 吊销该好友的 PeerId，防止持有旧回执码的好友立刻被重新放行。
            _revokedPeerIds.Add(Convert.ToHexString(removed.PeerId));
        }
        // Disposal is awaited outside the lock, since await is not allowed inside a lock block.
        await removed.Peer.DisposeAsync().ConfigureAwait(false);
        LogWrapper.Info(LOG_MODULE, $"[Host] 已手动断开 好友 #{virtualId}");
        StateChanged?.Invoke();
        return true;
    }

    private PeerEntry GetOrCreatePeerEntry(IPEndPoint ep, bool directNoAck, byte[] peerId)
    {
        ep = TunnelBridgeHelper.NormalizeEndpoint(ep);
        // This lock-free lookup handles the common case; the second lookup under the lock stops
        // two callers from creating the same endpoint.
        if (_peers.TryGetValue(ep, out var exist)) return exist;

        lock (_peerCreateLock)
        {
            if (_peers.TryGetValue(ep, out exist)) return exist;

            // Virtual ids start at 1 and only increase, so they are never reused within a session.
            var virtualId = Interlocked.Increment(ref _nextPeerId);
            var peer = new UdpReliablePeer(
                _token, _secret, peerId, isHost: true,
                sendRawAsync: data => SendToAsync(ep, virtualId, data),
                localRequiresOnlineAuth: _requireOnlineAuth,
                localGameServerStatus: () => (
                    Volatile.Read(ref _lanServerStatusKnown) != 0,
                    Volatile.Read(ref _lanServerAvailable) != 0));

            var entry = new PeerEntry
            {
                VirtualId = virtualId,
                Peer = peer,
                PeerId = peerId.ToArray(),
                DirectNoAck = directNoAck,
                AddedUtc = DateTimeOffset.UtcNow
            };

            // Each stream the guest opens is bridged to the local MC port without being awaited.
            peer.OnStreamAccepted += stream => _ = BridgeStreamToLocalMcAsync(stream, _cts.Token);
            peer.OnReachabilityChanged += _ => StateChanged?.Invoke();
            peer.OnConnectedOrHeartbeat += rtt =>
            {
                // ConnectedLogged is a field so Interlocked can take it by ref; only the first
                // heartbeat per entry logs.
                if (Interlocked.Exchange(ref entry.ConnectedLogged, 1) == 0)
                    LogWrapper.Info(LOG_MODULE, $"[Host] 与 好友 #{virtualId} 打洞连通，延迟 {rtt} ms" + (directNoAck ? "（免回执直连）" : ""));
                StateChanged?.Invoke();
            };

            // The entry is published after its handlers are attached, so the receive loop never
            // finds a peer without them.
            _peers[ep] = entry;
            return entry;
        }
    }

    // 房主在收到好友回执码后，向其短时间连续发送数个 Ping，用来同时打开双方 NAT/防火墙。
    private async Task SendPunchBurstAsync(UdpReliablePeer peer, CancellationToken ct)
    {
        // Up to three pings 40 ms apart, stopping once the peer is reachable; any exception,
        // cancellation included, ends the burst.
        for (var i = 0; i < 3 && !ct.IsCancellationRequested && !peer.IsReachable; i++)
        {
            try
            {
                await peer.SendPingAsync().ConfigureAwait(false);
                if (i < 2) await Task.Delay(40, ct).ConfigureAwait(false);
            }
            catch
            {
                break;
            }
        }
    }

    private async ValueTask SendToAsync(IPEndPoint ep, int virtualId, ReadOnlyMemory<byte> data)
    {
        try
        {
            await _udp.SendToAsync(data, SocketFlags.None, ep, _cts.Token).ConfigureAwait(false);
        }
        catch (SocketException se)
        {
            // 仅在首次出现该错误码时打日志，避免目标不可达时刷屏。
            if (_loggedErrors.TryAdd(se.ErrorCode, 1))
                LogWrapper.Warn(LOG_MODULE, $"[Host] UDP 发送到 好友 #{virtualId} 出现 Socket 错误 ({se.SocketErrorCode}/{se.ErrorCode}): {se.Message}");
        }
        catch
        {
            // 其余异常（会话已释放、取消等）静默丢弃。
        }
    }

    private async Task ReceiveLoopAsync(CancellationToken ct)
    {
        var buffer = new byte[2048];
        EndPoint remoteAny = new IPEndPoint(IPAddress.IPv6Any, 0);

        while (!ct.IsCancellationRequested)
        {
            try
            {
                var result = await _udp.ReceiveFromAsync(buffer, SocketFlags.None, remoteAny, ct).ConfigureAwait(false);
                if (result.RemoteEndPoint is not IPEndPoint rawRemote) continue;
                
                var remote = TunnelBridgeHelper.NormalizeEndpoint(rawRemote);
                var packet = buffer.AsSpan(0, result.ReceivedBytes);
                // Datagrams from endpoints that were never admitted through an ack are dropped
                // here.
                if (!_peers.TryGetValue(remote, out var entry)) continue;

                entry.Peer.HandleIncomingPacket(packet);
            }
            catch (OperationCanceledException) { break; }
            catch (SocketException se)
            {
                if (_loggedErrors.TryAdd(se.ErrorCode, 1))
                    LogWrapper.Warn(LOG_MODULE, $"[Host] UDP 接收出现 Socket 错误 ({se.SocketErrorCode}/{se.ErrorCode}): {se.Message}");
            }
            catch { }
        }
    }

    private async Task ProbeLoopAsync(CancellationToken ct)
    {
        while (!ct.IsCancellationRequested)
        {
            try
            {
                var hasPunching = false;
                // Pings each peer once per round, awaited one after another; one unreachable peer
                // keeps the 300 ms interval for all.
                foreach (var kv in _peers)
                {
                    if (!kv.Value.Peer.IsReachable) hasPunching = true;
                    await kv.Value.Peer.SendPingAsync().ConfigureAwait(false);
                }
                // 连接建立前高频发送打洞包（约 0.3 s），建立后降频保活（约 1.2 s）。
                await Task.Delay(hasPunching ? 300 : 1200, ct).ConfigureAwait(false);
            }
            catch (OperationCanceledException) { break; }
            catch { }
        }
    }

    private async Task BridgeStreamToLocalMcAsync(UdpReliablePeer.ReliableStream tunnelStream, CancellationToken ct)
    {
        // The port is read once per stream, so a later McPort change affects only new streams.
        var port = Volatile.Read(ref _mcPort);
        // Start passes initialMcPort to the constructor unclamped, so out-of-range values can
        // reach this point; the stream is closed rather than connecting.
        if (port is <= 0 or > 65535)
        {
            await tunnelStream.CloseAsync().ConfigureAwait(false);
            return;
        }

        var tcp = await TunnelBridgeHelper.ConnectLoopbackDualStackAsync(port, ct).ConfigureAwait(false);
        if (tcp is null)
        {
            // Warns once per session, however many streams fail to connect.
            if (Interlocked.Exchange(ref _mcConnectWarned, 1) == 0)
                LogWrapper.Warn(LOG_MODULE, $"[Host] 无法连接本地 MC 端口 {port}，请确认游戏内已点『对局域网开放』且端口一致");
            await tunnelStream.CloseAsync().ConfigureAwait(false);
            return;
        }

        using var _ = tcp;
        var netStream = tcp.GetStream();
        try
        {
            await TunnelBridgeHelper.PumpBidirectionalAsync(tcp, netStream, tunnelStream, ct).ConfigureAwait(false);
        }
        finally
        {
            await netStream.DisposeAsync();
        }
    }

    public async ValueTask DisposeAsync()
    {
        // Cancelling and disposing the socket first ends the receive loop before the peers are
        // torn down.
        _cts.Cancel();
        _udp.Dispose();

        PeerEntry[] peers;
        lock (_peerCreateLock)
        {
            // Snapshots and clears the table under the lock, then disposes the peers outside it
            // because disposal is awaited.
            peers = [.. _peers.Values];
            _peers.Clear();
        }

        foreach (var p in peers) await p.Peer.DisposeAsync().ConfigureAwait(false);

        try { await _recvTask.ConfigureAwait(false); } catch { }
        try { await _probeTask.ConfigureAwait(false); } catch { }

        _cts.Dispose();
    }

    /// <summary>
    /// Per-guest state; ConnectedLogged is mutable for Interlocked, and the rest is fixed at
    /// creation.
    /// </summary>
    private sealed class PeerEntry
    {
        public int ConnectedLogged;
        public required int VirtualId { get; init; }
        public required UdpReliablePeer Peer { get; init; }
        public required byte[] PeerId { get; init; }
        public required bool DirectNoAck { get; init; }
        public required DateTimeOffset AddedUtc { get; init; }
    }
}

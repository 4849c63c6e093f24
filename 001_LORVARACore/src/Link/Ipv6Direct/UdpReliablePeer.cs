/*
 * Runs a reliable, ordered, multi-stream byte transport over an unreliable datagram channel; a
 * TunnelAuthentication instance wraps packets on the way out and checks them on the way in. The
 * owner supplies the raw send delegate and feeds received datagrams to HandleIncomingPacket. The
 * peer parses a 27-byte header, answers pings, and tracks round-trip time, reachability and the
 * remote side's capability flags. It routes stream packets to ReliableStream instances keyed by
 * connection id, which number their chunks, retransmit unacknowledged ones within a 64-packet
 * window, and reorder incoming chunks using a cumulative ack plus a 64-bit selective-ack mask. A
 * background loop started in the constructor drives retransmission, the reachability timeout and
 * retirement of closed streams until DisposeAsync cancels it.
 */
using System;
using System.Buffers.Binary;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Channels;
using System.Threading.Tasks;

namespace LORVARA.Core.Link.Ipv6Direct;

public sealed class UdpReliablePeer : IAsyncDisposable
{
    public const ushort PacketMagic = 0x5043;
    public const int MaxChunkSize = 1152;
    /// <summary>
    /// The header is big-endian: 2-byte magic, 4-byte token, 1-byte type, 4-byte connection id,
    /// 4-byte sequence, 4-byte ack and 8-byte selective-ack mask, 27 bytes in total.
    /// </summary>
    private const int HeaderSize = 27;
    private const long ReachabilityTimeoutMilliseconds = 5000;
    private const long ReachabilityCheckIntervalMilliseconds = 250;

    public event Action<ReliableStream>? OnStreamAccepted;
    public event Action<int>? OnConnectedOrHeartbeat;
    public event Action<bool>? OnReachabilityChanged;

    public bool IsReachable => Volatile.Read(ref _isReachable) != 0;
    public int RttMs => Volatile.Read(ref _rttMs);
    public DateTimeOffset LastActivityUtc => new(Volatile.Read(ref _lastReceivedTicks), TimeSpan.Zero);
    public bool LocalRequiresOnlineAuth => _localRequiresOnlineAuth;
    public bool RemoteRequiresOnlineAuth => Volatile.Read(ref _remoteRequiresOnlineAuth) != 0;
    public bool RemoteGameServerStatusSupported => Volatile.Read(ref _remoteGameServerStatusSupported) != 0;
    public bool RemoteGameServerAvailable => Volatile.Read(ref _remoteGameServerAvailable) != 0;

    private readonly uint _token;
    private readonly TunnelAuthentication _authentication;
    private readonly ConcurrentDictionary<uint, ReliableStream> _streams = new();
    /// <summary>
    /// Ack state of retired streams, kept so that late packets for them are re-acknowledged instead
    /// of creating a new stream.
    /// </summary>
    private readonly ConcurrentDictionary<uint, (uint Ack, ulong SackMask)> _closedStreams = new();
    private readonly CancellationTokenSource _cts = new();
    private readonly Func<ReadOnlyMemory<byte>, ValueTask> _sendRawAsync;
    private readonly bool _localRequiresOnlineAuth;
    private readonly Func<(bool Supported, bool Available)>? _localGameServerStatus;
    private readonly Task _retransmitLoop;
    private int _nextConnId;
    /// <summary>
    /// UTC ticks of the last packet that passed the authentication, magic and token checks, exposed
    /// through LastActivityUtc.
    /// </summary>
    private long _lastReceivedTicks;
    /// <summary>
    /// Environment.TickCount64 of the last Pong. Zero means no Pong has arrived yet, which keeps
    /// the reachability check from timing out before the first one.
    /// </summary>
    private long _lastPongTimestamp;
    private long _nextReachabilityCheck;
    private int _isReachable;
    private int _rttMs;
    private int _remoteRequiresOnlineAuth;
    private int _remoteGameServerStatusSupported;
    private int _remoteGameServerAvailable;

    public UdpReliablePeer(
        uint token,
        TunnelSecret secret,
        ReadOnlySpan<byte> peerId,
        bool isHost,
        Func<ReadOnlyMemory<byte>, ValueTask> sendRawAsync,
        bool localRequiresOnlineAuth = false,
        Func<(bool Supported, bool Available)>? localGameServerStatus = null)
    {
        _token = token;
        _authentication = new TunnelAuthentication(token, secret, peerId, isHost);
        _sendRawAsync = sendRawAsync;
        _localRequiresOnlineAuth = localRequiresOnlineAuth;
        _localGameServerStatus = localGameServerStatus;
        // Activity starts at construction, so LastActivityUtc has a meaningful value before any
        // packet arrives.
        _lastReceivedTicks = DateTimeOffset.UtcNow.Ticks;
        // The retransmit loop starts immediately and runs until DisposeAsync cancels _cts.
        _retransmitLoop = Task.Run(() => RetransmitLoopAsync(_cts.Token));
    }

    public ValueTask SendPingAsync()
    {
        // The payload is this side's TickCount64. The remote echoes it back in its Pong, so the
        // RTT is measured against a single clock.
        var buf = new byte[HeaderSize + sizeof(long)];
        WriteHeader(buf, TunnelPacketType.Ping, 0, 0, 0, 0);
        BinaryPrimitives.WriteInt64BigEndian(buf.AsSpan(HeaderSize, 8), Environment.TickCount64);
        return SendPacketAsync(buf);
    }

    public ReliableStream OpenStream()
    {
        // Ids start at 1 and increase with each call. The Open packet is sent once and never
        // retransmitted, but a Data or Close packet for an unknown id also creates the stream on
        // the remote side.
        var connId = (uint)Interlocked.Increment(ref _nextConnId);
        var stream = new ReliableStream(connId, this, true);
        _streams[connId] = stream;
        _ = SendControlAsync(TunnelPacketType.Open, connId, 0);
        return stream;
    }

    public void HandleIncomingPacket(ReadOnlySpan<byte> packet)
    {
        // Packets that fail authentication, are shorter than the header, or carry the wrong magic
        // or token are dropped silently.
        if (!_authentication.TryUnprotect(packet, out var unprotected))
            return;

        packet = unprotected;
        if (packet.Length < HeaderSize)
            return;

        var magic = BinaryPrimitives.ReadUInt16BigEndian(packet[..2]);
        if (magic != PacketMagic)
            return;

        var token = BinaryPrimitives.ReadUInt32BigEndian(packet[2..6]);
        if (token != _token)
            return;

        var type = (TunnelPacketType)packet[6];
        var connId = BinaryPrimitives.ReadUInt32BigEndian(packet[7..11]);
        var seq = BinaryPrimitives.ReadUInt32BigEndian(packet[11..15]);
        var ack = BinaryPrimitives.ReadUInt32BigEndian(packet[15..19]);
        var sackMask = BinaryPrimitives.ReadUInt64BigEndian(packet[19..27]);
        // Any packet that passes these checks counts as activity, whatever its type.
        Volatile.Write(ref _lastReceivedTicks, DateTimeOffset.UtcNow.Ticks);

        switch (type)
        {
            case TunnelPacketType.Ping:
            {
                // The Pong body is the 8-byte echoed timestamp followed by one capability byte at
                // offset 35 (27 + 8).
                var pong = new byte[HeaderSize + 9];
                WriteHeader(pong, TunnelPacketType.Pong, 0, 0, 0, 0);
                // A ping without a timestamp gets a Pong that echoes zeros.
                if (packet.Length >= HeaderSize + sizeof(long))
                    packet.Slice(HeaderSize, sizeof(long)).CopyTo(pong.AsSpan(HeaderSize, sizeof(long)));
                // Capability bits: 0x01 means local online auth is required, 0x02 means game
                // server status is supported, and 0x04 means the game server is available. 0x04 is
                // only set together with 0x02.
                var capabilities = _localRequiresOnlineAuth ? (byte)1 : (byte)0;
                if (_localGameServerStatus is not null)
                {
                    try
                    {
                        var status = _localGameServerStatus();
                        if (status.Supported)
                        {
                            capabilities |= 0x02;
                            if (status.Available)
                                capabilities |= 0x04;
                        }
                    }
                    catch
                    {
                        // The heartbeat is liveness-critical; a display status failure must not stop the Pong.
                    }
                }
                pong[35] = capabilities;
                _ = SendPacketAsync(pong);
                break;
            }

            case TunnelPacketType.Pong:
                Volatile.Write(ref _lastPongTimestamp, Environment.TickCount64);
                // Only the transition from unreachable to reachable raises the event, not every
                // Pong.
                if (Interlocked.Exchange(ref _isReachable, 1) == 0)
                    OnReachabilityChanged?.Invoke(true);
                if (packet.Length >= HeaderSize + sizeof(long))
                {
                    var sent = BinaryPrimitives.ReadInt64BigEndian(packet.Slice(HeaderSize, sizeof(long)));
                    // Elapsed time is clamped to 1–9999 ms, so a zero or stale echo still yields a
                    // value in that range.
                    var rtt = (int)Math.Clamp(Environment.TickCount64 - sent, 1, 9999);
                    Volatile.Write(ref _rttMs, rtt);
                }
                // A Pong without the capability byte leaves the previous remote flags unchanged.
                if (packet.Length >= HeaderSize + sizeof(long) + 1)
                {
                    var capabilities = packet[35];
                    Volatile.Write(ref _remoteRequiresOnlineAuth, (capabilities & 0x01) != 0 ? 1 : 0);
                    Volatile.Write(ref _remoteGameServerStatusSupported, (capabilities & 0x02) != 0 ? 1 : 0);
                    Volatile.Write(ref _remoteGameServerAvailable, (capabilities & 0x04) != 0 ? 1 : 0);
                }
                OnConnectedOrHeartbeat?.Invoke(Volatile.Read(ref _rttMs));
                break;

            case TunnelPacketType.Open:
            {
                // An Open for a live stream, a new id or a retired id always gets an ack reply.
                // For a retired id, GetOrAcceptStream sends that ack itself and returns null.
                var stream = GetOrAcceptStream(connId);
                if (stream is not null)
                {
                    var (streamAck, sack) = stream.GetAckState();
                    _ = SendAckAsync(connId, streamAck, sack);
                }
                break;
            }

            case TunnelPacketType.Data:
                if (GetOrAcceptStream(connId) is { } dataStream)
                {
                    // The data is handled first; then the piggy-backed ack fields release
                    // acknowledged outgoing chunks of the same stream.
                    var payload = packet[HeaderSize..];
                    dataStream.HandleData(seq, payload);
                    dataStream.HandleAck(ack, sackMask);
                }
                break;

            case TunnelPacketType.Ack:
                // Acks never create streams, so an ack for an unknown id is ignored.
                if (_streams.TryGetValue(connId, out var ackedStream))
                    ackedStream.HandleAck(ack, sackMask);
                break;

            case TunnelPacketType.Close:
                // The Close packet carries the sender's close sequence number in the seq field.
                if (GetOrAcceptStream(connId) is { } closingStream)
                    closingStream.HandleRemoteClose(seq);
                break;
        }
    }

    /// <summary>
    /// Returns the live stream, returns null after re-acknowledging a retired one, or creates an
    /// inbound stream. GetOrAdd settles concurrent creation, and OnStreamAccepted fires only for
    /// the instance that won, so each accepted id raises it once.
    /// </summary>
    private ReliableStream? GetOrAcceptStream(uint connId)
    {
        if (_streams.TryGetValue(connId, out var stream))
            return stream;

        if (_closedStreams.TryGetValue(connId, out var closedAck))
        {
            _ = SendAckAsync(connId, closedAck.Ack, closedAck.SackMask);
            return null;
        }

        var newStream = new ReliableStream(connId, this, false);
        var actual = _streams.GetOrAdd(connId, newStream);
        if (actual == newStream)
            OnStreamAccepted?.Invoke(newStream);
        return actual;
    }

    internal ValueTask SendControlAsync(TunnelPacketType type, uint connId, uint seq)
    {
        var buf = new byte[HeaderSize];
        WriteHeader(buf, type, connId, seq, 0, 0);
        return SendPacketAsync(buf);
    }

    internal ValueTask SendAckAsync(uint connId, uint ack, ulong sackMask)
    {
        var buf = new byte[HeaderSize];
        WriteHeader(buf, TunnelPacketType.Ack, connId, 0, ack, sackMask);
        return SendPacketAsync(buf);
    }

    internal ValueTask SendDataPacketAsync(uint connId, uint seq, uint ack, ulong sackMask, ReadOnlySpan<byte> payload)
    {
        var buf = new byte[HeaderSize + payload.Length];
        WriteHeader(buf, TunnelPacketType.Data, connId, seq, ack, sackMask);
        payload.CopyTo(buf.AsSpan(HeaderSize));
        return SendPacketAsync(buf);
    }

    /// <summary>
    /// Every outgoing packet passes through Protect before reaching the raw send delegate.
    /// </summary>
    private ValueTask SendPacketAsync(ReadOnlySpan<byte> packet) =>
        _sendRawAsync(_authentication.Protect(packet));

    private void WriteHeader(Span<byte> buf, TunnelPacketType type, uint connId, uint seq, uint ack, ulong sackMask)
    {
        BinaryPrimitives.WriteUInt16BigEndian(buf[..2], PacketMagic);
        BinaryPrimitives.WriteUInt32BigEndian(buf[2..6], _token);
        buf[6] = (byte)type;
        BinaryPrimitives.WriteUInt32BigEndian(buf[7..11], connId);
        BinaryPrimitives.WriteUInt32BigEndian(buf[11..15], seq);
        BinaryPrimitives.WriteUInt32BigEndian(buf[15..19], ack);
        BinaryPrimitives.WriteUInt64BigEndian(buf[19..27], sackMask);
    }

    /// <summary>
    /// Ticks about every 15 ms. Reachability is checked at most every 250 ms and cleared once 5000
    /// ms have passed since the last Pong; Interlocked.Exchange lets only one false event fire per
    /// transition. Each stream then gets a retransmit pump, and a stream that is fully closed has
    /// its ack state moved to _closedStreams before it is removed.
    /// </summary>
    private async Task RetransmitLoopAsync(CancellationToken ct)
    {
        while (!ct.IsCancellationRequested)
        {
            try
            {
                await Task.Delay(15, ct).ConfigureAwait(false);
                var now = Environment.TickCount64;
                if (now >= Volatile.Read(ref _nextReachabilityCheck))
                {
                    Volatile.Write(ref _nextReachabilityCheck, now + ReachabilityCheckIntervalMilliseconds);
                    var lastPong = Volatile.Read(ref _lastPongTimestamp);
                    if (Volatile.Read(ref _isReachable) != 0 &&
                        lastPong != 0 &&
                        now - lastPong >= ReachabilityTimeoutMilliseconds &&
                        Interlocked.Exchange(ref _isReachable, 0) != 0)
                    {
                        OnReachabilityChanged?.Invoke(false);
                    }
                }

                foreach (var kv in _streams)
                {
                    await kv.Value.PumpRetransmitsAsync(now).ConfigureAwait(false);
                    if (kv.Value.IsFullyClosed)
                    {
                        _closedStreams[kv.Key] = kv.Value.GetAckState();
                        _streams.TryRemove(kv.Key, out _);
                    }
                }
            }
            catch (OperationCanceledException)
            {
                break;
            }
            catch
            {
                // Ignore loop errors
            }
        }
    }

    /// <summary>
    /// Cancels the loop first, then force-closes the streams so blocked writes and reads end. It
    /// waits for the loop to finish before disposing the authentication and token source that the
    /// loop uses.
    /// </summary>
    public async ValueTask DisposeAsync()
    {
        _cts.Cancel();
        foreach (var stream in _streams)
            stream.Value.ForceClose();
        _streams.Clear();
        _closedStreams.Clear();
        try { await _retransmitLoop.ConfigureAwait(false); } catch { }
        _authentication.Dispose();
        _cts.Dispose();
    }

    /// <summary>
    /// One ordered byte stream within the peer. The send side keeps _unacked under _sendLock, plus
    /// a semaphore with 64 slots that limits unacknowledged data chunks. The receive side keeps
    /// _recvExpectedSeq, _outOfOrder and an unbounded channel of delivered chunks under _recvLock;
    /// a zero-length chunk or a completed channel signals end of stream to readers.
    /// </summary>
    public sealed class ReliableStream
    {
        private const int MaxWindow = 64;

        private readonly uint _connId;
        private readonly UdpReliablePeer _peer;
        private uint _nextSendSeq;
        private uint _recvExpectedSeq;
        /// <summary>
        /// Sequence number of the peer's Close, once received. The close only takes effect after
        /// all earlier data has been delivered.
        /// </summary>
        private uint? _remoteCloseSeq;
        private bool _localClosed;
        private bool _remoteClosedDelivered;
        /// <summary>
        /// Partly consumed chunk left over from a read whose destination was smaller than the
        /// chunk.
        /// </summary>
        private byte[]? _pendingReadBuffer;
        private int _pendingReadOffset;

        private readonly object _sendLock = new();
        private readonly SortedDictionary<uint, PendingPacket> _unacked = new();
        private readonly SemaphoreSlim _windowSignal = new(MaxWindow, MaxWindow);
        private readonly object _recvLock = new();
        private readonly SortedDictionary<uint, byte[]> _outOfOrder = new();
        private readonly Channel<byte[]> _incomingChunks = Channel.CreateUnbounded<byte[]>();

        public uint ConnId => _connId;
        public uint ExpectedReceiveSeq
        {
            get
            {
                lock (_recvLock) return _recvExpectedSeq;
            }
        }

        /// <summary>
        /// True once this side has closed, the remote close has been delivered, and every
        /// outstanding packet, including this side's Close, has been acknowledged. The retransmit
        /// loop retires the stream at that point.
        /// </summary>
        public bool IsFullyClosed => _localClosed && _remoteClosedDelivered && _unacked.Count == 0;

        internal ReliableStream(uint connId, UdpReliablePeer peer, bool isInitiator)
        {
            _connId = connId;
            _peer = peer;
        }

        /// <summary>
        /// Splits data into chunks of at most 1152 bytes; for example, 3000 bytes go out as 1152,
        /// 1152 and 696. Each chunk waits for a window slot, takes the next sequence number and is
        /// recorded in _unacked. It is then sent with the current receive ack piggy-backed. Writing
        /// after CloseAsync or ForceClose throws ObjectDisposedException.
        /// </summary>
        public async Task WriteAsync(ReadOnlyMemory<byte> data, CancellationToken ct)
        {
            var offset = 0;
            while (offset < data.Length)
            {
                var len = Math.Min(MaxChunkSize, data.Length - offset);
                var slice = data.Slice(offset, len);
                offset += len;

                // Clear on ACK, not on send, so the send pump genuinely throttles.
                await _windowSignal.WaitAsync(ct).ConfigureAwait(false);

                uint seq;
                byte[] chunk;
                lock (_sendLock)
                {
                    if (_localClosed) throw new ObjectDisposedException(nameof(ReliableStream));
                    seq = _nextSendSeq++;
                    chunk = slice.ToArray();
                    _unacked[seq] = new PendingPacket(seq, chunk, Environment.TickCount64);
                }

                var (ack, sack) = GetAckState();
                await _peer.SendDataPacketAsync(_connId, seq, ack, sack, chunk).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Serves leftover bytes first, then waits for the next chunk. Returns 0 when the channel
        /// is completed, by a remote close or ForceClose, or when a zero-length chunk arrives. A
        /// single call never returns bytes from more than one chunk.
        /// </summary>
        public async ValueTask<int> ReadAsync(Memory<byte> destination, CancellationToken ct)
        {
            while (true)
            {
                var pending = _pendingReadBuffer;
                if (pending is { Length: > 0 } && _pendingReadOffset < pending.Length)
                {
                    var count = Math.Min(destination.Length, pending.Length - _pendingReadOffset);
                    pending.AsMemory(_pendingReadOffset, count).CopyTo(destination);
                    _pendingReadOffset += count;
                    if (_pendingReadOffset >= pending.Length)
                    {
                        _pendingReadBuffer = null;
                        _pendingReadOffset = 0;
                    }
                    return count;
                }

                if (!await _incomingChunks.Reader.WaitToReadAsync(ct).ConfigureAwait(false))
                    return 0;

                // TryRead can fail even after WaitToReadAsync returned true; the loop then waits
                // again.
                if (!_incomingChunks.Reader.TryRead(out var chunk))
                    continue;
                if (chunk.Length == 0)
                    return 0;

                _pendingReadBuffer = chunk;
                _pendingReadOffset = 0;
            }
        }

        /// <summary>
        /// The Close is sequenced after all data written so far and kept in _unacked, so it is
        /// retransmitted until acknowledged, but it takes no window slot. A second call returns
        /// without sending anything.
        /// </summary>
        public async Task CloseAsync()
        {
            uint seq;
            lock (_sendLock)
            {
                if (_localClosed) return;
                _localClosed = true;
                seq = _nextSendSeq++;
                _unacked[seq] = new PendingPacket(seq, Array.Empty<byte>(), Environment.TickCount64) { IsClose = true };
            }
            await _peer.SendControlAsync(TunnelPacketType.Close, _connId, seq).ConfigureAwait(false);
        }

        /// <summary>
        /// Drops unacknowledged packets without sending Close, returns their window slots so a
        /// waiting write wakes and fails, and ends pending reads.
        /// </summary>
        internal void ForceClose()
        {
            int held;
            lock (_sendLock)
            {
                _localClosed = true;
                // Close packets never took a window slot, so only data packets return slots.
                held = _unacked.Values.Count(p => !p.IsClose);
                _unacked.Clear();
            }
            if (held > 0)
                _windowSignal.Release(held);
            _incomingChunks.Writer.TryComplete();
        }

        /// <summary>
        /// Handles three cases by seq. Below expected is a duplicate and is only re-acked. Equal to
        /// expected is delivered, along with any buffered chunks that are now contiguous. Up to 64
        /// ahead is buffered, and anything further ahead is dropped without an ack. The ack is sent
        /// outside the lock.
        /// </summary>
        internal void HandleData(uint seq, ReadOnlySpan<byte> payload)
        {
            bool deliver = false;
            (uint Ack, ulong SackMask) state = default;

            lock (_recvLock)
            {
                if (seq < _recvExpectedSeq)
                {
                    deliver = true; // Resend ACK
                }
                else if (seq == _recvExpectedSeq)
                {
                    _incomingChunks.Writer.TryWrite(payload.ToArray());
                    _recvExpectedSeq++;
                    while (_outOfOrder.Remove(_recvExpectedSeq, out var buffered))
                    {
                        _incomingChunks.Writer.TryWrite(buffered);
                        _recvExpectedSeq++;
                    }
                    // Delivering data may reach the sequence of a Close that arrived earlier.
                    CheckRemoteCloseLocked();
                    deliver = true;
                }
                else if (seq - _recvExpectedSeq <= MaxWindow)
                {
                    _outOfOrder.TryAdd(seq, payload.ToArray());
                    deliver = true;
                }

                if (deliver)
                    state = GetAckStateLocked();
            }

            if (deliver)
                _ = _peer.SendAckAsync(_connId, state.Ack, state.SackMask);
        }

        internal void HandleRemoteClose(uint seq)
        {
            (uint Ack, ulong SackMask) state;
            lock (_recvLock)
            {
                _remoteCloseSeq = seq;
                CheckRemoteCloseLocked();
                state = GetAckStateLocked();
            }
            _ = _peer.SendAckAsync(_connId, state.Ack, state.SackMask);
        }

        private void CheckRemoteCloseLocked()
        {
            // The close applies once every sequence before it has been delivered. Setting expected
            // to closeSeq + 1 makes the next ack cover the Close itself, which removes it from the
            // sender's _unacked.
            if (_remoteCloseSeq is { } closeSeq && _recvExpectedSeq >= closeSeq && !_remoteClosedDelivered)
            {
                _remoteClosedDelivered = true;
                _recvExpectedSeq = closeSeq + 1;
                _incomingChunks.Writer.TryComplete();
            }
        }

        internal (uint Ack, ulong SackMask) GetAckState()
        {
            lock (_recvLock) return GetAckStateLocked();
        }

        /// <summary>
        /// Bit diff − 1 is set for each buffered sequence expected + diff. Example: expected 10
        /// with 12 and 14 buffered gives diffs 2 and 4, so bits 1 and 3 and mask 0b1010. The ack
        /// value 10 means everything below 10 has arrived.
        /// </summary>
        private (uint Ack, ulong SackMask) GetAckStateLocked()
        {
            ulong sackMask = 0;
            foreach (var seq in _outOfOrder.Keys)
            {
                var diff = (int)(seq - _recvExpectedSeq);
                if (diff is >= 1 and <= MaxWindow)
                    sackMask |= 1UL << (diff - 1);
            }
            return (_recvExpectedSeq, sackMask);
        }

        /// <summary>
        /// Removes every pending sequence below ack and each one whose selective-ack bit is set;
        /// with ack 10 and mask 0b1010 that is everything below 10 plus 12 and 14. Each removed
        /// data packet frees one window slot, and the release is skipped silently if the semaphore
        /// was disposed.
        /// </summary>
        internal void HandleAck(uint ack, ulong sackMask)
        {
            var acked = 0;
            lock (_sendLock)
            {
                var toRemove = new List<uint>();
                foreach (var seq in _unacked.Keys)
                {
                    if (seq < ack)
                    {
                        toRemove.Add(seq);
                    }
                    else
                    {
                        var diff = (int)(seq - ack);
                        if (diff is >= 1 and <= MaxWindow && (sackMask & (1UL << (diff - 1))) != 0)
                            toRemove.Add(seq);
                    }
                }

                foreach (var seq in toRemove)
                {
                    if (_unacked.Remove(seq, out var pending) && !pending.IsClose)
                        acked++;
                }
            }

            if (acked > 0)
            {
                try { _windowSignal.Release(acked); } catch (ObjectDisposedException) { }
            }
        }

        internal async Task PumpRetransmitsAsync(long nowMs)
        {
            List<PendingPacket>? toSend = null;
            lock (_sendLock)
            {
                // The timeout is twice the peer RTT, or 60 ms before any RTT is known, clamped to
                // 35–400 ms. An RTT of 100 ms gives 200, 10 gives 35, and 300 gives 400.
                var rto = Math.Clamp(_peer.RttMs > 0 ? _peer.RttMs * 2 : 60, 35, 400);
                foreach (var pending in _unacked.Values)
                {
                    if (nowMs - pending.LastSentMs >= rto)
                    {
                        // Timestamps are updated under the lock, so the next pump does not resend
                        // the same packet until another timeout has passed.
                        pending.LastSentMs = nowMs;
                        pending.RetransmitCount++;
                        (toSend ??= []).Add(pending);
                    }
                }
            }

            if (toSend == null) return;

            foreach (var pending in toSend)
            {
                if (pending.IsClose)
                {
                    await _peer.SendControlAsync(TunnelPacketType.Close, _connId, pending.Seq).ConfigureAwait(false);
                }
                else
                {
                    // Each resent data chunk carries fresh ack state rather than the state from
                    // its first send.
                    var (ack, sack) = GetAckState();
                    await _peer.SendDataPacketAsync(_connId, pending.Seq, ack, sack, pending.Data).ConfigureAwait(false);
                }
            }
        }

        private sealed class PendingPacket
        {
            public PendingPacket(uint seq, byte[] data, long firstSentMs)
            {
                Seq = seq;
                Data = data;
                LastSentMs = firstSentMs;
            }
            public uint Seq { get; }
            public byte[] Data { get; }
            public long LastSentMs { get; set; }
            public int RetransmitCount { get; set; }
            public bool IsClose { get; init; }
        }
    }
}

/*
 * Immutable snapshot of one direct IPv6 peer: endpoint, state, round-trip time in milliseconds,
 * no-ack flag, time added and virtual id.
 */
using System.Buffers.Binary;
using System.Collections.Concurrent;
using System.Net;
using System.Net.Sockets;
using System.Threading.Channels;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Link.Ipv6Direct;

public sealed record DirectPeerSnapshot(
    IPEndPoint Endpoint,
    DirectPeerState State,
    int RttMs,
    bool IsDirectNoAck,
    DateTimeOffset AddedUtc = default,
    int VirtualId = 0);

/*
 * Tracks a direct peer as either still punching or already connected.
 */
namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>直连对端的连接状态。</summary>
public enum DirectPeerState
{
    Punching,
    Connected
}

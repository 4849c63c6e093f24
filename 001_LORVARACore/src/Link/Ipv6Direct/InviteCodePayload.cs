/*
 * ToString shows only the kind, so formatting never prints the address, port, token, secret, peer
 * id or proof.
 */
using System.Net;

namespace LORVARA.Core.Link.Ipv6Direct;

public readonly record struct InviteCodePayload(
    InviteKind Kind,
    IPAddress Address,
    ushort Port,
    uint Token,
    TunnelSecret? Secret = null,
    byte[]? PeerId = null,
    byte[]? Proof = null,
    bool AllowOffline = true)
{
    public override string ToString() => $"{Kind}: [hide]";
}

using System.Buffers.Binary;
using System.Security.Cryptography;

namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>
/// Per-packet authentication of the tunnel: each packet is followed by a 16-byte HMAC-SHA256 tag.
/// The two keys come from the secret, the token and the guest's peer id, one per direction, so a
/// packet cannot be reflected back to its sender or replayed into another guest's session.
/// </summary>
internal sealed class TunnelAuthentication : IDisposable
{
    public const int TagSize = 16;

    private static readonly byte[] KeyLabel = "lorvara6-tunnel"u8.ToArray();

    private readonly byte[] _sendKey;
    private readonly byte[] _receiveKey;

    public TunnelAuthentication(uint token, TunnelSecret secret, ReadOnlySpan<byte> peerId, bool isHost)
    {
        var hostToGuest = DeriveKey(secret, token, peerId, (byte)'H');
        var guestToHost = DeriveKey(secret, token, peerId, (byte)'G');
        (_sendKey, _receiveKey) = isHost ? (hostToGuest, guestToHost) : (guestToHost, hostToGuest);
    }

    /// <summary>
    /// Label, token, peer id and direction byte, signed with the secret.
    /// </summary>
    private static byte[] DeriveKey(TunnelSecret secret, uint token, ReadOnlySpan<byte> peerId, byte direction)
    {
        var info = new byte[KeyLabel.Length + 4 + peerId.Length + 1];
        KeyLabel.CopyTo(info, 0);
        BinaryPrimitives.WriteUInt32BigEndian(info.AsSpan(KeyLabel.Length, 4), token);
        peerId.CopyTo(info.AsSpan(KeyLabel.Length + 4));
        info[^1] = direction;
        return secret.Sign(info);
    }

    /// <summary>
    /// Returns a fresh buffer of packet plus tag; the static HMAC keeps concurrent sends safe.
    /// </summary>
    public byte[] Protect(ReadOnlySpan<byte> packet)
    {
        var output = new byte[packet.Length + TagSize];
        packet.CopyTo(output);
        Span<byte> tag = stackalloc byte[HMACSHA256.HashSizeInBytes];
        HMACSHA256.HashData(_sendKey, packet, tag);
        tag[..TagSize].CopyTo(output.AsSpan(packet.Length));
        return output;
    }

    /// <summary>
    /// False for a packet too short to carry a tag or whose tag does not match.
    /// </summary>
    public bool TryUnprotect(ReadOnlySpan<byte> packet, out ReadOnlySpan<byte> payload)
    {
        payload = default;
        if (packet.Length < TagSize)
            return false;
        var body = packet[..^TagSize];
        Span<byte> tag = stackalloc byte[HMACSHA256.HashSizeInBytes];
        HMACSHA256.HashData(_receiveKey, body, tag);
        if (!CryptographicOperations.FixedTimeEquals(tag[..TagSize], packet[^TagSize..]))
            return false;
        payload = body;
        return true;
    }

    public void Dispose()
    {
        CryptographicOperations.ZeroMemory(_sendKey);
        CryptographicOperations.ZeroMemory(_receiveKey);
    }
}

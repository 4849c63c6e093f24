/*
 * Turns IPv6 host invites and guest acknowledgements into dash-separated text codes and back. A
 * 38-byte body holds the 16-byte address and the big-endian port, followed by either a host token
 * and secret or a guest peer id and 12-byte proof. The body is Base62-encoded, and two differently
 * tagged SHA-256 digests of it, written in Base32, form the key and check segments that TryDecode
 * recomputes. CreateGuestAck signs the guest endpoint, peer id and host token with the host
 * secret, and VerifyGuestAck rebuilds the same 32 bytes with the caller's token to compare the
 * shortened signature. The encoded body, the decoded body and the signature arrays are zeroed
 * after use.
 */
using System.Buffers.Binary;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;

namespace LORVARA.Core.Link.Ipv6Direct;

public static class InviteCodeCodec
{
    public const string HostPrefix = "LORVARA6A-";
    public const string GuestAckPrefix = "LORVARA6A-";
    public const int CodeLength = 30;
    private const int KeyLength = 4;
    private const int CheckLength = 8;

    private const string ModeOffline = "NS";
    private const string ModeOnline = "YS";

    private static readonly byte[] KeyTag = "lorvara6-key"u8.ToArray();
    private static readonly byte[] CheckTag = "lorvara6-check"u8.ToArray();
    private const string Base32Alphabet = "ABCDEFGHIJKLMNOPQRSTUVWXYZ234567";

    internal const int AckProofSize = 12;
    private const int EndpointLength = 18;
    private const int SignedAckLength = 32;

    public static string Encode(InviteCodePayload payload)
    {
        // Holds 38 bytes: address at 0–15 and port at 16–17, then for a host invite the token at
        // 18–21 and the secret from 22, or for a guest ack the peer id at 18–25 and the proof at
        // 26–37.
        Span<byte> endpoint = stackalloc byte[EndpointLength + 20];
        WriteEndpoint(endpoint, payload);
        if (payload.Kind is InviteKind.HostInvite)
        {
            ArgumentNullException.ThrowIfNull(payload.Secret);
            BinaryPrimitives.WriteUInt32BigEndian(endpoint.Slice(EndpointLength, 4), payload.Token);
            payload.Secret.CopyTo(endpoint.Slice(22));
        }
        else if (payload.Kind is InviteKind.GuestAck)
        {
            // The 8-byte peer id and 12-byte proof together fill offsets 18 to 37. The token is
            // not written for a guest ack, so a verifier must supply it from its own invite.
            if (payload.PeerId?.Length != 8 || payload.Proof?.Length != AckProofSize)
                throw new ArgumentException("Guest ACK requires authenticated session credentials.", nameof(payload));
            payload.PeerId.CopyTo(endpoint.Slice(EndpointLength, 8));
            payload.Proof.CopyTo(endpoint.Slice(26));
        }
        else throw new ArgumentException("Invalid invite kind.", nameof(payload));
        // The key segment is the kind letter plus 3 Base32 characters, 4 in all, which matches the
        // KeyLength that TryDecode requires. The check segment is 8 characters from a separately
        // tagged hash of the same body.
        var keyTag = (payload.Kind is InviteKind.HostInvite ? 'H' : 'A') + Digest(endpoint, KeyTag, KeyLength - 1);
        var check = Digest(endpoint, CheckTag, CheckLength);
        var mode = payload.AllowOffline ? ModeOffline : ModeOnline;
        var code = Base62Codec.Encode(endpoint);
        // Zeroed only after both digests and the Base62 text have been built from it, because it
        // holds the secret or the proof.
        CryptographicOperations.ZeroMemory(endpoint);
        return $"{HostPrefix}{keyTag}-{mode}-{check}-{code}";
    }

    /// <summary>
    /// The reply carries the guest's own address and port, the host token and the peer id. Its
    /// proof is the first 12 bytes of the host secret's signature over the 32 bytes from
    /// WriteSignedAck. AllowOffline is set to true on the result.
    /// </summary>
    public static InviteCodePayload CreateGuestAck(
        InviteCodePayload hostInvite, IPAddress address, ushort port, ReadOnlySpan<byte> peerId)
    {
        if (hostInvite.Kind != InviteKind.HostInvite || hostInvite.Secret is null || peerId.Length != 8)
            throw new ArgumentException("A current invite and session ID are required.", nameof(hostInvite));
        var unsigned = new InviteCodePayload(
            InviteKind.GuestAck, address, port, hostInvite.Token, null, peerId.ToArray(), null, true);
        Span<byte> signed = stackalloc byte[SignedAckLength];
        WriteSignedAck(signed, unsigned, hostInvite.Token);
        var proof = hostInvite.Secret.Sign(signed);
        try
        {
            // Only a 12-byte copy of the signature is kept. The full array is zeroed in finally,
            // even if the copy throws.
            return unsigned with { Proof = proof.AsSpan(0, AckProofSize).ToArray() };
        }
        finally
        {
            CryptographicOperations.ZeroMemory(proof);
        }
    }

    public static bool VerifyGuestAck(InviteCodePayload ack, uint token, TunnelSecret secret)
    {
        // A malformed ack returns false before secret is null-checked. Otherwise the signature is
        // recomputed with the supplied token and its first 12 bytes are compared in constant time,
        // so any difference in token, endpoint or peer id fails the check.
        if (ack.Kind != InviteKind.GuestAck || ack.Address is null ||
            ack.Address.AddressFamily != AddressFamily.InterNetworkV6 || ack.Port == 0 ||
            ack.PeerId?.Length != 8 || ack.Proof?.Length != AckProofSize)
            return false;
        ArgumentNullException.ThrowIfNull(secret);
        Span<byte> signed = stackalloc byte[SignedAckLength];
        WriteSignedAck(signed, ack, token);
        var expected = secret.Sign(signed);
        try
        {
            return CryptographicOperations.FixedTimeEquals(expected.AsSpan(0, AckProofSize), ack.Proof);
        }
        finally
        {
            CryptographicOperations.ZeroMemory(expected);
        }
    }

    private static void WriteSignedAck(Span<byte> buffer, InviteCodePayload ack, uint token)
    {
        // Fills exactly 32 bytes: a byte 3 and the endpoint length 18, then address and port at
        // 2–19, the big-endian token at 20–23 and the peer id at 24–31. Callers have already
        // checked that PeerId is 8 bytes.
        buffer[0] = 3;
        buffer[1] = EndpointLength;
        WriteEndpoint(buffer.Slice(2), ack);
        BinaryPrimitives.WriteUInt32BigEndian(buffer.Slice(20, 4), token);
        ack.PeerId.CopyTo(buffer.Slice(24));
    }

    private static void WriteEndpoint(Span<byte> buffer, InviteCodePayload payload)
    {
        // Writes 18 bytes and throws for port 0 or a non-IPv6 address, so both Encode and
        // CreateGuestAck reject such endpoints.
        if (payload.Port == 0 || payload.Address is null ||
            payload.Address.AddressFamily != AddressFamily.InterNetworkV6 ||
            !payload.Address.TryWriteBytes(buffer[..16], out var written) || written != 16)
            throw new ArgumentException("Invalid invite endpoint.", nameof(payload));
        BinaryPrimitives.WriteUInt16BigEndian(buffer.Slice(16, 2), payload.Port);
    }

    /// <returns><c>false</c> 时 <paramref name="error"/> 给出面向用户的原因</returns>
    public static bool TryDecode(string? code, out InviteCodePayload payload, out string error)
    {
        // Checks run in this order: length, prefix and key size, mode, Base62 body, digests, port.
        // The first failure sets a user-facing message and returns false.
        payload = default;
        error = "";

        if (string.IsNullOrWhiteSpace(code) || code.Length > 1024)
        {
            error = "请粘贴完整的 LORVARA6A 邀请码。";
            return false;
        }

        // Every whitespace character is removed, so a code pasted across lines or with spaces
        // still decodes.
        var normalized = new StringBuilder(code.Length);
        foreach (var c in code)
            if (!char.IsWhiteSpace(c))
                normalized.Append(c);

        // Expects exactly five segments: prefix, key, mode, check and body. Any extra dash changes
        // the count and the code is rejected.
        var parts = normalized.ToString().Split('-');

        if (parts.Length != 5 || parts[1].Length != KeyLength || !parts[0].Equals("LORVARA6A", StringComparison.OrdinalIgnoreCase))
        {
            error = "邀请码应以 LORVARA6A- 开头，形如 LORVARA6A-XXXX-NS-XXXXXXXX-…。";
            return false;
        }

        if (!parts[2].Equals(ModeOffline, StringComparison.OrdinalIgnoreCase) &&
            !parts[2].Equals(ModeOnline, StringComparison.OrdinalIgnoreCase))
        {
            error = "联机模式段无效（应为 NS 或 YS）。";
            return false;
        }

        // The body must decode to 38 bytes, the size Encode produces.
        if (!Base62Codec.TryDecode(parts[4], EndpointLength + 20, out var data))
        {
            error = "邀请码主体无法解析，可能复制不完整。";
            return false;
        }

        try
        {
            var kindFlag = parts[1][0];
            // Only H or h means a host invite. Any other first character is read as a guest ack.
            var kind = kindFlag is 'H' or 'h' ? InviteKind.HostInvite : InviteKind.GuestAck;

            // Both digests are recomputed over the decoded body and compared without regard to
            // case, so a lowercased code still passes.
            if (!((kindFlag + Digest(data, KeyTag, KeyLength - 1)).Equals(parts[1], StringComparison.OrdinalIgnoreCase)) ||
                !Digest(data, CheckTag, CheckLength).Equals(parts[3], StringComparison.OrdinalIgnoreCase))
            {
                error = "邀请码校验不通过，请让房主重新复制一份完整的码。";
                return false;
            }

            var port = BinaryPrimitives.ReadUInt16BigEndian(data.AsSpan(16, 2));
            if (port == 0)
            {
                error = "代码中的端口无效，请重新生成。";
                return false;
            }
            var address = new IPAddress(data[..16]);
            var allowOffline = parts[2].Equals(ModeOffline, StringComparison.OrdinalIgnoreCase);
            // A guest ack gets token 0 because the body does not contain one. The peer id and
            // proof are copied into new arrays before the body is zeroed.
            payload = kind is InviteKind.HostInvite
                ? new InviteCodePayload(kind, address, port,
                    BinaryPrimitives.ReadUInt32BigEndian(data.AsSpan(EndpointLength, 4)),
                    TunnelSecret.Read(data.AsSpan(22, 16)), null, null, allowOffline)
                : new InviteCodePayload(kind, address, port, 0, null,
                    data.AsSpan(EndpointLength, 8).ToArray(), data.AsSpan(26, AckProofSize).ToArray(), allowOffline);
            return true;
        }
        finally
        {
            // Runs on every path after the body is decoded, including the early returns for a bad
            // digest or port.
            CryptographicOperations.ZeroMemory(data);
        }
    }

    private static string Digest(ReadOnlySpan<byte> payload, byte[] tag, int count)
    {
        // The 16 spare bytes fit either tag (12 and 14 bytes). The hash covers only the body plus
        // the actual tag length.
        Span<byte> material = stackalloc byte[payload.Length + 16];
        payload.CopyTo(material);
        tag.AsSpan().CopyTo(material.Slice(payload.Length));
        Span<byte> hash = stackalloc byte[SHA256.HashSizeInBytes];
        SHA256.HashData(material[..(payload.Length + tag.Length)], hash);
        return Base32Tail(hash, count);
    }

    /// <summary>
    /// Reads 5-bit groups starting from the most significant bit. For hash bytes 0xFF, 0x00 it
    /// emits (0xFF&gt;&gt;3)&amp;31 = 31, which is '7', and then (0xFF00&gt;&gt;6)&amp;31 = 28,
    /// which is '4'. Bits shifted off the top of the int do not matter because each read is masked
    /// to 5 bits, and a 32-byte hash yields up to 51 characters.
    /// </summary>
    private static string Base32Tail(ReadOnlySpan<byte> hash, int count)
    {
        var output = new StringBuilder(count);
        var buffer = 0;
        var bits = 0;
        var i = 0;
        while (output.Length < count && i < hash.Length)
        {
            if (bits < 5)
            {
                buffer = (buffer << 8) | hash[i++];
                bits += 8;
            }
            var shift = bits - 5;
            output.Append(Base32Alphabet[(buffer >> shift) & 31]);
            bits -= 5;
        }
        return output.ToString();
    }
}

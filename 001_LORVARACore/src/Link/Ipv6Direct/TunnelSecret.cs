using System.Security.Cryptography;

namespace LORVARA.Core.Link.Ipv6Direct;

/// <summary>
/// The room's 16-byte shared secret. It travels only inside the host invite and keys every MAC of
/// the session.
/// </summary>
public sealed class TunnelSecret
{
    public const int Length = 16;

    private readonly byte[] _key;

    private TunnelSecret(byte[] key) => _key = key;

    public static TunnelSecret Create() => new(RandomNumberGenerator.GetBytes(Length));

    /// <summary>
    /// Copies the first 16 bytes, so the caller may clear its buffer right after.
    /// </summary>
    public static TunnelSecret Read(ReadOnlySpan<byte> source) => new(source[..Length].ToArray());

    public void CopyTo(Span<byte> destination) => _key.CopyTo(destination);

    /// <summary>
    /// HMAC-SHA256 under the secret. The 32-byte result is a fresh array the caller may clear.
    /// </summary>
    public byte[] Sign(ReadOnlySpan<byte> data) => HMACSHA256.HashData(_key, data);
}

/*
 * Turns a 38-byte invite payload into exactly 26 Chinese characters and back. The payload is read
 * as one big-endian number and shifted left four bits, and a 4-bit check seeded with the invite
 * kind fills the low bits. That number is written in base 3755, with the GB2312 level-1 characters
 * from code page 936 as digits. Decoding must be given the same kind used to encode.
 */
using System.Numerics;
using System.Text;

namespace LORVARA.Core.Link.Ipv6Direct;

internal static class CommonHanziCode
{
    internal const int PayloadLength = 38;
    internal const int CharacterCount = 26;
    internal static readonly string Alphabet = BuildAlphabet();
    private static readonly Dictionary<char, int> Digits = BuildDigits();
    /// <summary>
    /// Equals 2^308: 38 bytes are 304 bits, plus 4 check bits. A decoded value at or above this
    /// cannot have come from Encode.
    /// </summary>
    private static readonly BigInteger Limit = BigInteger.One << (PayloadLength * 8 + 4);

    private static string BuildAlphabet()
    {
        // GB2312 level-1 Hanzi: rows 0xB0..0xD7, cells 0xA1..0xFE (last row ends at 0xF9)
        var bytes = new byte[7510];
        var index = 0;
        // Rows 0xB0..0xD6 give 39 rows of 94 cells, and the last row gives 89 more, for 3755
        // characters at two bytes each, hence 7510 bytes and the length check below.
        for (var row = 0xB0; row <= 0xD7; row++)
        {
            var lastCell = row == 0xD7 ? 0xF9 : 0xFE;
            for (var cell = 0xA1; cell <= lastCell; cell++)
            {
                bytes[index++] = (byte)row;
                bytes[index++] = (byte)cell;
            }
        }

        var alphabet = (CodePagesEncodingProvider.Instance.GetEncoding(936)
                        ?? throw new InvalidOperationException("GB2312 character encoding is unavailable."))
            .GetString(bytes);
        if (alphabet.Length != 3755)
            throw new InvalidOperationException("Invalid common Hanzi alphabet.");
        return alphabet;
    }

    private static Dictionary<char, int> BuildDigits()
    {
        var digits = new Dictionary<char, int>(Alphabet.Length);
        for (var i = 0; i < Alphabet.Length; i++)
            digits.Add(Alphabet[i], i);
        return digits;
    }

    internal static string Encode(ReadOnlySpan<byte> payload, InviteKind kind)
    {
        if (payload.Length != PayloadLength)
            throw new ArgumentException("Invalid payload length.", nameof(payload));

        var value = (new BigInteger(payload, isUnsigned: true, isBigEndian: true) << 4) | Check(payload, kind);
        Span<char> characters = stackalloc char[CharacterCount];
        for (var i = CharacterCount - 1; i >= 0; i--)
        {
            value = BigInteger.DivRem(value, Alphabet.Length, out var digit);
            characters[i] = Alphabet[(int)digit];
        }

        // 3755^26 is slightly above 2^308, so any 38-byte payload fits in 26 digits. Value left
        // over here would mean the digits ran out.
        if (value != BigInteger.Zero)
            throw new InvalidOperationException("Compact code capacity exceeded.");
        return new string(characters);
    }

    internal static bool TryDecode(ReadOnlySpan<char> text, InviteKind kind, out byte[] payload)
    {
        payload = [];
        if (text.Length != CharacterCount)
            return false;

        var value = BigInteger.Zero;
        foreach (var character in text)
        {
            if (!Digits.TryGetValue(character, out var digit))
                return false;
            value = value * Alphabet.Length + digit;
        }

        if (value >= Limit)
            return false;
        var check = (int)(value & 15);
        var raw = (value >> 4).ToByteArray(isUnsigned: true, isBigEndian: true);
        var result = new byte[PayloadLength];
        // Right-aligns the bytes so that leading zero bytes lost in the number come back before
        // the check is recomputed.
        raw.CopyTo(result.AsSpan(PayloadLength - raw.Length));
        if (Check(result, kind) != check)
            return false;

        payload = result;
        return true;
    }

    private static int Check(ReadOnlySpan<byte> payload, InviteKind kind)
    {
        // A CRC-8 style loop with polynomial 0x07, seeded with the kind XOR 3. The final byte's
        // two nibbles are XORed to a check in 0..15.
        var value = (byte)((byte)kind ^ 3);
        foreach (var currentByte in payload)
        {
            value ^= currentByte;
            for (var bit = 0; bit < 8; bit++)
                value = (byte)((value << 1) ^ ((value & 0x80) != 0 ? 7 : 0));
        }
        return (value ^ (value >> 4)) & 15;
    }
}

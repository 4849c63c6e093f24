/*
 * Converts bytes to and from base-62 text by reading them as one unsigned big-endian number.
 * Leading zero bytes vanish in that number, so TryDecode needs the expected length to restore them
 * as left padding.
 */
using System.Text;

namespace LORVARA.Core.Link.Ipv6Direct;

internal static class Base62Codec
{
    private const string Alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz";

    public static string Encode(ReadOnlySpan<byte> data)
    {
        var value = new System.Numerics.BigInteger(data, isUnsigned: true, isBigEndian: true);

        if (value.IsZero)
            return "0";

        var builder = new StringBuilder(64);
        // Digits come out least significant first, so each one is inserted at the front. For
        // example, bytes 01 00 are 256 = 4*62+8, which gives "48".
        while (value > System.Numerics.BigInteger.Zero)
        {
            value = System.Numerics.BigInteger.DivRem(value, 62, out var remainder);
            builder.Insert(0, Alphabet[(int)remainder]);
        }

        return builder.ToString();
    }

    public static bool TryDecode(string text, int expectedLength, out byte[] data)
    {
        data = [];

        if (string.IsNullOrEmpty(text) || text.Length > 96)
            return false;

        var value = System.Numerics.BigInteger.Zero;
        foreach (var character in text)
        {
            var digit = Alphabet.IndexOf(character);
            if (digit < 0)
                return false;

            value = value * 62 + digit;
        }

        // Decoding "48" with expectedLength 2 gives raw 01 00. With expectedLength 1 it fails, and
        // shorter raw output is right-aligned after zero bytes.
        var raw = value.ToByteArray(isUnsigned: true, isBigEndian: true);
        if (raw.Length > expectedLength)
            return false;

        data = new byte[expectedLength];
        raw.CopyTo(data, expectedLength - raw.Length);
        return true;
    }
}

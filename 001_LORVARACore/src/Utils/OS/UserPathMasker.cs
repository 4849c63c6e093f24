/*
 * Hides the folder name that follows a "users" path segment and can be switched off globally, in
 * which case text passes through unchanged.
 */
using System;
using System.Text.RegularExpressions;

namespace LORVARA.Core.Utils.OS;

public static partial class UserPathMasker
{
    public const string Mask = "*****";

    /// <summary>
    /// Marked volatile so a change made on one thread is seen on others.
    /// </summary>
    private static volatile bool _enabled = true;

    public static bool Enabled
    {
        get => _enabled;
        set => _enabled = value;
    }

    public static string Apply(string? text) => Enabled ? MaskUserFolders(text) : text ?? string.Empty;

    /// <summary>
    /// The lookbehind matches only at the start of the text or after a slash. The name stops at a
    /// separator, whitespace, a quote or a character not allowed in paths.
    /// </summary>
    [GeneratedRegex(@"(?<![^\\/])[Uu][Ss][Ee]" + @"[Rr][Ss][\\/][^\\/\s""'<>|:*?]+")]
    private static partial Regex UserFolderPattern();

    public static string MaskUserFolders(string? text)
    {
        // A null input becomes an empty string.
        if (string.IsNullOrEmpty(text)) return text ?? string.Empty;
        if (text.IndexOf("users", StringComparison.OrdinalIgnoreCase) < 0) return text;
        // The first six characters, "users" and its separator, keep their case. For example,
        // C:\Users\name\doc becomes C:\Users\*****\doc.
        return UserFolderPattern().Replace(text, match => match.Value[..6] + Mask);
    }
}

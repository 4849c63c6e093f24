/*
 * Parses SemVer 2 versions and a small range grammar, and checks whether a version satisfies a
 * range. A range becomes a list of constraints that must all match. The accepted forms are "*" (no
 * constraints), a bare exact version, a single caret or tilde range, or up to 16 comparators
 * separated by commas or whitespace. Versions order by major, minor and patch, then by prerelease
 * identifiers, while build metadata is validated and dropped. Malformed input makes the public
 * methods return false.
 */
namespace LORVARA.Core.UI.Theme.Packages;

using System.Globalization;

/// <summary>
/// SemVer 2 version and deliberately small range subset used by the theme host.
/// </summary>
public static class ThemeVersionRange
{
    private const int MaximumRangeLength = 256;
    private const int MaximumConstraints = 16;

    public static bool IsValid(string range) => TryParseRange(range, out _);

    public static bool IsValidVersion(string version) => TryParseVersion(version, out _);

    public static bool TryCompareVersions(string left, string right, out int comparison)
    {
        comparison = 0;
        // On a parse failure comparison stays 0, so callers must check the return value.
        if (!TryParseVersion(left, out var parsedLeft) || !TryParseVersion(right, out var parsedRight)) return false;
        comparison = Compare(parsedLeft, parsedRight);
        return true;
    }

    public static bool Satisfies(string version, string range)
    {
        if (!TryParseVersion(version, out var candidate) || !TryParseRange(range, out var constraints)) return false;
        // For "*" the list is empty, so any valid version satisfies it.
        return constraints.All(constraint => constraint.Matches(candidate));
    }

    private static bool TryParseRange(string range, out List<Constraint> constraints)
    {
        constraints = [];
        if (string.IsNullOrWhiteSpace(range) || range.Length > MaximumRangeLength) return false;
        range = range.Trim();
        if (range == "*") return true;
        // For example ">= 1.0.0, <2.0.0" splits into ">=", "1.0.0" and "<2.0.0"; a range made only
        // of commas yields no parts.
        var parts = range.Split([',', ' ', '\t', '\r', '\n'], StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length is < 1 or > MaximumConstraints) return false;
        // A lone token with no operator prefix, such as "1.2.3", means exactly that version.
        if (parts.Length == 1 && !parts[0].StartsWith('>') && !parts[0].StartsWith('<') &&
            !parts[0].StartsWith('=') && !parts[0].StartsWith('^') && !parts[0].StartsWith('~'))
        {
            if (!TryParseVersion(parts[0], out var exact)) return false;
            constraints.Add(new Constraint(Comparison.Equal, exact));
            return true;
        }

        for (var index = 0; index < parts.Length; index++)
        {
            var rawPart = parts[index];
            // An operator written apart from its version is joined with the next token, so ">="
            // plus "1.0.0" becomes ">=1.0.0"; a trailing operator with nothing after it fails.
            if (rawPart is ">" or ">=" or "<" or "<=" or "=")
            {
                if (++index >= parts.Length) return false;
                rawPart += parts[index];
            }
            // Caret and tilde must be the whole range and cannot be combined with other
            // comparators: "^1.2.3" becomes >=1.2.3 and <2.0.0.
            if (rawPart.StartsWith('^') || rawPart.StartsWith('~'))
            {
                if (constraints.Count != 0 || parts.Length != 1 || !TryParseVersion(rawPart[1..], out var bottom) ||
                    !TryGetUpperBound(bottom, rawPart[0] == '^', out var top)) return false;
                constraints.Add(new Constraint(Comparison.GreaterOrEqual, bottom));
                constraints.Add(new Constraint(Comparison.Less, top));
                return true;
            }
            var comparison = Comparison.Equal;
            // Two-character operators are tested first so ">=1.0.0" is not read as ">" followed by
            // "=1.0.0".
            if (rawPart.StartsWith(">=", StringComparison.Ordinal)) { comparison = Comparison.GreaterOrEqual; rawPart = rawPart[2..]; }
            else if (rawPart.StartsWith("<=", StringComparison.Ordinal)) { comparison = Comparison.LessOrEqual; rawPart = rawPart[2..]; }
            else if (rawPart.StartsWith('>')) { comparison = Comparison.Greater; rawPart = rawPart[1..]; }
            else if (rawPart.StartsWith('<')) { comparison = Comparison.Less; rawPart = rawPart[1..]; }
            else if (rawPart.StartsWith('=')) rawPart = rawPart[1..];
            if (!TryParseVersion(rawPart, out var version)) return false;
            constraints.Add(new Constraint(comparison, version));
            if (constraints.Count > MaximumConstraints) return false;
        }
        return constraints.Count > 0;
    }

    /// <summary>
    /// Tilde raises the minor version; caret raises the leftmost non-zero of major and minor, else
    /// the patch. Examples: ~1.2.3 gives 1.3.0, ^1.2.3 gives 2.0.0, ^0.2.3 gives 0.3.0, ^0.0.3
    /// gives 0.0.4. Incrementing int.MaxValue throws under checked and is reported as false.
    /// </summary>
    private static bool TryGetUpperBound(SemanticVersion version, bool caret, out SemanticVersion upper)
    {
        upper = default;
        try
        {
            if (!caret) upper = new SemanticVersion(version.Major, checked(version.Minor + 1), 0, []);
            else if (version.Major > 0) upper = new SemanticVersion(checked(version.Major + 1), 0, 0, []);
            else if (version.Minor > 0) upper = new SemanticVersion(0, checked(version.Minor + 1), 0, []);
            else upper = new SemanticVersion(0, 0, checked(version.Patch + 1), []);
            return true;
        }
        catch (OverflowException)
        {
            return false;
        }
    }

    private static bool TryParseVersion(string value, out SemanticVersion version)
    {
        version = default;
        // Surrounding whitespace or more than 128 characters rejects the version.
        if (string.IsNullOrEmpty(value) || value.Length > 128 || !string.Equals(value, value.Trim(), StringComparison.Ordinal))
            return false;
        // Build metadata follows the first '+', may appear only once and may have leading zeros;
        // it is cut off so it never affects ordering.
        var plus = value.IndexOf('+');
        if (plus >= 0)
        {
            if (value.IndexOf('+', plus + 1) >= 0 || !IsIdentifierList(value[(plus + 1)..], allowLeadingZero: true)) return false;
            value = value[..plus];
        }
        var prerelease = Array.Empty<string>();
        // The first '-' starts the prerelease, so later hyphens belong to identifiers:
        // "1.0.0-rc-1" has the single identifier "rc-1".
        var dash = value.IndexOf('-');
        if (dash >= 0)
        {
            if (!IsIdentifierList(value[(dash + 1)..], allowLeadingZero: false)) return false;
            prerelease = value[(dash + 1)..].Split('.');
            value = value[..dash];
        }
        var parts = value.Split('.');
        if (parts.Length != 3 || !TryParseCoreNumber(parts[0], out var major) ||
            !TryParseCoreNumber(parts[1], out var minor) || !TryParseCoreNumber(parts[2], out var patch)) return false;
        version = new SemanticVersion(major, minor, patch, prerelease);
        return true;
    }

    private static bool TryParseCoreNumber(string value, out int number)
    {
        number = 0;
        // "0" is accepted but "01" is not; NumberStyles.None rules out signs and whitespace, and
        // values beyond int range fail.
        return value.Length > 0 && (value.Length == 1 || value[0] != '0') &&
            int.TryParse(value, NumberStyles.None, CultureInfo.InvariantCulture, out number);
    }

    /// <summary>
    /// Each dot-separated identifier must be non-empty and use only ASCII letters, digits or '-';
    /// in prerelease lists a purely numeric identifier may not start with '0', so "01" is rejected.
    /// </summary>
    private static bool IsIdentifierList(string value, bool allowLeadingZero)
    {
        if (value.Length == 0) return false;
        foreach (var identifier in value.Split('.'))
        {
            if (identifier.Length == 0 || identifier.Any(character => !char.IsAsciiLetterOrDigit(character) && character != '-')) return false;
            if (!allowLeadingZero && identifier.Length > 1 && identifier.All(char.IsAsciiDigit) && identifier[0] == '0') return false;
        }
        return true;
    }

    private static int Compare(SemanticVersion left, SemanticVersion right)
    {
        var comparison = left.Major.CompareTo(right.Major);
        if (comparison != 0) return comparison;
        comparison = left.Minor.CompareTo(right.Minor);
        if (comparison != 0) return comparison;
        comparison = left.Patch.CompareTo(right.Patch);
        if (comparison != 0) return comparison;
        // When either side has no prerelease, the one without ranks higher, so 1.0.0 >
        // 1.0.0-alpha; two plain versions compare equal.
        if (left.Prerelease.Length == 0 || right.Prerelease.Length == 0) return right.Prerelease.Length.CompareTo(left.Prerelease.Length);
        for (var index = 0; index < Math.Min(left.Prerelease.Length, right.Prerelease.Length); index++)
        {
            var leftId = left.Prerelease[index];
            var rightId = right.Prerelease[index];
            var leftNumeric = leftId.All(char.IsAsciiDigit);
            var rightNumeric = rightId.All(char.IsAsciiDigit);
            // Numeric identifiers compare by length and then ordinally, which orders digit strings
            // of any length without parsing ("10" > "9"); a numeric identifier ranks below an
            // alphanumeric one, and two alphanumerics compare ordinally.
            comparison = leftNumeric && rightNumeric
                ? leftId.Length == rightId.Length ? string.Compare(leftId, rightId, StringComparison.Ordinal) : leftId.Length.CompareTo(rightId.Length)
                : leftNumeric != rightNumeric ? (leftNumeric ? -1 : 1) : string.Compare(leftId, rightId, StringComparison.Ordinal);
            if (comparison != 0) return comparison;
        }
        // With an equal common prefix the longer list ranks higher: 1.0.0-alpha < 1.0.0-alpha.1.
        return left.Prerelease.Length.CompareTo(right.Prerelease.Length);
    }

    private readonly record struct SemanticVersion(int Major, int Minor, int Patch, string[] Prerelease);

    private readonly record struct Constraint(Comparison Comparison, SemanticVersion Version)
    {
        public bool Matches(SemanticVersion candidate)
        {
            // The result is the candidate relative to the bound, so Less means candidate <
            // Version.
            var comparison = Compare(candidate, Version);
            return Comparison switch
            {
                Comparison.Equal => comparison == 0,
                Comparison.Greater => comparison > 0,
                Comparison.GreaterOrEqual => comparison >= 0,
                Comparison.Less => comparison < 0,
                Comparison.LessOrEqual => comparison <= 0,
                _ => false
            };
        }
    }

    private enum Comparison { Equal, Greater, GreaterOrEqual, Less, LessOrEqual }
}

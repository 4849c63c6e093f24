/*
 * Compares update version names by turning each into a Key: major, minor and patch, then a rank
 * taken from the prerelease suffix, a trailing sequence number, and a family name for
 * tie-breaking. TryParse strips a leading v, parses with SemVer, and if that fails retries once
 * after inserting a hyphen before a suffix written straight after the digits. Compare and its
 * wrappers handle names that fail to parse by sorting them below any name that parses.
 */
using LORVARA.Core.Utils;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 更新通道用的版本号工具。
/// <para>
/// 版本号可以带通道后缀，同一版本号下按后缀排位：
/// <c>hotfix=1 &gt; 正式版=0 &gt; 预览版=-1 &gt; 快照=-2 &gt; 每夜构建=-3</c>。
/// </para>
/// </summary>
public static class UpdateVersion
{
    /// <summary>正式版的排位。</summary>
    public const int RankStable = 0;

    /// <summary>预览版的排位。</summary>
    public const int RankPreview = -1;

    /// <summary>快照版的排位。</summary>
    public const int RankSnapshot = -2;

    /// <summary>每夜构建的排位。</summary>
    public const int RankLatest = -3;

    /// <summary>“hotfix”比对应正式版新。</summary>
    public const int RankHotfix = 1;

    /// <summary>
    /// 比较两个版本名。返回值语义同 <see cref="IComparer{T}"/>：负数 = a 更旧，0 = 等价，
    /// 正数 = a 更新。
    /// <para>
    /// 只有一侧能解析时，能解析的那侧算更新；双侧解析都失败才按序数比较字符串。
    /// </para>
    /// </summary>
    public static int Compare(string? a, string? b)
    {
        // Both sides are parsed before any decision, because the outcome depends on which of them
        // succeeded.
        var aOk = TryParse(a, out var ak);
        var bOk = TryParse(b, out var bk);

        if (!aOk && !bOk)
        {
            // Two names that both fail to parse are compared ordinally as plain strings, so any
            // ordering between them is only lexical.
            return string.Compare(a, b, StringComparison.Ordinal);
        }

        if (!aOk)
        {
            // A name that fails to parse is older than any name that parses. So IsUpToDate returns
            // true for a remote name that fails when the current one parses.
            return -1;
        }

        if (!bOk)
        {
            return 1;
        }

        return ak.CompareTo(bk);
    }

    /// <summary><paramref name="candidate"/> 是否比 <paramref name="current"/> 新。</summary>
    public static bool IsNewer(string? candidate, string? current) =>
        Compare(candidate, current) > 0;

    /// <summary><paramref name="candidate"/> 是否不比 <paramref name="reference"/> 旧。</summary>
    public static bool IsAtLeast(string? candidate, string? reference) =>
        Compare(candidate, reference) >= 0;

    /// <summary>
    /// <paramref name="remote"/> 是否不比 <paramref name="current"/> 新（可能等价）。
    /// </summary>
    public static bool IsUpToDate(string? remote, string? current) =>
        !IsNewer(remote, current);

    /// <summary>把版本名转成可比较的 <see cref="Key"/>。</summary>
    public static bool TryParse(string? name, out Key key)
    {
        key = default;
        if (string.IsNullOrWhiteSpace(name))
        {
            return false;
        }

        var text = name.Trim();
        // Only one leading v or V is removed: "vv1.0.0" keeps one v and then has to get through
        // the loose fallback.
        if (text.StartsWith('v') || text.StartsWith('V'))
        {
            text = text[1..];
        }

        if (!SemVer.TryParse(text, out var semver) || semver is null)
        {
            // 兼容数字后直接跟字母、没有连字符的写法。
            var fixedName = _NormalizeLooseSuffix(text);
            // The fallback is tried only after a strict parse failure, and a second failure
            // returns false with key left at default.
            if (fixedName is null || !SemVer.TryParse(fixedName, out semver) || semver is null)
            {
                return false;
            }
        }

        var suffix = semver.Prerelease;
        key = new Key(
            semver.Major,
            semver.Minor,
            semver.Patch,
            _RankOf(suffix),
            _SequenceOf(suffix),
            _FamilyOf(suffix));
        return true;
    }

    /// <summary>
    /// Rewrites "2.13.6R" as "2.13.6-R". The leading run of digits and dots must be followed by a
    /// letter and contain exactly two dots, so "1.2beta" and "1.2.3" give null.
    /// </summary>
    private static string? _NormalizeLooseSuffix(string text)
    {
        var digits = 0;
        while (digits < text.Length && (char.IsAsciiDigit(text[digits]) || text[digits] == '.'))
        {
            digits++;
        }

        // A run that is empty or covers the whole text means there is no loose suffix to split
        // off.
        if (digits == 0 || digits >= text.Length)
        {
            return null;
        }

        if (!char.IsAsciiLetter(text[digits]))
        {
            return null;
        }

        var core = text[..digits];
        // "1.2.3.x" fails here, because the trailing dot is counted into the core and makes three.
        if (core.AsSpan().Count('.') != 2)
        {
            return null;
        }

        return core + "-" + text[digits..];
    }
    /// <summary>按预发布后缀返回排位。</summary>
    private static int _RankOf(string suffix)
    {
        // An empty suffix means a stable release with sequence 0.
        if (suffix.Length == 0)
        {
            return RankStable;
        }

        // 命中顺序决定同级版本谁压谁：
        // `2.13.6-R-hotfix-1` 既是 R 又是 hotfix，要落到 hotfix 那一档。
        if (suffix.Equals("R", StringComparison.OrdinalIgnoreCase) ||
            suffix.Equals("release", StringComparison.OrdinalIgnoreCase))
        {
            return RankStable;
        }

        // Substring matching means "hotfix-nightly" also lands on hotfix, because hotfix is tested
        // before nightly and snapshot.
        if (suffix.Contains("hotfix", StringComparison.OrdinalIgnoreCase))
        {
            return RankHotfix;
        }

        if (suffix.Contains("nightly", StringComparison.OrdinalIgnoreCase))
        {
            return RankLatest;
        }

        if (suffix.Contains("snapshot", StringComparison.OrdinalIgnoreCase))
        {
            return RankSnapshot;
        }

        // Any other suffix, for example "rc.1" or "beta", counts as preview.
        return RankPreview;
    }

    /// <summary>提取后缀里最后一段的数字：无后缀返回 0，最后一段不是数字返回 1。</summary>
    private static int _SequenceOf(string suffix)
    {
        if (suffix.Length == 0)
        {
            return 0;
        }

        // Both '-' and '.' separate parts, so "beta.3" and "hotfix-3" both yield 3.
        var parts = suffix.Split(['-', '.'], StringSplitOptions.RemoveEmptyEntries);
        // NumberStyles.None rejects signs and whitespace, and overflow also fails TryParse, so
        // those cases get the value 1.
        if (parts.Length > 0 && int.TryParse(parts[^1], System.Globalization.NumberStyles.None,
                System.Globalization.CultureInfo.InvariantCulture, out var n))
        {
            return n;
        }

        // A suffix with no trailing number, such as "beta", gets 1.
        return 1;
    }

    /// <summary>取不含序号的“渠道名”（<c>A-hotfix-1</c> → <c>A-hotfix</c>），给同级比分用。</summary>
    private static string _FamilyOf(string suffix)
    {
        if (suffix.Length == 0)
        {
            return string.Empty;
        }

        var parts = suffix.Split(['-', '.'], StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length <= 1)
        {
            return suffix;
        }

        // Only a numeric last part is dropped, and the rest is joined with '-': "beta.3" becomes
        // "beta", while "beta.x" stays "beta.x".
        return int.TryParse(parts[^1], System.Globalization.NumberStyles.None,
            System.Globalization.CultureInfo.InvariantCulture, out _)
            ? string.Join('-', parts[..^1])
            : suffix;
    }

    /// <summary>
    /// 可比较的版本键。
    /// <para>
    /// 排序规则：主版本号 → 次版本号 → 补丁号
    /// → 渠道档位（hotfix=1 &gt; 正式版=0 &gt; 预览版=-1 &gt; 快照=-2 &gt; 每夜构建=-3）→ 渠道序号 → 渠道名。
    /// 「渠道名」只用来给同档内的异变体提供一个稳定的字典序，不承载业务含义。
    /// </para>
    /// </summary>
    public readonly record struct Key(
        int Major,
        int Minor,
        int Patch,
        int Rank,
        int Sequence,
        string Family)
        : IComparable<Key>
    {
        /// <summary>
        /// Fields are compared in declaration order, and the first difference decides the result.
        /// </summary>
        public int CompareTo(Key other)
        {
            var comparison = Major.CompareTo(other.Major);
            if (comparison != 0)
            {
                return comparison;
            }

            comparison = Minor.CompareTo(other.Minor);
            if (comparison != 0)
            {
                return comparison;
            }

            comparison = Patch.CompareTo(other.Patch);
            if (comparison != 0)
            {
                return comparison;
            }

            // Rank only matters when the numeric cores are equal, so 2.0.0-nightly is still newer
            // than 1.9.9-hotfix.
            comparison = Rank.CompareTo(other.Rank);
            if (comparison != 0)
            {
                return comparison;
            }

            comparison = Sequence.CompareTo(other.Sequence);
            if (comparison != 0)
            {
                return comparison;
            }

            // The final tie is passed to SemVer's own comparison, by building two 0.0.0 versions
            // that differ only in their family argument.
            return new SemVer(0, 0, 0, Family, null).CompareTo(new SemVer(0, 0, 0, other.Family, null));
        }
    }

    /// <summary>按 <see cref="UpdateVersion.Compare(string?, string?)"/> 比较版本名的比较器。</summary>
    private sealed class VersionNameComparer : IComparer<string>
    {
        /// <summary>
        /// Lets sorting APIs order version names with the same rules as Compare, including how
        /// names that fail to parse are handled.
        /// </summary>
        public int Compare(string? x, string? y)
        {
            return UpdateVersion.Compare(x, y);
        }
    }

    /// <summary>供用例里需要 <see cref="IComparer{T}"/> 的地方使用的单例。</summary>
    public static IComparer<string?> Comparer { get; } = new VersionNameComparer();
}

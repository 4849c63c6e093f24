namespace LORVARA.Core.App.Updates;

/// <summary>
/// 更新通道等级：数值越大代表越不稳定。
/// 用户设置了通道等级、且更新包通道等级更高时不提示更新。
/// </summary>
public static class UpdateChannelLevels
{
    /// <summary>
    /// Levels are compared numerically; larger means less stable. Renumbering them changes which
    /// updates are offered.
    /// </summary>
    public const int Stable = 0;
    public const int Preview = 1;
    public const int Snapshot = 2;
    public const int Latest = 3;

    public static int FromSuffix(string suffix)
    {
        // 未标注/空 -> 稳定；
        if (string.IsNullOrWhiteSpace(suffix)) return Stable;
        // Leading separators are stripped, for example "-.snapshot1" becomes "snapshot1".
        var s = suffix.Trim().TrimStart('-', '.').Trim();
        if (s.Length == 0) return Stable;

        // 补丁（hotfix）为当前提交集成的发布后微调：属于稳定体系，其 VersionSuffix 以
        // [基线修订] 为前缀携带类型（如 "-137-hotfix"），须排在 nightly/snapshot/pre 判定之前，
        // 否则基线（如 137）的数字会被错误归入 pre。
        if (s.Contains("hotfix", StringComparison.OrdinalIgnoreCase)) return Stable;
        // This is an exact match, so "release2" falls through to Preview.
        if (s.Equals("R", StringComparison.OrdinalIgnoreCase)
            || s.Equals("release", StringComparison.OrdinalIgnoreCase)) return Stable;
        if (s.Contains("nightly", StringComparison.OrdinalIgnoreCase)) return Latest;
        if (s.Contains("snapshot", StringComparison.OrdinalIgnoreCase)) return Snapshot;
        // Any other non-empty suffix is Preview, including a bare number like "137".
        return Preview;
    }

    /// <summary>
    /// 从发行版名称（如 <c>v5.6.14-119-hotfix</c>）推导其通道等级。补丁、空后缀与纯版本号
    /// 均视为稳定，避免预览/不稳定版本的等级数字随基线修订号被带出其所属稳定通道。
    /// </summary>
    public static int FromVersionName(string versionName)
    {
        if (string.IsNullOrWhiteSpace(versionName)) return Stable;
        var s = versionName.Trim();
        if (s.StartsWith('v') || s.StartsWith('V')) s = s.Substring(1);
        // Build metadata is cut first, so a dash inside it ("5.6.14+build-5") starts no suffix.
        var metadata = s.IndexOf('+');
        if (metadata >= 0) s = s.Substring(0, metadata);
        // Only the first dash splits the name. For example, "v5.6.14-119-hotfix+build.5" gives
        // suffix "119-hotfix", which is Stable.
        var dash = s.IndexOf('-');
        if (dash < 0) return Stable; // 无后缀 -> 正式版
        var suffix = s.Substring(dash + 1);
        // 去掉可能的构建元数据（如 "-119-hotfix+build.5"）后再判定类型。
        var plus = suffix.IndexOf('+');
        if (plus >= 0) suffix = suffix.Substring(0, plus);
        return FromSuffix(suffix);
    }

    /// <summary>
    /// Any unlisted level, including a negative one, gets the stable label.
    /// </summary>
    public static string Describe(int level) => level switch
    {
        Latest => "不稳定版（nightly）",
        Snapshot => "快照版（snapshot）",
        Preview => "预览版（pre）",
        _ => "正式版",
    };
}

namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 一个联网用途的说明记录。每个条目同时携带中英文说明。
/// </summary>
/// <param name="Hosts">该用途背后的上游主机名（精确匹配，<c>github.com</c> 不放行 <c>raw.githubusercontent.com</c>）。</param>
public sealed record NetworkPurposeInfo(
    NetworkPurpose Purpose,
    string Id,
    string TitleZh,
    string TitleEn,
    string DescriptionZh,
    string DescriptionEn,
    string FeatureZh,
    string FeatureEn,
    string[] Hosts
)
{
    /// <summary>默认即为启动器必需（授权被拒会导致某项功能不可用）。</summary>
    public bool RequiredForFeature => true;
}

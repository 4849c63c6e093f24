namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 出站网络请求的用途。
/// Unknown 是兜底，用于未标注用途的调用点。
/// </summary>
public enum NetworkPurpose
{
    /// <summary>
    /// Values are implicit from 0, so reordering changes their numbers.
    /// </summary>
    LauncherUpdate,
    MinecraftDownload,
    LoaderMetadata,
    ModRepository,
    DnsResolve,
    Unknown
}

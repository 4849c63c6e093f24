namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 出站请求被 <see cref="NetworkConsentService"/> 拒绝时抛出。
/// </summary>
public sealed class NetworkAccessDeniedException(string host, string purposeId)
    : Exception($"网络访问被拒绝：{host}（{purposeId}）")
{
    /// <summary>被拒绝的目标主机。</summary>
    public string Host { get; } = host;

    /// <summary>被拒绝的用途 id。</summary>
    public string PurposeId { get; } = purposeId;
}

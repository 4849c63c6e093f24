/*
 * Intercepts every HTTP request passing through this handler and checks consent for the target
 * host before forwarding it. Requests without a URI or to loopback hosts pass straight through. A
 * host missing from the catalog gets a per-host session prompt. A catalogued host passes if any of
 * its purposes is allowed; otherwise its purposes are asked in catalog order. A
 * NetworkAccessDeniedException is thrown when every answer is no.
 */
using System.Net.Http;

namespace LORVARA.Core.IO.Net.Consent;

/// <summary>
/// 出站请求的统一拦截入口。
/// <para>
/// 只看 <c>request.RequestUri.Host</c>，不区分 GET/POST——
/// 只要底层实际走了 <see cref="HttpMessageHandler"/>，就会经过这里。
/// </para>
/// </summary>
internal sealed class NetworkGuardHandler : DelegatingHandler
{
    protected override async Task<HttpResponseMessage> SendAsync(
        HttpRequestMessage request,
        CancellationToken cancellationToken
    )
    {
        var uri = request.RequestUri;
        if (uri is null)
            return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

        var host = uri.Host;

        // 本地回环（本地辅助服务等）不属于上游流量，直接放行。
        if (_IsLocal(host))
            return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

        // Matching is exact and case-insensitive, so a subdomain of a listed host counts as
        // unlisted.
        var purposes = NetworkPurposeCatalog.ByHost(host);

        // 目录外的全新主机：按请求决定，结果只留会话内，不回写配置。
        if (purposes.Count == 0)
        {
            if (!await NetworkConsentService.EnsureUnknownHostAsync(host, cancellationToken)
                .ConfigureAwait(false))
                throw new NetworkAccessDeniedException(host, "unknown");
            return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
        }

        // 同一域名（GitHub 等）可能同时挂着多个用途，只要其中一个已授权即可放行。
        if (purposes.Any(x => NetworkConsentService.IsAllowed(x.Purpose)))
            return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);

        // 否则依次问用户，任一通过即整体放行。
        foreach (var p in purposes)
        {
            // For github.com, the update purpose is asked before loader-meta, and loader-meta is
            // asked only if update is refused. Purposes already denied this session return their
            // cached false without a new prompt.
            if (await NetworkConsentService.EnsureAsync(p.Purpose, cancellationToken)
                .ConfigureAwait(false))
                return await base.SendAsync(request, cancellationToken).ConfigureAwait(false);
        }

        // The purpose ids are joined in catalog order, for example "update,loader-meta" for
        // github.com.
        throw new NetworkAccessDeniedException(
            host,
            string.Join(",", purposes.Select(x => x.Id))
        );
    }

    private static bool _IsLocal(string host) =>
        host is "localhost" or "127.0.0.1" or "::1" or "[::1]" or "0.0.0.0"
        || host.EndsWith(".localhost", StringComparison.OrdinalIgnoreCase);
}

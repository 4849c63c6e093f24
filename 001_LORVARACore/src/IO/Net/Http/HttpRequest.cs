/*
 * Sends outbound HTTP through one shared HttpClient. Its handler chain starts with
 * NetworkGuardHandler, which wraps a sockets handler with automatic decompression. Create and
 * WithHeader record a URL and a header list; SendAsync builds a fresh HttpRequestMessage for each
 * attempt and retries network failures and 5xx replies as told.
 */
using System.Net;
using System.Net.Http;
using LORVARA.Core.IO.Net.Consent;

namespace LORVARA.Core.IO.Net.Http;

/// <summary>
/// 启动器的出站 HTTP 请求。所有请求共用一个 <see cref="HttpClient"/>，其处理链里有
/// <see cref="NetworkGuardHandler"/>：未经用户同意的主机一律不放行。
/// </summary>
public sealed class HttpRequest
{
    private static readonly HttpClient _client = new(new NetworkGuardHandler
    {
        InnerHandler = new SocketsHttpHandler { AutomaticDecompression = DecompressionMethods.All }
    })
    {
        // With no client timeout, only the cancellation token bounds how long a request may take.
        Timeout = Timeout.InfiniteTimeSpan
    };

    private readonly string _url;
    private readonly List<KeyValuePair<string, string>> _headers = [];

    private HttpRequest(string url) => _url = url;

    public static HttpRequest Create(string url) => new(url);

    /// <summary>给请求加上一个请求头。</summary>
    public HttpRequest WithHeader(string name, string value)
    {
        _headers.Add(new(name, value));
        return this;
    }

    /// <summary>
    /// 发出请求：没有正文时是 GET，有正文时是 POST。失败时按 <paramref name="retries"/> 重试。
    /// </summary>
    /// <param name="retryOnNetworkError">连接失败或超时时是否重试。</param>
    /// <param name="retryOnServerError">服务器返回 5xx 时是否重试。</param>
    public async Task<HttpResponseMessage> SendAsync(HttpContent? content, bool retryOnNetworkError, bool retryOnServerError,
        HttpCompletionOption completion, int retries, CancellationToken token)
    {
        // retries counts extra attempts: with retries = 2, attempts 0 and 1 may retry and attempt
        // 2 returns or throws, so there are at most three sends. Attempts follow each other with
        // no delay.
        for (var attempt = 0; ; attempt++)
        {
            var request = new HttpRequestMessage(content == null ? HttpMethod.Get : HttpMethod.Post, _url) { Content = content };
            foreach (var (name, value) in _headers)
                request.Headers.TryAddWithoutValidation(name, value);
            HttpResponseMessage response;
            try
            {
                response = await _client.SendAsync(request, completion, token).ConfigureAwait(false);
            }
            catch (HttpRequestException) when (retryOnNetworkError && attempt < retries)
            {
                // Only HttpRequestException is retried; cancellation and timeout exceptions always
                // propagate.
                continue;
            }
            // A 5xx response is disposed before the retry. On the last attempt it is returned as
            // is, and a 4xx is never retried.
            if (retryOnServerError && attempt < retries && (int)response.StatusCode >= 500)
            {
                response.Dispose();
                continue;
            }
            // The caller owns and must dispose the returned response.
            return response;
        }
    }
}

public static class HttpResponseMessageExtensions
{
    public static Task<Stream> AsStreamAsync(this HttpResponseMessage response, CancellationToken token)
        => response.Content.ReadAsStreamAsync(token);
}

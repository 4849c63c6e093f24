/*
 * The status, headers, content type and body that HttpServer copies onto the listener response; an
 * empty or null Body sends no body.
 */
using System.Net;
using System.Text;

namespace LORVARA.Core.IO.Net.Http;

/// <summary><see cref="HttpServer"/> 路由的响应。</summary>
public sealed class HttpRouteResponse
{
    public HttpStatusCode StatusCode { get; set; } = HttpStatusCode.OK;

    public Dictionary<string, string>? Headers { get; set; }

    public string? ContentType { get; set; }

    public byte[]? Body { get; set; }

    public static HttpRouteResponse Text(string body, string contentType, Encoding encoding)
        => new() { ContentType = contentType, Body = encoding.GetBytes(body) };
}

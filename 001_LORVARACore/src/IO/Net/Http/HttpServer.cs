/*
 * Minimal HTTP server on HttpListener, with one listener per address on a shared port. Start
 * rebuilds the routes through Init, binds every address it can and runs an accept loop for each
 * listener. Each request is handled on its own task, looked up by method and exact path and then
 * by method and "*", and the handler's HttpRouteResponse is copied onto the listener response.
 * Stop closes the listeners, and the accept loops end through their caught exceptions.
 */
using System.Net;
using System.Net.Http;
using LORVARA.Core.Logging;

namespace LORVARA.Core.IO.Net.Http;

/// <summary>
/// 基于 <see cref="HttpListener"/> 的小型 HTTP 服务。子类在 <see cref="Init"/> 里注册路由，
/// 路径 <c>"*"</c> 匹配该方法的任意路径。
/// </summary>
public abstract class HttpServer
{
    private readonly IPAddress[] _addresses;
    /// <summary>
    /// Keys are the method text, such as GET, and the URL's AbsolutePath without the query.
    /// Matching is ordinal, so /Mcp does not match /mcp.
    /// </summary>
    private readonly Dictionary<(string Method, string Path), Func<HttpListenerRequest, Task<HttpRouteResponse>>> _routes = new();
    private readonly List<HttpListener> _listeners = [];

    protected HttpServer(IPAddress[] addresses, ushort port)
    {
        _addresses = addresses;
        Port = port;
    }

    public ushort Port { get; }

    public bool IsRunning => _listeners.Count > 0;

    protected abstract void Init();

    /// <summary>
    /// Registering the same method and path again replaces the earlier handler.
    /// </summary>
    protected void Register(HttpMethod method, string path, Func<HttpListenerRequest, Task<HttpRouteResponse>> handler)
        => _routes[(method.Method, path)] = handler;

    /// <summary>
    /// 在每个地址上开始监听。某个地址绑不上（例如系统不支持 [::1]）时跳过它，一个都绑不上才抛出异常。
    /// </summary>
    public void Start()
    {
        if (IsRunning)
            return;
        // Clearing first means a restart keeps only the routes that Init registers this time.
        _routes.Clear();
        Init();
        Exception? lastError = null;
        foreach (var address in _addresses)
        {
            var host = address.AddressFamily == global::System.Net.Sockets.AddressFamily.InterNetworkV6 ? $"[{address}]" : address.ToString();
            var listener = new HttpListener();
            listener.Prefixes.Add($"http://{host}:{Port}/");
            try
            {
                listener.Start();
            }
            catch (Exception ex) when (ex is HttpListenerException or global::System.Net.Sockets.SocketException or ArgumentException)
            {
                lastError = ex;
                LogWrapper.Warn("Http", $"无法在 {host}:{Port} 上监听：{ex.Message}");
                listener.Close();
                continue;
            }
            _listeners.Add(listener);
            // Not awaited; the loop runs until its listener is closed.
            _ = _AcceptLoopAsync(listener);
        }
        // Throws only when no address could be bound, and carries the last bind error.
        if (!IsRunning)
            throw new HttpListenerException(0, $"端口 {Port} 上没有可以监听的地址：{lastError?.Message}");
    }

    public void Stop()
    {
        foreach (var listener in _listeners)
            listener.Close();
        _listeners.Clear();
    }

    private async Task _AcceptLoopAsync(HttpListener listener)
    {
        while (listener.IsListening)
        {
            HttpListenerContext context;
            try
            {
                // Closing the listener makes this call throw, and the return below ends the loop.
                context = await listener.GetContextAsync().ConfigureAwait(false);
            }
            catch (Exception ex) when (ex is HttpListenerException or ObjectDisposedException or InvalidOperationException)
            {
                return;
            }
            // Not awaited, so a slow handler does not hold up later requests.
            _ = Task.Run(() => _HandleAsync(context));
        }
    }

    private async Task _HandleAsync(HttpListenerContext context)
    {
        var request = context.Request;
        var response = context.Response;
        try
        {
            HttpRouteResponse result;
            // An exact route wins over "*": GET /a with both (GET, /a) and (GET, *) registered
            // goes to the /a handler. With neither, the reply is 404 with no body.
            if (_routes.TryGetValue((request.HttpMethod, request.Url!.AbsolutePath), out var handler)
                || _routes.TryGetValue((request.HttpMethod, "*"), out handler))
                result = await handler(request).ConfigureAwait(false);
            else
                result = new HttpRouteResponse { StatusCode = HttpStatusCode.NotFound };

            // Status and headers are set before any body is written, because they cannot change
            // after output starts.
            response.StatusCode = (int)result.StatusCode;
            if (result.Headers != null)
                foreach (var (name, value) in result.Headers)
                    response.Headers[name] = value;
            if (result.ContentType != null)
                response.ContentType = result.ContentType;
            if (result.Body is { Length: > 0 } body)
            {
                // Setting the length up front sends the body with a fixed length instead of
                // chunked encoding.
                response.ContentLength64 = body.Length;
                await response.OutputStream.WriteAsync(body).ConfigureAwait(false);
            }
        }
        catch (Exception ex)
        {
            LogWrapper.Error(ex, "Http", $"处理 {request.HttpMethod} {request.Url?.AbsolutePath} 失败");
            // Setting the status throws once output has started, and that exception is ignored.
            try { response.StatusCode = (int)HttpStatusCode.InternalServerError; }
            catch (InvalidOperationException) { }
        }
        finally
        {
            // Close ends the response on every path; its exceptions are swallowed, for example
            // when the client has already gone.
            try { response.Close(); }
            catch (Exception) { }
        }
    }
}

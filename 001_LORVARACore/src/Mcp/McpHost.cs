/*
 * Runs a loopback-only HTTP endpoint that accepts JSON-RPC 2.0 messages on /mcp and answers tools,
 * resources and prompts requests from a shared catalog. A POST first passes the Origin check, then
 * the token check, then the size cap and JSON parsing. It then waits for one of four concurrency
 * slots and goes to DispatchAsync once for a single object, or once per object in a batch.
 * DispatchAsync records each id-bearing request in _inFlight so that a later
 * notifications/cancelled message can cancel it. Every response, error or not, is built by Json or
 * Empty, so each one carries the same CORS and no-store headers.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Text.Encodings.Web;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Threading;
using System.Threading.Tasks;
using LORVARA.Core.IO.Net.Http;
using LORVARA.Core.Logging;
using LORVARA.Core.Utils;

namespace LORVARA.Core.Mcp;

/// <summary>
/// MCP 服务本体：一个监听 127.0.0.1 的 HTTP 服务，接收 JSON-RPC 2.0 请求。
///
/// 用的是 Streamable HTTP 传输（MCP 2025-06 规范里的那种）最简形态：
///   - POST 一个 JSON 对象  → 回一个 JSON 对象
///   - POST 一个 JSON 数组  → 回一个 JSON 数组（批量请求）
///   - 上面二者都只回 application/json，不开 SSE 流。
/// AI 客户端的工具调用走 request-response，不需要服务器推送，SSE 只是多一层复杂度。
/// </summary>
public sealed class McpHost : HttpServer
{
    /// <summary>
    /// Sent as Access-Control-Allow-Origin on every response; browser requests from non-loopback
    /// pages are still refused earlier by IsLocalOrigin.
    /// </summary>
    private const string CorsOrigin = "*";
    /// <summary>
    /// Copies the shared serializer settings and writes compact output; used for HTTP bodies,
    /// structuredContent and tool argument round-trips.
    /// </summary>
    private static readonly JsonSerializerOptions CompactJson = new(JsonCompat.SerializerOptions)
    {
        WriteIndented = false,
        // MCP 工具返回的中文要能直接看到，不要转义成 \uXXXX。
        Encoder = JavaScriptEncoder.UnsafeRelaxedJsonEscaping
    };
    /// <summary>
    /// Derived from CompactJson, so it keeps the same relaxed escaping but indents; used only for
    /// the human-readable text block in ToolResult.
    /// </summary>
    private static readonly JsonSerializerOptions PrettyJson = new(CompactJson) { WriteIndented = true };

    private readonly McpServerCatalog _catalog;
    /// <summary>
    /// Called again on every request instead of being cached, so changes to auth or permissions
    /// apply to the very next call without restarting the host.
    /// </summary>
    private readonly Func<McpOptions> _optionsProvider;

    /// <summary>
    /// Checked twice: once against the declared Content-Length and once while reading, because a
    /// chunked body has no declared length.
    /// </summary>
    private const int MaxBodyBytes = 4 * 1024 * 1024;

    /// <summary>
    /// 每条请求允许执行的最长时间。
    /// </summary>
    private static readonly TimeSpan RequestTimeout = TimeSpan.FromMinutes(3);

    /// <summary>
    /// 同时处理的请求数上限，防止把后台线程池和内存吃满。
    /// MCP 服务一次只服务本机的一个 AI 客户端，4 个并发绰绰有余。
    /// </summary>
    private const int MaxConcurrentRequests = 4;
    /// <summary>
    /// Taken in HandlePostAsync only after parsing succeeds and released in its finally, so a body
    /// that is rejected early never holds a slot.
    /// </summary>
    private readonly SemaphoreSlim _concurrency = new(MaxConcurrentRequests, MaxConcurrentRequests);
    /// <summary>
    /// Incremented only for POSTs that pass the Origin and token checks, including ones later
    /// rejected for size or bad JSON; read through RequestCount for the health report.
    /// </summary>
    private int _requestCount;

    /// <summary>进行中的请求，以 JSON-RPC id 为键，用来响应 notifications/cancelled。</summary>
    private readonly ConcurrentDictionary<string, CancellationTokenSource> _inFlight = new(StringComparer.Ordinal);

    public int RequestCount => Volatile.Read(ref _requestCount);

    /// <summary>
    /// Binds both the IPv4 and IPv6 loopback addresses on the same port, so the service is
    /// reachable only from this machine.
    /// </summary>
    public McpHost(ushort port, McpServerCatalog catalog, Func<McpOptions> optionsProvider)
        : base(new[] { IPAddress.Loopback, IPAddress.IPv6Loopback }, port)
    {
        _catalog = catalog;
        _optionsProvider = optionsProvider;
    }

    protected override void Init()
    {
        // GET /mcp, /health and / all run the same two handlers below; only POST /mcp reaches
        // JSON-RPC dispatch.
        Register(HttpMethod.Post, "/mcp", HandlePostAsync);
        Register(HttpMethod.Get, "/mcp", HandleGetAsync);
        Register(HttpMethod.Get, "/health", HandleHealthAsync);
        // The OPTIONS route replies 204 with the CORS headers and skips the Origin and token
        // checks, so a browser preflight can succeed before the real request is checked.
        Register(HttpMethod.Options, "*", _ => Task.FromResult(Empty(HttpStatusCode.NoContent)));
        // 根路径给浏览器看的提示。
        Register(HttpMethod.Get, "/", HandleHealthAsync);
    }

    /// <summary>
    /// Unlike the /mcp handlers, this route checks neither Origin nor token; it reports counts,
    /// whether auth is on, and the request counter.
    /// </summary>
    private Task<HttpRouteResponse> HandleHealthAsync(HttpListenerRequest request)
    {
        var options = _optionsProvider();
        return Task.FromResult(Json(new Dictionary<string, object>
        {
            ["ok"] = true,
            ["server"] = "lorvara-plus",
            ["version"] = McpDefaults.ServerVersion,
            ["tools"] = _catalog.Tools.Count,
            ["resources"] = _catalog.Resources.Count,
            ["prompts"] = _catalog.Prompts.Count,
            ["authRequired"] = options.AuthRequired,
            ["requestCount"] = RequestCount,
            ["endpoint"] = $"http://127.0.0.1:{Port}/mcp"
        }));
    }

    /// <summary>服务端从不主动推送，按规范回 405 比回空白页更明确。</summary>
    private Task<HttpRouteResponse> HandleGetAsync(HttpListenerRequest request)
    {
        // Same order as the POST path: a foreign browser origin gets 403 before token checking, so
        // such a page never learns whether its token was right.
        if (!IsLocalOrigin(request)) return Task.FromResult(Forbidden());
        if (!Authorize(request)) return Task.FromResult(Unauthorized());
        return Task.FromResult(Json(new Dictionary<string, object>
        {
            ["ok"] = false,
            ["error"] = "本服务不提供 SSE 通知流，请用 POST 发送 JSON-RPC 请求。",
            ["endpoint"] = $"http://127.0.0.1:{Port}/mcp"
        }, HttpStatusCode.MethodNotAllowed));
    }

    private async Task<HttpRouteResponse> HandlePostAsync(HttpListenerRequest request)
    {
        if (!IsLocalOrigin(request)) return Forbidden();
        if (!Authorize(request)) return Unauthorized();
        Interlocked.Increment(ref _requestCount);

        // A declared length of -1 (chunked or unknown) passes this check; such bodies are limited
        // by the read loop below instead.
        if (request.ContentLength64 > MaxBodyBytes)
        {
            return Json(new Dictionary<string, object>
            {
                ["ok"] = false,
                ["error"] = $"请求体过大（{request.ContentLength64} 字节），上限 {MaxBodyBytes} 字节。"
            }, HttpStatusCode.RequestEntityTooLarge);
        }

        string body;
        using (var reader = new StreamReader(request.InputStream, Encoding.UTF8))
        {
            // The buffer holds MaxBodyBytes characters, so the read loop stops once that many
            // decoded characters arrive, however many bytes they took.
            var buffer = new char[MaxBodyBytes];
            int read = 0;
            int n;
            // ReadAsync may return fewer characters than asked for, so the loop keeps reading
            // until the buffer is full or the stream returns 0.
            while (read < buffer.Length && (n = await reader.ReadAsync(buffer, read, buffer.Length - read)) > 0)
                read += n;
            // A full buffer alone is not an error; the body is refused only if more data remains
            // after it. A body of exactly the cap is accepted.
            if (read >= buffer.Length && !reader.EndOfStream)
            {
                return Json(new Dictionary<string, object>
                {
                    ["ok"] = false,
                    ["error"] = $"请求体超过 {MaxBodyBytes} 字节上限，已拒绝。"
                }, HttpStatusCode.RequestEntityTooLarge);
            }
            body = new string(buffer, 0, read);
        }

        // An empty or whitespace-only body gets an Invalid Request error (-32600) with a null id,
        // because there is no request to take an id from.
        if (string.IsNullOrWhiteSpace(body))
            return JsonRpcError(null, -32600, "请求体为空。");

        JsonNode? parsed;
        try
        {
            // A parse failure returns -32700 with a null id, since the id cannot be read from
            // malformed JSON.
            parsed = JsonNode.Parse(body, JsonCompat.NodeOptions, JsonCompat.DocumentOptions);
        }
        catch (JsonException ex)
        {
            return JsonRpcError(null, -32700, $"JSON 解析失败：{ex.Message}");
        }

        // 信号量在分发之前占住（等 30 秒仍满就回 503）：后面的批量分发可能很耗时，
        // 必须算进并发配额里；否则一批大批量请求就绕开了并发上限。
        if (!await _concurrency.WaitAsync(TimeSpan.FromSeconds(30)))
        {
            return Json(new Dictionary<string, object>
            {
                ["ok"] = false,
                ["error"] = "服务正忙：同时处理的请求已达上限，请稍后重试。"
            }, HttpStatusCode.ServiceUnavailable);
        }

        try
        {
            // The three-minute timeout starts only after the slot is acquired, so up to 30 seconds
            // of waiting is not counted against it. It covers every item of a batch together.
            using var timeout = new CancellationTokenSource(RequestTimeout);
            var cancellationToken = timeout.Token;

            // ---------- 批量请求 ----------
            if (parsed is JsonArray batch)
            {
                var responses = new JsonArray();
                foreach (var item in batch)
                {
                    // Batch items that are not objects, such as numbers or strings, are skipped
                    // without producing any response entry.
                    if (item is not JsonObject single) continue;
                    // Items are dispatched one after another, not in parallel, so a slow tool
                    // delays the rest of its batch and they all share one timeout.
                    var one = await DispatchAsync(single, cancellationToken);
                    if (one != null) responses.Add(one);
                }
                // 全是通知时按规范回 202，否则回数组。
                if (responses.Count == 0) return Empty(HttpStatusCode.Accepted);
                return Json(responses);
            }

            // ---------- 单个请求 ----------
            if (parsed is not JsonObject singleRequest)
                return JsonRpcError(null, -32600, "请求必须是 JSON 对象。");

            // A top-level value that is neither an array nor an object was already answered with
            // -32600 just above.
            var response = await DispatchAsync(singleRequest, cancellationToken);
            // 通知没有返回值，按规范 202 Accepted。
            if (response == null) return Empty(HttpStatusCode.Accepted);

            return Json(response);
        }
        finally
        {
            _concurrency.Release();
        }
    }

    // ------------------------------------------------------------------
    //  JSON-RPC 分发
    // ------------------------------------------------------------------

    private async Task<JsonNode?> DispatchAsync(JsonObject request, CancellationToken cancellationToken)
    {
        // A method value that is not a JSON string makes GetValue throw here, outside the try
        // below, so the error is not turned into a JSON-RPC error at this point.
        var method = request["method"]?.GetValue<string?>();
        // The id is cloned because a JsonNode can have only one parent, and it will be placed into
        // a new response object.
        var id = request["id"]?.DeepClone();
        // Only a missing id key makes a notification; "id": null is still a request and gets a
        // response with a null id.
        var isNotification = !request.ContainsKey("id");

        if (string.IsNullOrWhiteSpace(method))
        {
            return isNotification ? null : JsonRpcErrorNode(id, -32600, "缺少 method 字段。");
        }

        // 给请求单独建一个可取消的令牌：客户端发 notifications/cancelled 时按 id 取消。
        var idKey = id?.ToString();
        // Linked to the batch or request timeout, so a handler stops on either the timeout or a
        // client cancel for this id.
        using var requestCts = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken);
        try
        {
            // The key is the id's ToString form. For example id 5 and id "5" both become "5",
            // which is how CancelRequest matches its requestId.
            if (idKey != null) _inFlight[idKey] = requestCts;
            try
            {
                // Handlers that return null mean "no result". The fallback arm also returns null,
                // and this is turned into -32601 below for non-notifications.
                var result = method switch
                {
                    "initialize" => HandleInitialize(request),
                    "notifications/initialized" => null,
                    "notifications/cancelled" => CancelRequest(request),
                    "ping" => new JsonObject(),
                    "tools/list" => HandleToolsList(),
                    "tools/call" => await HandleToolsCallAsync(request, requestCts.Token),
                    "resources/list" => HandleResourcesList(),
                    "resources/read" => await HandleResourcesReadAsync(request, requestCts.Token),
                    "prompts/list" => HandlePromptsList(),
                    "prompts/get" => HandlePromptsGet(request),
                    "logging/setLevel" => new JsonObject(),
                    // 没实现的方法按 JSON-RPC 规范回「方法不存在」，别静默吞掉。
                    _ => null
                };

                // Both notification methods yield null on purpose and always return nothing, even
                // if a client sent them with an id.
                if (method == "notifications/initialized" || method == "notifications/cancelled") return null;
                if (result == null)
                {
                    return isNotification
                        ? null
                        : JsonRpcErrorNode(id, -32601, $"不支持的方法：{method}");
                }

                // Any other method that arrives without an id still runs its handler, but its
                // result is thrown away.
                if (isNotification) return null;

                return new JsonObject
                {
                    ["jsonrpc"] = "2.0",
                    ["id"] = id,
                    ["result"] = result
                };
            }
            catch (McpRpcException ex)
            {
                // Carries the handler's chosen code, for example -32602 for an unknown tool,
                // resource or prompt.
                return isNotification ? null : JsonRpcErrorNode(id, ex.Code, ex.Message);
            }
            catch (OperationCanceledException)
            {
                // Raised by a client cancel as well as by the three-minute timeout; both get the
                // same -32800 reply.
                return isNotification ? null : JsonRpcErrorNode(id, -32800, "请求已取消或超时。");
            }
            catch (Exception ex)
            {
                // The exception text is only logged; the client receives a generic -32603 message.
                LogWrapper.Error(ex, "Mcp", $"处理 {method} 失败");
                return isNotification ? null : JsonRpcErrorNode(id, -32603, "服务端内部错误，详情见启动器日志。");
            }
        }
        finally
        {
            // Removing the entry here, after the switch, stops later cancel messages from finding
            // this request's token source once it is disposed.
            if (idKey != null) _inFlight.TryRemove(idKey, out _);
        }
    }

    /// <summary>
    /// 响应客户端发来的取消通知：按 requestId 取消对应请求的令牌，让后续工具调用尽早收手。
    /// 工具执行已经开始的并不保证立刻停下（取消是协作式的）。
    /// </summary>
    private JsonNode? CancelRequest(JsonObject request)
    {
        // A missing requestId is ignored quietly, since a notification cannot receive an error.
        var requestId = request["params"]?["requestId"];
        if (requestId == null) return null;
        var key = requestId.ToString();
        // An id that is not found, whether it already finished or never existed, is ignored with
        // no error.
        if (_inFlight.TryGetValue(key, out var cts))
        {
            try
            {
                // Cancel only signals the token; whether work stops depends on the handler
                // checking it.
                cts.Cancel();
                LogWrapper.Info("Mcp", $"客户端取消了请求 {key}");
            }
            catch (ObjectDisposedException) { /* 请求刚结束 */ }
        }
        return null;
    }

    // ------------------------------------------------------------------
    //  各方法
    // ------------------------------------------------------------------

    private JsonNode HandleInitialize(JsonObject request)
    {
        // 如果客户端请求的协议版本不在已知列表里，按规范回退到服务端的最高版本，由客户端自己判断兼容性。
        var requested = request["params"]?["protocolVersion"]?.GetValue<string?>();
        // 根据客户端请求的版本协商：只要在已知列表里就回同一个，否则回退到最高版本。
        var negotiated = requested is "2025-06-18" or "2025-03-26" or "2024-11-05"
            ? requested
            : "2025-06-18";

        // For example a client asking for "2024-11-05" gets that version back, while "2099-01-01"
        // or a missing version gets "2025-06-18". Capabilities declare no list-change or
        // subscription support.
        return new JsonObject
        {
            ["protocolVersion"] = negotiated,
            ["capabilities"] = new JsonObject
            {
                ["tools"] = new JsonObject { ["listChanged"] = false },
                ["resources"] = new JsonObject { ["subscribe"] = false, ["listChanged"] = false },
                ["prompts"] = new JsonObject { ["listChanged"] = false }
            },
            ["serverInfo"] = new JsonObject
            {
                ["name"] = "lorvara-plus",
                ["title"] = "LORVARA_Max",
                ["version"] = McpDefaults.ServerVersion
            },
            ["instructions"] = McpInstructions.Text
        };
    }

    private JsonNode HandleToolsList()
    {
        var tools = new JsonArray();
        // Each catalog entry is turned into a node with the compact options, so tool schemas use
        // the same escaping as the rest of the output.
        foreach (var tool in _catalog.Tools.ListProtocolJson())
            tools.Add(JsonSerializer.SerializeToNode(tool, CompactJson));
        return new JsonObject { ["tools"] = tools };
    }

    private async Task<JsonNode> HandleToolsCallAsync(JsonObject request, CancellationToken cancellationToken)
    {
        // A missing tool name gives a tool result with isError true, not a JSON-RPC error; an
        // unknown name gives -32602 below.
        var p = request["params"] as JsonObject;
        var name = p?["name"]?.GetValue<string?>();
        if (string.IsNullOrWhiteSpace(name))
            return ToolResult(new Dictionary<string, object> { ["ok"] = false, ["error"] = "缺少工具名。" }, isError: true);

        var tool = _catalog.Tools.Find(name);
        if (tool == null)
        {
            // 未知工具按参数错误处理，错误信息里附上可用工具的数量。
            throw new McpRpcException(-32602,
                $"未知工具：{name}。可用工具见 tools/list，共 {_catalog.Tools.Count} 个。");
        }

        var options = _optionsProvider();
        // Permission is checked on every call against the current options, before arguments are
        // parsed, so a switch turned off in settings blocks the tool at once.
        var capability = CheckCapability(tool, options);
        if (capability != null)
            return ToolResult(new Dictionary<string, object> { ["ok"] = false, ["error"] = capability }, isError: true);

        var arguments = p?["arguments"];
        // Missing arguments become "{}", so handlers always receive an object root rather than
        // null.
        var argsJson = arguments?.ToJsonString(CompactJson) ?? "{}";
        using var doc = JsonDocument.Parse(argsJson);
        // Clone lets the element outlive the JsonDocument, which is disposed when this method
        // returns.
        var mcpArgs = new McpArguments(doc.RootElement.Clone());

        // 审计：只有写操作会被记录；参数摘要在工具执行之前生成。
        var auditable = (tool.Required & (McpCapability.Write | McpCapability.GameControl | McpCapability.LauncherConfig)) != 0;
        // The summary is taken before the handler runs, so it shows the arguments as they were
        // when the call was made.
        var auditSummary = auditable ? McpAudit.Summarize(arguments as JsonObject) : null;

        object? payload;
        try
        {
            payload = await tool.Handler(mcpArgs, cancellationToken);
        }
        catch (OperationCanceledException)
        {
            // 取消（客户端发了 notifications/cancelled）不是「操作被拒绝」，单独记一笔。
            if (auditable) McpAudit.Record(name, auditSummary, false, "请求被取消");
            // Rethrown so DispatchAsync answers with -32800 instead of wrapping the cancel as a
            // tool error.
            throw;
        }
        catch (Exception ex)
        {
            LogWrapper.Error(ex, "Mcp", $"工具 {name} 执行失败");
            if (auditable) McpAudit.Record(name, auditSummary, false, ex.Message);
            return ToolResult(new Dictionary<string, object> { ["ok"] = false, ["error"] = ex.Message, ["tool"] = name }, isError: true);
        }

        // 写操作的成败以工具自己返回的 ok 字段为准（它带着具体的 error 文案，比 isError 更信得过）。
        if (auditable)
        {
            // Only a Dictionary payload whose "ok" value is boolean false counts as failure. For
            // example { ok = false } is a failure, while null, other object types, or a missing
            // "ok" all count as success.
            var succeeded = payload is not Dictionary<string, object> d || !d.TryGetValue("ok", out var okFlag) || okFlag is not false;
            McpAudit.Record(name, auditSummary, succeeded, succeeded ? null : "工具返回 ok=false");
        }

        // A handler that returns null is reported to the client as { "ok": true }.
        payload ??= new Dictionary<string, object> { ["ok"] = true };
        return ToolResult(payload, isError: false);
    }

    /// <summary>
    /// Lists only descriptive fields; content is loaded later by resources/read.
    /// </summary>
    private JsonNode HandleResourcesList()
    {
        var resources = new JsonArray();
        foreach (var resource in _catalog.Resources)
        {
            resources.Add(new JsonObject
            {
                ["uri"] = resource.Uri,
                ["name"] = resource.Name,
                ["description"] = resource.Description,
                ["mimeType"] = resource.MimeType
            });
        }
        return new JsonObject { ["resources"] = resources };
    }

    private async Task<JsonNode> HandleResourcesReadAsync(JsonObject request, CancellationToken cancellationToken)
    {
        var uri = request["params"]?["uri"]?.GetValue<string?>();
        // A missing uri and an unknown uri both give the same -32602 error.
        var resource = uri == null ? null : _catalog.FindResource(uri);
        if (resource == null)
            throw new McpRpcException(-32602, $"未找到资源：{uri}。可用资源见 resources/list。");

        // The resource reader gets the linked token, so cancel and timeout reach it just as they
        // reach tools.
        var text = await resource.Reader(cancellationToken);
        return new JsonObject
        {
            ["contents"] = new JsonArray
            {
                new JsonObject
                {
                    ["uri"] = resource.Uri,
                    ["mimeType"] = resource.MimeType,
                    ["text"] = text
                }
            }
        };
    }

    private JsonNode HandlePromptsList()
    {
        var prompts = new JsonArray();
        foreach (var prompt in _catalog.Prompts)
            prompts.Add(JsonSerializer.SerializeToNode(prompt.ToProtocolJson(), CompactJson));
        return new JsonObject { ["prompts"] = prompts };
    }

    /// <summary>
    /// Renders the prompt as a single user message; argument names are matched ignoring case, so
    /// "Version" and "version" are the same key.
    /// </summary>
    private JsonNode HandlePromptsGet(JsonObject request)
    {
        var p = request["params"] as JsonObject;
        var name = p?["name"]?.GetValue<string?>();
        var prompt = name == null ? null : _catalog.FindPrompt(name);
        if (prompt == null)
            throw new McpRpcException(-32602, $"未找到提示词：{name}。可用提示词见 prompts/list。");

        // 参数一律按字符串读取（客户端收到的本来就是字符串）。
        var args = new Dictionary<string, string?>(StringComparer.OrdinalIgnoreCase);
        // Each argument value is read as a string. A number or boolean value makes GetValue throw,
        // which DispatchAsync reports as -32603.
        if (p?["arguments"] is JsonObject argsObj)
        {
            foreach (var kv in argsObj)
                args[kv.Key] = kv.Value?.GetValue<string?>();
        }

        // The arguments dictionary is passed to Render as built, including entries whose value is
        // null.
        return new JsonObject
        {
            ["description"] = prompt.Description,
            ["messages"] = new JsonArray
            {
                new JsonObject
                {
                    ["role"] = "user",
                    ["content"] = new JsonObject { ["type"] = "text", ["text"] = prompt.Render(args) }
                }
            }
        };
    }

    // ------------------------------------------------------------------
    //  权限与鉴权
    // ------------------------------------------------------------------

    private static string? CheckCapability(McpToolDefinition tool, McpOptions options)
    {
        // The flags are checked in the order write, game control, launcher config, and only the
        // first missing permission is reported. The message tells the user which setting to turn
        // on.
        if (tool.Required.HasFlag(McpCapability.Write) && !options.AllowWrite)
            return $"「{tool.Title ?? tool.Name}」需要写入游戏目录的权限，但该权限已在设置中关闭。请让用户在「设置 → 启动器 → MCP 服务」中打开「允许修改游戏文件」。";
        if (tool.Required.HasFlag(McpCapability.GameControl) && !options.AllowGameControl)
            return $"「{tool.Title ?? tool.Name}」需要控制游戏进程的权限，但该权限已在设置中关闭。请让用户在「设置 → 启动器 → MCP 服务」中打开「允许启动/停止游戏」。";
        if (tool.Required.HasFlag(McpCapability.LauncherConfig) && !options.AllowLauncherConfig)
            return $"「{tool.Title ?? tool.Name}」需要修改启动器配置的权限，但该权限已在设置中关闭。请让用户在「设置 → 启动器 → MCP 服务」中打开「允许修改启动器设置」。";
        return null;
    }

    /// <summary>
    /// 校验访问口令。口令只从请求头读取，不支持 ?token= 查询参数：
    /// URL 会进 HTTP 服务器访问日志、代理日志、浏览器历史，是实打实的口令泄露路径。
    /// </summary>
    private bool Authorize(HttpListenerRequest request)
    {
        // When auth is off every caller passes. When it is on, a missing or blank token fails
        // before any comparison.
        var options = _optionsProvider();
        if (!options.AuthRequired) return true;

        var provided = ExtractToken(request);
        if (string.IsNullOrEmpty(provided)) return false;
        return TokenEquals(provided, options.Token);
    }

    /// <summary>
    /// 浏览器发出的跨站请求都带 Origin 头：只放行本机回环地址上的页面，其他网站一律拒绝，
    /// 否则没设口令时任何网页都能调用写文件、控制游戏的工具。curl 和 AI 客户端不带 Origin，照常放行。
    /// </summary>
    private static bool IsLocalOrigin(HttpListenerRequest request)
    {
        var origin = request.Headers["Origin"];
        return string.IsNullOrEmpty(origin) || (Uri.TryCreate(origin, UriKind.Absolute, out var uri) && uri.IsLoopback);
    }

    private static string? ExtractToken(HttpListenerRequest request)
    {
        // Authorization takes priority; X-Mcp-Token is read only when Authorization is absent or
        // blank.
        var auth = request.Headers["Authorization"];
        if (!string.IsNullOrWhiteSpace(auth))
        {
            const string bearer = "Bearer ";
            // "Bearer abc" and "bearer abc" both give "abc", while a bare "abc" with no scheme is
            // accepted as the token itself.
            if (auth.StartsWith(bearer, StringComparison.OrdinalIgnoreCase))
                return auth[bearer.Length..].Trim();
            return auth.Trim();
        }
        var custom = request.Headers["X-Mcp-Token"];
        return string.IsNullOrWhiteSpace(custom) ? null : custom.Trim();
    }

    // SHA256 + FixedTimeEquals：比较时间与内容无关，也不暴露口令长度；哈希成本约 0.5 微秒，对服务吞吐无实质影响。
    private static bool TokenEquals(string provided, string expected)
    {
        // Both strings are hashed to 32 bytes first, so FixedTimeEquals always compares
        // equal-length inputs whatever the token lengths are.
        Span<byte> providedHash = stackalloc byte[SHA256.HashSizeInBytes];
        Span<byte> expectedHash = stackalloc byte[SHA256.HashSizeInBytes];
        SHA256.HashData(Encoding.UTF8.GetBytes(provided), providedHash);
        SHA256.HashData(Encoding.UTF8.GetBytes(expected), expectedHash);
        return CryptographicOperations.FixedTimeEquals(providedHash, expectedHash);
    }

    // ------------------------------------------------------------------
    //  响应构造
    // ------------------------------------------------------------------

    private static HttpRouteResponse Empty(HttpStatusCode status)
    {
        // Used for 204 preflight replies and 202 notification-only replies; it has no body but
        // still carries the CORS headers.
        return new HttpRouteResponse
        {
            StatusCode = status,
            Headers = CorsHeaders()
        };
    }

    private static HttpRouteResponse Unauthorized()
    {
        return Json(new Dictionary<string, object>
        {
            ["ok"] = false,
            ["error"] = "访问口令不正确。请在请求头带上 Authorization: Bearer <口令>，或 X-Mcp-Token。出于安全考虑，不支持用 ?token= 查询参数传递口令。"
        }, HttpStatusCode.Unauthorized);
    }

    private static HttpRouteResponse Forbidden()
    {
        return Json(new Dictionary<string, object>
        {
            ["ok"] = false,
            ["error"] = "拒绝了来自其他网站的浏览器请求：MCP 服务只接受本机程序和本机页面的访问。"
        }, HttpStatusCode.Forbidden);
    }

    /// <summary>
    /// These errors always go out with HTTP 200; the failure is shown only inside the JSON-RPC
    /// error object.
    /// </summary>
    private static HttpRouteResponse JsonRpcError(JsonNode? id, int code, string message)
        => Json(JsonRpcErrorNode(id, code, message));

    /// <summary>
    /// The id is cloned again, so the same id node can be used in several replies without a parent
    /// conflict.
    /// </summary>
    private static JsonObject JsonRpcErrorNode(JsonNode? id, int code, string message)
    {
        return new JsonObject
        {
            ["jsonrpc"] = "2.0",
            ["id"] = id?.DeepClone(),
            ["error"] = new JsonObject { ["code"] = code, ["message"] = message }
        };
    }

    /// <summary>
    /// 工具结果。MCP 的约定是把结构化数据同时放进 content（文本）和 structuredContent（对象）：
    /// 老客户端只认 content，新客户端优先读 structuredContent，所以两个都带。
    /// </summary>
    private static JsonNode ToolResult(object payload, bool isError)
    {
        // The indented text goes into content for clients that only read text; the same payload is
        // serialized a second time below in compact form.
        var text = JsonSerializer.Serialize(payload, PrettyJson);
        var result = new JsonObject
        {
            ["content"] = new JsonArray
            {
                new JsonObject
                {
                    ["type"] = "text",
                    ["text"] = text
                }
            },
            ["isError"] = isError
        };
        // structuredContent is added only when the payload serializes to a JSON object; a list or
        // string payload gets the text block alone.
        if (JsonSerializer.SerializeToNode(payload, CompactJson) is JsonObject structured)
            result["structuredContent"] = structured;
        return result;
    }

    private static HttpRouteResponse Json(object? payload, HttpStatusCode status = HttpStatusCode.OK)
    {
        // JsonNode values are written directly; any other object, such as a Dictionary, goes
        // through the serializer with the same compact options.
        var body = payload is JsonNode node ? node.ToJsonString(CompactJson) : JsonSerializer.Serialize(payload, CompactJson);
        var response = HttpRouteResponse.Text(body, "application/json; charset=utf-8", Encoding.UTF8);
        response.StatusCode = status;
        response.Headers = CorsHeaders();
        return response;
    }

    /// <summary>
    /// A new dictionary is built on every call, so no two responses share, or can change, the same
    /// header collection.
    /// </summary>
    private static Dictionary<string, string> CorsHeaders()
    {
        return new Dictionary<string, string>
        {
            ["Access-Control-Allow-Origin"] = CorsOrigin,
            ["Access-Control-Allow-Headers"] = "Content-Type, Authorization, X-Mcp-Token, Mcp-Session-Id",
            ["Access-Control-Allow-Methods"] = "POST, GET, OPTIONS",
            ["Cache-Control"] = "no-store"
        };
    }

    /// <summary>
    /// 带 JSON-RPC 错误码的异常。要指定错误码（而不是一律用 InternalError）时抛这个，
    /// DispatchAsync 里的 `catch (McpRpcException)` 会按 Code 组装错误响应。
    /// </summary>
    private sealed class McpRpcException : Exception
    {
        /// <summary>
        /// Thrown by handlers to pick a specific JSON-RPC error code; the message is sent to the
        /// client as written.
        /// </summary>
        public McpRpcException(int code, string message) : base(message) => Code = code;
        public int Code { get; }
    }
}

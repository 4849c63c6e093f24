/*
 * Owns the one MCP host of the process and the catalog built once from every tool group. Start and
 * Stop share a lock, so they never run at the same time. Start reads the settings, refuses when
 * MCP is disabled, and reports a failure through LastError and a false result instead of throwing.
 * BuildClientConfig produces a client configuration that holds a placeholder where the token would
 * go.
 */
using LORVARA.Core.Logging;
using LORVARA.Core.Mcp.Tools;

namespace LORVARA.Core.Mcp;

/// <summary>MCP 服务的所有者：持有工具目录，按设置启动和停止 <see cref="McpHost"/>。</summary>
public static class McpServerService
{
    private static readonly object _lock = new();
    private static McpHost? _host;

    /// <summary>全部工具，进程内只建一次。</summary>
    public static McpServerCatalog Catalog { get; } = BuildCatalog();

    /// <summary>
    /// The host's own IsRunning is consulted, so a host that exists but is not running counts as
    /// stopped and lets Start create a new one.
    /// </summary>
    public static bool IsRunning => _host?.IsRunning == true;

    public static DateTime? StartedAt { get; private set; }

    /// <summary>最近一次启动失败的原因；启动成功后清空。</summary>
    public static string? LastError { get; private set; }

    /// <summary>读取当前的 MCP 设置。</summary>
    public static McpOptions Snapshot() => new()
    {
        Enabled = App.Config.Mcp.Enabled,
        Port = App.Config.Mcp.Port,
        Token = App.Config.Mcp.Token ?? "",
        AllowWrite = App.Config.Mcp.AllowWrite,
        AllowGameControl = App.Config.Mcp.AllowGameControl,
        AllowLauncherConfig = App.Config.Mcp.AllowLauncherConfig
    };

    /// <summary>按设置的端口启动服务。设置里没启用或端口绑不上时返回 false，原因见 <see cref="LastError"/>。</summary>
    public static bool Start()
    {
        lock (_lock)
        {
            // Calling Start while already running returns true without touching LastError or
            // StartedAt.
            if (IsRunning) return true;
            var options = Snapshot();
            if (!options.Enabled)
            {
                LastError = "MCP 服务没有在设置中启用。";
                return false;
            }
            // checked makes a port outside 0 to 65535 throw, and the catch below turns that into
            // LastError, so 70000 fails instead of wrapping to 4464.
            try
            {
                // 每个请求都重新读一次设置，口令和权限改了立即生效。
                var host = new McpHost(checked((ushort)options.Port), Catalog, Snapshot);
                // _host and StartedAt are set only after host.Start succeeds, so a failed start
                // leaves the service stopped.
                host.Start();
                _host = host;
                StartedAt = DateTime.Now;
                LastError = null;
                LogWrapper.Info("Mcp", $"MCP 服务已启动：{EndpointUrl(options)}，共 {Catalog.Tools.Count} 个工具");
                return true;
            }
            catch (Exception ex)
            {
                LastError = ex.Message;
                LogWrapper.Error(ex, "Mcp", $"MCP 服务无法在端口 {options.Port} 上启动");
                return false;
            }
        }
    }

    public static void Stop()
    {
        lock (_lock)
        {
            // Stopping when no host exists does nothing, and LastError is left as it was.
            if (_host == null) return;
            _host.Stop();
            _host = null;
            StartedAt = null;
            LogWrapper.Info("Mcp", "MCP 服务已停止");
        }
    }

    public static string EndpointUrl(McpOptions options) => $"http://127.0.0.1:{options.Port}/mcp";

    /// <summary>
    /// 可以直接粘进 AI 客户端 mcpServers 的配置。口令是凭据，只放占位符，由用户自己填。
    /// </summary>
    public static Dictionary<string, object?> BuildClientConfig(McpOptions options)
    {
        var server = new Dictionary<string, object?> { ["type"] = "http", ["url"] = EndpointUrl(options) };
        // The header is added only when a token is set, so without one the server entry carries
        // just type and url.
        if (options.AuthRequired)
            server["headers"] = new Dictionary<string, object?> { ["Authorization"] = "Bearer <在启动器设置里查看口令>" };
        return new Dictionary<string, object?>
        {
            ["mcpServers"] = new Dictionary<string, object?> { ["lorvara-plus"] = server }
        };
    }

    /// <summary>
    /// Runs once, from the initializer of Catalog, and each tool group registers into the same
    /// catalog in this order.
    /// </summary>
    private static McpServerCatalog BuildCatalog()
    {
        var catalog = new McpServerCatalog();
        InstanceTools.Register(catalog);
        ModTools.Register(catalog);
        TrashTools.Register(catalog);
        GameFileTools.Register(catalog);
        AnalysisTools.Register(catalog);
        GameTools.Register(catalog);
        LauncherTools.Register(catalog);
        return catalog;
    }
}

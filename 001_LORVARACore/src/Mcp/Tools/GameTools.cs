/*
 * Registers four MCP tools on the catalog for launching, stopping and querying the game and for
 * reporting the MCP server's own state. Launch, stop and game status call delegates on
 * McpHostBridge, which may be null when no host is attached, so each handler checks its delegate
 * first and returns a host-not-attached error instead. Launch and stop await the host and turn
 * thrown exceptions into error results. The two status tools return at once through
 * Task.FromResult, and the server status tool reads McpServerService directly rather than going
 * through the bridge.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>游戏控制类工具：启动、停止游戏，查看游戏当前是否在跑，以及查看 MCP 服务自身的状态。</summary>
/// <remarks>
/// 启动和停止需要 GameControl 权限，查询状态只需要 Read 权限。控制游戏的权限和改配置的权限各自独立，
/// 因为一个动真格、一个只是改偏好——允许 AI 调 MC 不等于允许它改内存分配。
///
/// launch 是异步的：宿主在后台完成启动流程，工具本身立刻返回。
/// 所以这个工具把「已经触发了」和「已经起来了」分开报告，真要确认后者，要再调 lorvara_game_status 轮询。
/// </remarks>
internal static class GameTools
{
    /// <summary>
    /// Adds each tool to catalog.Tools in turn. Launch and stop need the GameControl capability,
    /// while the two status tools need only Read.
    /// </summary>
    public static void Register(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new()
        {
            Name = "lorvara_launch_game",
            Title = "启动游戏",
            Description =
                "启动 Minecraft。不传 instance 就用启动器当前选中的实例。\n\n" +
                "启动是异步的：这个工具返回时游戏还在准备中（校验文件、拼启动参数、拉起 Java）。要确认真的起来了，" +
                "返回后隔几秒调 lorvara_game_status，或者用 lorvara_log_tail 看日志有没有报错。\n\n" +
                "如果返回 ok 为 false，先看 error：常见原因是实例文件缺失、Java 路径无效、或者用户已经点过一次启动按钮" +
                "（正在启动中不能重复触发）。",
            InputSchema = new McpParams()
                .Str("instance", "要启动的实例名。留空使用启动器当前选中的实例。")
                .StrList("extraArgs", "追加到 Java 命令行的额外参数，例如 [\"-Dfoo=bar\"]。一般不需要。")
                .Build(),
            Required = McpCapability.GameControl,
            Handler = async (args, _) =>
            {
                // The delegate is checked on every call rather than once at registration, so a
                // host that attaches after the tools are registered is picked up without
                // registering again.
                if (McpHostBridge.LaunchGameAsync == null)
                    return McpResults.Error(McpHostBridge.HostNotAttachedMessage());
                var instance = args.Str("instance");
                // A missing extraArgs becomes an empty collection, so the host always receives a
                // non-null argument list.
                var extra = args.StrList("extraArgs") ?? [];
                try
                {
                    // The host's own result, including a failed one, passes through unchanged.
                    // Only a thrown exception is rewrapped, with a hint to run
                    // lorvara_analyze_instance.
                    return await McpHostBridge.LaunchGameAsync(instance, extra);
                }
                catch (System.Exception ex)
                {
                    // The second argument is a follow-up hint for the client, pointing it at the
                    // instance analysis tool.
                    return McpResults.Error($"启动失败：{ex.Message}", "用 lorvara_analyze_instance 检查实例是否有致命问题。");
                }
            }
        });

        // Takes no input and is flagged Destructive, so clients can tell it apart from the
        // read-only tools.
        catalog.Tools.Register(new()
        {
            Name = "lorvara_stop_game",
            Title = "停止游戏",
            Description =
                "强制结束 Minecraft 进程。\n\n" +
                "注意这是强制结束，游戏不会保存世界——只在游戏卡死、或者要改被占用的 jar 文件时用。" +
                "正常关游戏应该让玩家自己在游戏里退出。",
            InputSchema = new McpParams().Build(),
            Required = McpCapability.GameControl,
            Destructive = true,
            Handler = async (_, _) =>
            {
                // Same per-call host check as launch, for the stop delegate.
                if (McpHostBridge.StopGameAsync == null)
                    return McpResults.Error(McpHostBridge.HostNotAttachedMessage());
                try
                {
                    return await McpHostBridge.StopGameAsync();
                }
                catch (System.Exception ex)
                {
                    // Unlike launch, a stop failure carries no follow-up hint.
                    return McpResults.Error($"停止失败：{ex.Message}");
                }
            }
        });

        catalog.Tools.Register(new()
        {
            Name = "lorvara_game_status",
            Title = "游戏运行状态",
            Description =
                "查询 Minecraft 现在是否在运行：进程 ID、启动耗时、是否卡在启动阶段、当前实例。\n\n" +
                "调用 lorvara_launch_game 之后隔几秒调一次，用来确认「到底起来了没有」。",
            InputSchema = new McpParams().Build(),
            Required = McpCapability.Read,
            Handler = (_, _) =>
            {
                // The handler is synchronous, so both the error and the success result are wrapped
                // in completed tasks.
                if (McpHostBridge.GetGameState == null)
                    return Task.FromResult<object>(McpResults.Error(McpHostBridge.HostNotAttachedMessage()));
                // GetGameState is required, but GetSelectedInstance is optional: through ?.Invoke
                // a missing delegate yields a null currentInstance instead of an error.
                var state = McpHostBridge.GetGameState();
                return Task.FromResult<object>(McpResults.Ok(
                    ("state", state),
                    ("currentInstance", McpHostBridge.GetSelectedInstance?.Invoke())));
            }
        });

        catalog.Tools.Register(new()
        {
            Name = "lorvara_server_status",
            Title = "MCP 服务状态",
            Description =
                "查看 MCP 服务自身的状态：端口、端点地址、是否要求口令、各类工具的数量。\n\n" +
                "还会返回 clientConfig —— 一段可以直接粘进 AI 客户端 mcpServers 的 JSON。" +
                "用户问「怎么连」的时候把这个原样给他，不要自己拼 URL。\n\n" +
                "排查「客户端连不上」时先调这个确认服务确实在跑、端口对不对。",
            InputSchema = new McpParams().Build(),
            Required = McpCapability.Read,
            Handler = (_, _) =>
            {
                // Options are snapshotted once, so endpoint, port, auth flag, permissions and
                // clientConfig all describe the same settings even if they change during the call.
                var opts = McpServerService.Snapshot();
                // The counts and the name list come from McpServerService.Catalog, not from the
                // catalog passed into Register.
                var catalog = McpServerService.Catalog;
                // A service that has not started gives a null startedAt through the ?. chain. The
                // tool names are sorted with the default string comparer so the list comes out in
                // a stable order.
                return Task.FromResult<object>(McpResults.Ok(
                    ("running", McpServerService.IsRunning),
                    ("endpoint", McpServerService.EndpointUrl(opts)),
                    ("port", opts.Port),
                    ("authRequired", opts.AuthRequired),
                    ("startedAt", McpServerService.StartedAt?.ToString("yyyy-MM-dd HH:mm:ss")),
                    ("lastError", McpServerService.LastError),
                    ("toolCount", catalog.Tools.Count),
                    ("resourceCount", catalog.Resources.Count),
                    ("promptCount", catalog.Prompts.Count),
                    ("permissions", new Dictionary<string, object?>
                    {
                        ["write"] = opts.AllowWrite,
                        ["gameControl"] = opts.AllowGameControl,
                        ["launcherConfig"] = opts.AllowLauncherConfig
                    }),
                    ("clientConfig", McpServerService.BuildClientConfig(opts)),
                    ("tools", catalog.Tools.Tools.Select(t => t.Name).OrderBy(n => n).ToList())));
            }
        });
    }
}

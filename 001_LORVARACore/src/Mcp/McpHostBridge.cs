/*
 * Holds settable delegates through which MCP tools reach launcher state, plus a record that
 * describes one instance. The launcher assigns the delegates, and each stays null until then, so
 * callers must check before invoking. ResolveInstanceName maps a blank name to the selected
 * instance and returns null when GetSelectedInstance is unset or returns null itself.
 */
namespace LORVARA.Core.Mcp;

/// <summary>
/// MCP 工具通往启动器的接口。实例、选中项和游戏进程都归启动器管，由它在启动时设置这些委托；
/// 没设置的委托让对应工具返回 <see cref="HostNotAttachedMessage"/> 的说明。
/// </summary>
public static class McpHostBridge
{
    /// <summary>全部实例名。</summary>
    public static Func<IReadOnlyList<string>>? ListInstances { get; set; }

    /// <summary>按实例名找实例；找不到返回 null。</summary>
    public static Func<string, InstanceLocation?>? LocateInstance { get; set; }

    /// <summary>启动器当前选中的实例名。</summary>
    public static Func<string?>? GetSelectedInstance { get; set; }

    /// <summary>游戏进程的状态，原样放进 lorvara_game_status 的结果。</summary>
    public static Func<object?>? GetGameState { get; set; }

    /// <summary>启动实例（null 为选中的实例），附加 Java 参数；返回工具结果。</summary>
    public static Func<string?, IReadOnlyList<string>, Task<object?>>? LaunchGameAsync { get; set; }

    /// <summary>强制结束游戏；返回工具结果。</summary>
    public static Func<Task<object?>>? StopGameAsync { get; set; }

    /// <summary>留空的实例名表示当前选中的实例。</summary>
    public static string? ResolveInstanceName(string? name) =>
        string.IsNullOrWhiteSpace(name) ? GetSelectedInstance?.Invoke() : name.Trim();

    /// <summary>启动器还没接上时给调用方的说明。</summary>
    public static string HostNotAttachedMessage() =>
        "启动器还没有接入 MCP 服务，暂时无法访问实例和游戏。请让用户先打开启动器主界面，再重试。";
}

/// <summary>
/// 一个实例的位置与配置。GameRoot 是 mods、saves 等目录所在处：开了版本隔离时是实例目录，否则是 .minecraft。
/// 字符串都不为 null；RamMb 为 0 表示没有设置。
/// </summary>
public sealed record InstanceLocation(
    string Name,
    string InstanceDirectory,
    string GameRoot,
    string? McVersion = null,
    string? Loader = null,
    string? LoaderVersion = null,
    string? JavaPath = null,
    int RamMb = 0)
{
    /// <summary>
    /// These init properties take over the positional parameters and turn a null argument into an
    /// empty string, so McVersion, Loader, LoaderVersion and JavaPath are empty rather than null
    /// when omitted.
    /// </summary>
    public string McVersion { get; init; } = McVersion ?? "";
    /// <summary>显示名，例如 Fabric；原版为空。</summary>
    public string Loader { get; init; } = Loader ?? "";
    public string LoaderVersion { get; init; } = LoaderVersion ?? "";
    public string JavaPath { get; init; } = JavaPath ?? "";
}

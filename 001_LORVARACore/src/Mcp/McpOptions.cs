/*
 * An immutable snapshot of the MCP settings, plus the server version taken from the launcher
 * version. AuthRequired is derived, not stored: it is true exactly when Token is not empty.
 */
namespace LORVARA.Core.Mcp;

/// <summary>MCP 设置的一份快照（见 <see cref="App.Config.Mcp"/>）。</summary>
public sealed record McpOptions
{
    public bool Enabled { get; init; }
    public int Port { get; init; }
    public string Token { get; init; } = "";
    /// <summary>设了口令就要求每个请求带上它。</summary>
    public bool AuthRequired => !string.IsNullOrEmpty(Token);
    public bool AllowWrite { get; init; }
    public bool AllowGameControl { get; init; }
    public bool AllowLauncherConfig { get; init; }
}

public static class McpDefaults
{
    /// <summary>服务端版本即启动器版本。</summary>
    public static string ServerVersion => App.Basics.VersionName;
}

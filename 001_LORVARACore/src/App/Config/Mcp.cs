/*
 * Read-only accessors for the MCP server settings. The server is disabled by default.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>MCP 服务的设置。这些键只能由用户在界面里改，见 McpConfigGuard。</summary>
public static class Mcp
{
    [ConfigItem<bool>("McpEnabled", false)]
    public static bool Enabled => ConfigService.Get<bool>("McpEnabled");

    [ConfigItem<int>("McpPort", 47836)]
    public static int Port => ConfigService.Get<int>("McpPort");

    [ConfigItem<string>("McpToken", "")]
    public static string Token => ConfigService.Get<string>("McpToken");

    /// <summary>
    /// All three Allow flags default to false, so writing, game control and launcher-config changes
    /// stay off until turned on.
    /// </summary>
    [ConfigItem<bool>("McpAllowWrite", false)]
    public static bool AllowWrite => ConfigService.Get<bool>("McpAllowWrite");

    [ConfigItem<bool>("McpAllowGameControl", false)]
    public static bool AllowGameControl => ConfigService.Get<bool>("McpAllowGameControl");

    [ConfigItem<bool>("McpAllowLauncherConfig", false)]
    public static bool AllowLauncherConfig => ConfigService.Get<bool>("McpAllowLauncherConfig");
}

/*
 * Decides which launcher settings the MCP tools may read or write, using case-insensitive
 * exact-key sets plus substring matching on credential-like words. IsSecret gates reads, and
 * IsProtected, which adds the fixed protected keys to every secret, gates writes. Any key that
 * cannot be read therefore cannot be written either.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// MCP 能碰的启动器设置范围。
///
/// 两条硬线，代码里兜底，不能被参数绕过：
/// ① 凭据类配置（口令、密钥）**读都不让读出来**——Agent 一旦拿到就没法保证不外泄；
/// ② MCP 自身的开关、端口、口令、权限项**不让从工具里改**——否则 Agent 可以先
///    `McpAllowWrite: true` 再绕到全部权限，把「声明了什么、实际开着什么」彻底拉裂。
///    这些只能由用户在界面里手动改。
/// </summary>
internal static class McpConfigGuard
{
    /// <summary>这些配置项是凭据，工具层完全不可见。</summary>
    private static readonly HashSet<string> SecretKeys = new(StringComparer.OrdinalIgnoreCase)
    {
        "McpToken",
    };

    /// <summary>名字里带这些词的一律按凭据处理。</summary>
    private static readonly string[] SecretFragments = ["token", "secret", "password", "apikey", "accesskey"];

    /// <summary>这些配置项只能由用户手动改，工具层不能改──否则等于授权提权。</summary>
    private static readonly HashSet<string> ProtectedKeys = new(StringComparer.OrdinalIgnoreCase)
    {
        // MCP 自身
        "McpEnabled", "McpPort", "McpToken",
        "McpAllowWrite", "McpAllowGameControl", "McpAllowLauncherConfig",
        // 启动器的调试与受限功能开关
        "SystemDebugMode", "SystemDebugAllowRestrictedFeature",
    };

    public static bool IsSecret(string key)
    {
        if (SecretKeys.Contains(key)) return true;
        // Substring matching catches keys not listed above; for example, a key named ProxyPassword
        // counts as secret through 'password', whatever its case.
        return SecretFragments.Any(fragment => key.Contains(fragment, StringComparison.OrdinalIgnoreCase));
    }

    public static bool IsProtected(string key) => IsSecret(key) || ProtectedKeys.Contains(key);

    public static string ReadDeniedMessage(string key)
        => $"「{key}」是凭据类配置，不允许通过 MCP 读取。需要的话请让用户自己在启动器设置里查看。";

    public static string WriteDeniedMessage(string key)
        => $"「{key}」是安全相关配置，不允许由 MCP 修改。包括 MCP 自身的开关、端口、口令、权限项，以及启动器的安全开关——这些只能由用户在启动器界面里手动调整。";

    /// <summary>
    /// A new sorted list is built on each access, so callers cannot change the guarded set through
    /// it.
    /// </summary>
    public static IReadOnlyList<string> ProtectedKeyList => ProtectedKeys.OrderBy(x => x).ToList();
}

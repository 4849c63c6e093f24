/*
 * Turns an optional instance name into an InstanceLocation through the McpHostBridge callbacks. It
 * returns either a location or an McpResults error dictionary, never both. Each failure comes with
 * a hint naming up to 20 available instances when there are any.
 */
using System.Collections.Generic;
using System.Linq;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>按实例名解析实例目录。所有实例相关工具都走这一个地方。</summary>
internal static class McpInstanceResolver
{
    /// <summary>解析实例。失败时返回说明，成功时说明为 null。</summary>
    public static (InstanceLocation? Location, Dictionary<string, object?>? Error) Resolve(string? name)
    {
        // Checked first because LocateInstance is invoked below without a null check.
        if (McpHostBridge.LocateInstance == null)
            return (null, McpResults.Error(McpHostBridge.HostNotAttachedMessage()));

        var resolved = McpHostBridge.ResolveInstanceName(name);
        // A blank result is reported as no instance named and none selected.
        if (string.IsNullOrWhiteSpace(resolved))
        {
            // A missing ListInstances callback counts as an empty list, and the suggestion lists
            // at most 20 names.
            var available = McpHostBridge.ListInstances?.Invoke() ?? [];
            return (null, McpResults.Error(
                "没有指定实例，启动器当前也没有选中任何实例。",
                available.Count > 0 ? $"可用的实例：{string.Join("、", available.Take(20))}" : "请先让用户在启动器里创建一个实例。"));
        }

        var location = McpHostBridge.LocateInstance(resolved);
        if (location == null)
        {
            var available = McpHostBridge.ListInstances?.Invoke() ?? [];
            return (null, McpResults.Error(
                $"找不到实例「{resolved}」。",
                available.Count > 0 ? $"可用的实例：{string.Join("、", available.Take(20))}" : null));
        }

        return (location, null);
    }
}

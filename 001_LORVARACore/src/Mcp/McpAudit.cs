/*
 * Turns tool arguments into a short key=value summary and logs one audit line per write call, at
 * Info on success and at Warn with the reason on failure.
 */
using System.Text.Json.Nodes;
using LORVARA.Core.Logging;

namespace LORVARA.Core.Mcp;

/// <summary>写操作的审计：每次调用在启动器日志里记一行。</summary>
public static class McpAudit
{
    private const int MaxValueLength = 80;

    /// <summary>参数摘要，例如 <c>fileName=a.jar, hard=true</c>；过长的值截断。</summary>
    public static string? Summarize(JsonObject? arguments)
    {
        if (arguments == null || arguments.Count == 0) return null;
        return string.Join(", ", arguments.Select(kv =>
        {
            // String values are used unquoted; anything else appears as its JSON text, such as
            // true or {"a":1}, and a null node as null.
            var value = kv.Value is JsonValue v && v.TryGetValue<string>(out var s) ? s : kv.Value?.ToJsonString() ?? "null";
            return $"{kv.Key}={(value.Length > MaxValueLength ? value[..MaxValueLength] + "…" : value)}";
        }));
    }

    public static void Record(string tool, string? summary, bool succeeded, string? reason)
    {
        var line = $"审计：{tool}（{summary ?? "无参数"}）{(succeeded ? "成功" : "失败：" + reason)}";
        if (succeeded) LogWrapper.Info("Mcp", line);
        else LogWrapper.Warn("Mcp", line);
    }
}

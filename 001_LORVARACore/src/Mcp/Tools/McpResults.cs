/*
 * Builds the dictionaries every tool returns: an 'ok' flag plus either the caller's named fields
 * or an error message with an optional hint.
 */
using System.Collections.Generic;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>工具返回结果的小工具。</summary>
internal static class McpResults
{
    /// <summary>成功返回。</summary>
    public static Dictionary<string, object?> Ok(params (string Key, object? Value)[] fields)
    {
        var result = new Dictionary<string, object?> { ["ok"] = true };
        // Fields are written in order after 'ok', so a later duplicate key, or a field named 'ok',
        // overwrites the earlier value.
        foreach (var (key, value) in fields)
            result[key] = value;
        return result;
    }

    /// <summary>
    /// 失败返回。**不抛异常**，只给干净、能指导下一步的说明，可附带提示。
    /// </summary>
    public static Dictionary<string, object?> Error(string message, string? hint = null)
    {
        var result = new Dictionary<string, object?>
        {
            ["ok"] = false,
            ["error"] = message,
        };
        // Blank hints are dropped, so the 'hint' key only appears when there is advice to give.
        if (!string.IsNullOrWhiteSpace(hint))
            result["hint"] = hint;
        return result;
    }
}

/*
 * Defines immutable records for mod analysis results: one groups duplicate mod files under a
 * shared identity with an enabled flag, the other describes a found issue.
 */
using LORVARA.Core.Minecraft;
using LORVARA.Core.Utils;

namespace LORVARA.Core.Mcp.Analysis;

/// <summary>重复 mod：同一个 modId 或高度相似的文件名。</summary>
public sealed record DuplicateGroup(string Identity, IReadOnlyList<string> Files, bool HasEnabled);

/// <summary>分析发现的问题。</summary>
public sealed record AnalysisIssue
{
    /// <summary>error / warning / info</summary>
    public required string Severity { get; init; }
    public required string Code { get; init; }
    public required string Title { get; init; }
    public required string Detail { get; init; }
    /// <summary>
    /// Defaults to an empty array when an initializer leaves it unset.
    /// </summary>
    public IReadOnlyList<string> Files { get; init; } = Array.Empty<string>();
    /// <summary>
    /// Optional, so it stays null when no suggestion is given.
    /// </summary>
    public string? Suggestion { get; init; }
}

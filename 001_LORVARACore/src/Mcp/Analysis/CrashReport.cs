/*
 * Immutable records that carry CrashLogAnalyzer's output. CrashHint holds one matched pattern with
 * a severity ("error", "warning" or "info"), a title, a detail and a suggested action. CrashReport
 * bundles the source, the extracted fields, the hints and the summary; optional members default to
 * "" or empty arrays, so unset fields are empty rather than null.
 */
using System;
using System.Collections.Generic;

namespace LORVARA.Core.Mcp.Analysis;

/// <summary>
/// 崩溃建议。
/// </summary>
public sealed record CrashHint
{
    public required string Severity { get; init; }
    public required string Title { get; init; }
    public required string Detail { get; init; }
    public required string Suggestion { get; init; }
}

/// <summary>
/// 一次崩溃的定位结果。
/// </summary>
public sealed record CrashReport
{
    /// <summary>
    /// Category label passed by the analyzer: "crash-report", "latest.log" or "debug.log".
    /// </summary>
    public required string Source { get; init; }
    public required string SourcePath { get; init; }
    public string Description { get; init; } = "";
    public string ExceptionType { get; init; } = "";
    public string ExceptionMessage { get; init; } = "";
    public IReadOnlyList<string> Causes { get; init; } = Array.Empty<string>();
    public IReadOnlyList<string> SuspectMods { get; init; } = Array.Empty<string>();
    public IReadOnlyList<string> StackHighlights { get; init; } = Array.Empty<string>();
    public IReadOnlyList<CrashHint> Hints { get; init; } = Array.Empty<CrashHint>();
    public string Summary { get; init; } = "";
    public string Tail { get; init; } = "";
}

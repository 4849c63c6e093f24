/*
 * Data shapes for cloning a game instance: a progress record with fraction, stage and running
 * totals, a mutable result holding destination, file and byte counts plus warnings, and a record
 * of where a clone came from.
 */
using System;
using System.Collections.Generic;

namespace LORVARA.Core.Minecraft.Instance;

/// <summary>克隆复制阶段的占比进度上报</summary>
public sealed record InstanceCloneProgress(double Progress, string Stage, int FilesCopied, long BytesCopied);

/// <summary>克隆任务的结果</summary>
public sealed class InstanceCloneResult
{
    public string DestinationFolder { get; set; } = "";

    public int Files { get; set; }

    public long Bytes { get; set; }

    /// <summary>跳过/待确认类提示，逐条呈现</summary>
    public List<string> Warnings { get; set; } = new();
}

/// <summary>克隆实例的来源记录</summary>
public sealed record InstanceCloneOrigin(
    string SourceVersionFolder,
    string SourceGameRoot,
    string SourceName,
    string CloneName,
    DateTime CreatedUtc);

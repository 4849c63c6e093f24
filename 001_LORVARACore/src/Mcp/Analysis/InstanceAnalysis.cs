using System.Collections.Generic;

namespace LORVARA.Core.Mcp.Analysis;

/// <summary>
/// 实例体检产物。
/// </summary>
public sealed record InstanceAnalysis
{
    /// <summary>
    /// 被分析的实例名。
    /// </summary>
    public required string Instance { get; init; }

    /// <summary>
    /// 实例所在目录（<c>.minecraft/versions/&lt;Instance&gt;/</c>）。
    /// </summary>
    public string InstanceDirectory { get; init; } = "";

    /// <summary>
    /// 游戏目录（<c>.minecraft/</c>）根。
    /// </summary>
    public string GameRoot { get; init; } = "";

    /// <summary>
    /// 实例使用的 Minecraft 原版版本号。
    /// </summary>
    public string McVersion { get; init; } = "";

    /// <summary>
    /// 整合包 loader（forge / fabric / quilt / neoforge / optifine / vanilla / 其他）。
    /// </summary>
    public string Loader { get; init; } = "";

    /// <summary>
    /// loader 版本号（如 Fabric loader 0.16.7）。
    /// </summary>
    public string LoaderVersion { get; init; } = "";

    /// <summary>
    /// 启动建议使用的 Java 可执行文件路径。
    /// </summary>
    public string JavaPath { get; init; } = "";

    /// <summary>
    /// 建议分配的 RAM（MB）。
    /// </summary>
    public int RamMb { get; init; }

    /// <summary>
    /// mod 总数。
    /// </summary>
    public int ModTotal { get; init; }

    /// <summary>
    /// 启用中的 mod 数量。
    /// </summary>
    public int ModEnabled { get; init; }

    /// <summary>
    /// 禁用的 mod 数量（文件名带 <c>.disabled</c> 后缀）。
    /// </summary>
    public int ModDisabled { get; init; }

    /// <summary>
    /// resourcepacks 目录下资源包数。
    /// </summary>
    public int ResourcePackCount { get; init; }

    /// <summary>
    /// saves 目录下存档数。
    /// </summary>
    public int SaveCount { get; init; }

    /// <summary>
    /// mods 目录总字节数。
    /// </summary>
    public long TotalModBytes { get; init; }

    /// <summary>
    /// 命中的问题条目（既被写入 suggestions，也单独返回供客户端渲染）。
    /// </summary>
    public IReadOnlyList<AnalysisIssue> Issues { get; init; } = [];

    /// <summary>
    /// 重复 mod 列表（按 mod-id 聚合）。
    /// </summary>
    public IReadOnlyList<DuplicateGroup> Duplicates { get; init; } = [];

    /// <summary>
    /// loader 统计：<c>forge=N</c> / <c>fabric=N</c> / <c>quilt=N</c> / <c>neoforge=N</c> / <c>unknown=N</c>。
    /// </summary>
    public IReadOnlyDictionary<string, int> LoaderHistogram { get; init; } = new Dictionary<string, int>();

    /// <summary>
    /// 一句话总结，给 agent 拼接对外提示用。
    /// </summary>
    public string Summary { get; init; } = "";
}

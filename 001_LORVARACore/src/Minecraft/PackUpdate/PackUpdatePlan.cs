/*
 * Holds one manifest version's per-file comparison results; each count property filters Entries by
 * kind, and IsEmpty means the plan has no entries.
 */
using System.Linq;

namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
///     整合包更新差异方案，记录每个文件应新增、更新、删除或保留的比对结果。
///     方案只描述替换动作，不假设任何文件系统路径。
/// </summary>
public sealed record PackUpdatePlan(string ManifestName, string VersionId, IReadOnlyList<PackUpdateEntry> Entries)
{
    public int Added => CountOf(PackUpdateKind.Added);

    public int Updated => CountOf(PackUpdateKind.Updated);

    public int Removed => CountOf(PackUpdateKind.Removed);

    public int Preserved => CountOf(PackUpdateKind.Preserved);

    public bool IsEmpty => Entries.Count == 0;

    /// <summary>
    /// A linear LINQ count, so each property read makes a full pass over Entries.
    /// </summary>
    private int CountOf(PackUpdateKind kind) => Entries.Count(entry => entry.Kind == kind);
}

/*
 * Holds the result of reading a modpack archive: a name, an optional version, and a map from each
 * normalized relative path to lowercase SHA-1 text, where an empty string means no hash is known.
 */
using System.Collections.Generic;

namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
/// 已解析的整合包：相对路径 -> 文件 SHA-1（来自清单与 overrides）。
/// </summary>
public sealed record PackPackage
{
    /// <summary>整合包名称。</summary>
    public string Name { get; init; }

    /// <summary>整合包版本号。</summary>
    public string? VersionId { get; init; }

    /// <summary>
    /// 相对实例目录的文件路径（正斜杠分隔）-> SHA-1（小写 hex，可能为空）。
    /// 键不区分大小写。
    /// </summary>
    public IReadOnlyDictionary<string, string> Files { get; init; }

    /// <summary>整合包压缩包的绝对路径。</summary>
    public string? SourceArchive { get; init; }

    public PackPackage(string name, string? versionId, IReadOnlyDictionary<string, string> files)
    {
        Name = name;
        VersionId = versionId;
        Files = files;
    }

    /// <summary>
    /// Deconstruction yields only the three constructor values; SourceArchive is left out and must
    /// be read from the property.
    /// </summary>
    public void Deconstruct(out string name, out string? versionId, out IReadOnlyDictionary<string, string> files)
    {
        name = Name;
        versionId = VersionId;
        files = Files;
    }
}

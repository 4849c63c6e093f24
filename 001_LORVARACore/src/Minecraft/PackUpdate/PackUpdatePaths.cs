/*
 * Holds the limits and path rules used by the pack reader and the instance-side checks.
 * Pack-relative paths are normalized to forward-slash form, tested against protected player-data
 * names, and resolved under an instance root. NormalizeRelative rejects rooted paths, .. segments
 * and invalid characters. Resolve runs it again and then confirms, after GetFullPath, that the
 * result stays within the root. Both Resolve and IsWithin compare paths through NormalizeRoot,
 * which unwraps extended-length prefixes and drops trailing separators so that prefix comparisons
 * line up.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
/// 整合包文件路径白名单与安全检查。
/// 原则：整合包元数据提供相对路径，绝不允许路径逃逸实例目录，也绝不允许触及玩家数据目录。
/// 任何不确定的路径一律拒绝，宁可多留旧文件或跳过更新，也不冒险删除玩家数据。
/// </summary>
internal static class PackUpdatePaths
{
    /// <summary>整合包内允许处理的最大文件数量。</summary>
    internal const int MaxFiles = 20000;

    /// <summary>单个文件条目的大小上限（512 MiB）。</summary>
    internal const long MaxEntryBytes = 512L * 1024 * 1024;

    /// <summary>清单文件（modrinth.index.json / manifest.json）的大小上限（16 MiB）。</summary>
    internal const long MaxManifestBytes = 16L * 1024 * 1024;

    /// <summary>
    /// 禁止整合包接触的目录段（不区分大小写）。
    /// 这些目录是玩家数据，整合包更新绝不能删除或覆盖其中的文件。
    /// </summary>
    private static readonly HashSet<string> ExcludedSegments = new(StringComparer.OrdinalIgnoreCase)
    {
        "saves",
        "screenshots",
        "logs",
        "crash-reports",
        "resourcepacks",
        "shaderpacks",
        "schematics",
        "LORVARA" // 实例目录下 LORVARA/ 子目录（日志 等）
    };

    /// <summary>
    /// 禁止整合包接触的文件名（不区分大小写）。
    /// </summary>
    private static readonly HashSet<string> ExcludedFileNames = new(StringComparer.OrdinalIgnoreCase)
    {
        "options.txt",
        "servers.dat",
        "usercache.json",
        "launcher_profiles.json"
    };

    /// <summary>
    /// 规范化整合包内的相对路径：统一为正斜杠，去掉空段与 `.` 段，
    /// 拒绝绝对路径、`..` 段和含非法字符的段。
    /// </summary>
    /// <param name="path">整合包内的相对路径。</param>
    /// <returns>正斜杠分隔的规范化相对路径。</returns>
    internal static string NormalizeRelative(string path)
    {
        if (string.IsNullOrWhiteSpace(path))
            throw new InvalidDataException("整合包内的文件路径为空。");

        var unified = path.Trim().Replace('\\', '/');
        // Rejects a leading // (UNC-like once backslashes are converted) and any path that
        // Path.IsPathRooted treats as rooted, such as /x.
        if (unified.StartsWith("//", StringComparison.Ordinal) || Path.IsPathRooted(unified))
            throw new InvalidDataException("整合包内的文件路径不是相对路径：" + path);

        var parts = unified.Split('/', StringSplitOptions.None);
        var kept = new List<string>(parts.Length);
        foreach (var part in parts)
        {
            // Empty and . segments are dropped, so ./mods//a.jar becomes mods/a.jar.
            if (part.Length == 0 || part == ".")
                continue;
            // .. is rejected outright rather than resolved, so a/../b fails even though it would
            // stay inside.
            if (part == "..")
                throw new InvalidDataException("整合包内的文件路径包含 .. 段：" + path);
            // Each segment is checked against the platform's invalid file-name characters, so the
            // accepted set depends on the operating system.
            if (part.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0)
                throw new InvalidDataException("整合包内的文件路径包含非法字符：" + path);
            kept.Add(part);
        }

        // A path made only of separators and dots, such as ./, leaves no segments.
        if (kept.Count == 0)
            throw new InvalidDataException("整合包内的文件路径为空：" + path);

        return string.Join('/', kept);
    }

    /// <summary>
    /// 判断相对路径是否应被排除（即整合包不得接触）。
    /// 路径为空、位于玩家数据目录或内部数据目录下、或是受保护的文件时视为排除。
    /// </summary>
    /// <param name="relativePath">整合包内的相对路径（正斜杠分隔）。</param>
    /// <returns>true 跳过，false 允许接触。</returns>
    internal static bool IsExcluded(string relativePath)
    {
        if (string.IsNullOrWhiteSpace(relativePath))
            return true;

        // Every segment is tested, not just the first, so config/saves/x is excluded as well as
        // saves/x.
        var segments = relativePath.Replace('\\', '/').Split('/', StringSplitOptions.RemoveEmptyEntries);
        if (segments.Length == 0)
            return true;

        // 排除目录检查
        foreach (var seg in segments)
        {
            if (ExcludedSegments.Contains(seg))
                return true;
            if (seg.StartsWith(".lorvara-", StringComparison.OrdinalIgnoreCase))
                return true; // 内部数据目录
        }

        var name = segments[^1]; // 最后一段是文件名
        // Protected names match the last segment at any depth, so config/options.txt is excluded
        // too.
        if (ExcludedFileNames.Contains(name))
            return true;
        // Files ending in .disabled are also left untouched.
        if (name.EndsWith(".disabled", StringComparison.OrdinalIgnoreCase))
            return true;

        return false;
    }

    /// <summary>
    /// 将整合包内的相对路径解析为绝对路径，并强制校验不逃逸出根目录。
    /// 使用 <see cref="Path.GetFullPath(string)"/> 做规范化。
    /// 若解析结果不在根目录下，抛出 <see cref="InvalidDataException"/>。
    /// </summary>
    /// <param name="root">实例的绝对路径。</param>
    /// <param name="relativePath">整合包内的相对路径（正斜杠分隔）。</param>
    /// <returns>绝对路径。</returns>
    internal static string Resolve(string root, string relativePath)
    {
        var normalized = NormalizeRelative(relativePath);
        var fullRoot = NormalizeRoot(root, "整合包目标目录无效。");
        // Separators are converted to the platform form before combining, and GetFullPath then
        // resolves the combined path.
        var full = Path.GetFullPath(Path.Combine(fullRoot, normalized.Replace('/', Path.DirectorySeparatorChar)));
        // Containment is checked on the fully resolved path, as a second guard after
        // NormalizeRelative.
        if (!IsWithin(fullRoot, full))
            throw new InvalidDataException($"整合包内的文件路径越界：{relativePath}");
        return full;
    }

    /// <summary>
    /// 校验 <paramref name="path"/> 是否在 <paramref name="root"/> 之下（含 root 本身）。
    /// </summary>
    internal static bool IsWithin(string root, string path)
    {
        var fullRoot = NormalizeRoot(root, "整合包目标目录无效。");
        var full = NormalizeRoot(path, "整合包文件路径无效。");
        // The comparison ignores case, and a path equal to the root counts as inside.
        if (string.Equals(fullRoot, full, StringComparison.OrdinalIgnoreCase))
            return true;
        // Appending the separator stops a sibling that shares a prefix from passing, so a root of
        // C:\game does not contain C:\game2\x.
        return full.StartsWith(fullRoot + Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// 规范化根目录，确保没有尾部目录分隔符（驱动器根目录除外）。
    /// 先去掉长路径前缀（\\?\）再规范化。
    /// </summary>
    internal static string NormalizeRoot(string path, string message)
    {
        if (string.IsNullOrWhiteSpace(path))
            throw new IOException(message);

        // 处理长路径前缀
        var working = StripExtendedPrefix(path.Trim());

        string full;
        try
        {
            full = Path.GetFullPath(working);
        }
        catch (Exception ex) when (ex is ArgumentException or NotSupportedException or PathTooLongException)
        {
            throw new IOException(message, ex);
        }

        // 保留驱动器根目录的 DirectorySeparator（C:\ 保留，C:\foo\ 去掉）
        var driveRoot = Path.GetPathRoot(full) ?? "";
        // When the full path is no longer than its root, as with C:\, it is returned unchanged.
        // Otherwise trailing separators are trimmed, so C:\foo\ becomes C:\foo.
        if (full.Length <= driveRoot.Length)
            return full; // 驱动器根目录，保留尾部分隔符

        return full.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
    }

    /// <summary>
    /// 移除长路径前缀（\\?\ 或 \\?\UNC\），恢复为标准 Win32 路径。
    /// </summary>
    private static string StripExtendedPrefix(string path)
    {
        // The UNC form is tested first because it also starts with \\?\. For example,
        // \\?\UNC\host\share becomes \\host\share.
        if (path.StartsWith(@"\\?\UNC\", StringComparison.OrdinalIgnoreCase))
            return @"\\" + path[@"\\?\UNC\".Length..];
        // For example, \\?\C:\x becomes C:\x.
        if (path.StartsWith(@"\\?\", StringComparison.Ordinal))
            return path[@"\\?\".Length..];
        return path;
    }
}

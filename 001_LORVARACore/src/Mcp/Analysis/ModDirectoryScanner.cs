/*
 * Resolves the standard subfolders under an instance's game root and lists what they hold. Scan
 * walks a mods folder and keeps files that ModJarReader accepts as archives once any disabled
 * suffix is removed. It marks each file enabled or disabled by suffix, can read its metadata, and
 * returns the list enabled-first by name. ScanEntries gives a flat, name-sorted listing of folders
 * and files for the other content folders. A missing folder yields an empty list from both.
 */
using System.IO;

namespace LORVARA.Core.Mcp.Analysis;

/// 扫描实例目录下的 mod / 资源包 / 光影 / 存档目录。
public static class ModDirectoryScanner
{
    /// 禁用状态用后缀区分：LORVARA 传统的禁用规则是追加 .old，Forge 的禁用规则是追加 .disabled。
    /// 两种都要认，否则用户在别的工具里禁用过的 mod 会被当成启用。
    public const string DisabledSuffix = ".disabled";
    public const string OldSuffix = ".old";

    /// <summary>
    /// Each location is a fixed subfolder of location.GameRoot; none of these checks that the
    /// folder exists.
    /// </summary>
    public static string Mods(InstanceLocation location) => Path.Combine(location.GameRoot, "mods");
    public static string ResourcePacks(InstanceLocation location) => Path.Combine(location.GameRoot, "resourcepacks");
    public static string ShaderPacks(InstanceLocation location) => Path.Combine(location.GameRoot, "shaderpacks");
    public static string Saves(InstanceLocation location) => Path.Combine(location.GameRoot, "saves");
    public static string Config(InstanceLocation location) => Path.Combine(location.GameRoot, "config");
    public static string CrashReports(InstanceLocation location) => Path.Combine(location.GameRoot, "crash-reports");
    public static string Logs(InstanceLocation location) => Path.Combine(location.GameRoot, "logs");

    /// <summary>
    /// Tests the suffix only, case-insensitively, so 'a.jar.DISABLED' and 'a.jar.old' both count as
    /// disabled.
    /// </summary>
    public static bool IsDisabled(string path) =>
        path.EndsWith(DisabledSuffix, StringComparison.OrdinalIgnoreCase)
        || path.EndsWith(OldSuffix, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// Removes at most one suffix, checking .disabled first, so 'a.jar.old.disabled' becomes
    /// 'a.jar.old'.
    /// </summary>
    public static string StripDisabledSuffix(string path)
    {
        if (path.EndsWith(DisabledSuffix, StringComparison.OrdinalIgnoreCase))
            return path[..^DisabledSuffix.Length];
        if (path.EndsWith(OldSuffix, StringComparison.OrdinalIgnoreCase))
            return path[..^OldSuffix.Length];
        return path;
    }

    /// 扫描 mods 目录。默认不递归 —— mods 目录底下一般不会再套子目录，但有些整合包
    /// 会把备份塞进去，递归会把那些也算进去导致计数虚高。
    public static List<ModFileEntry> Scan(string directory, bool readMetadata = true, bool recursive = false)
    {
        var result = new List<ModFileEntry>();
        if (!Directory.Exists(directory)) return result;

        // Subfolders that cannot be read are skipped while the lazy enumeration runs; hidden files still count.
        var option = new EnumerationOptions { RecurseSubdirectories = recursive, IgnoreInaccessible = true, AttributesToSkip = FileAttributes.None };
        IEnumerable<string> files;
        try
        {
            // Enumeration is lazy, so this try covers only creating the enumerator. With recursive
            // false, only files directly inside the folder are returned.
            files = Directory.EnumerateFiles(directory, "*", option);
        }
        catch (Exception)
        {
            return result;
        }

        foreach (var path in files)
        {
            // The archive test runs on the name without its disabled suffix, so 'x.jar.disabled'
            // is judged as 'x.jar'. Other files are skipped before any file info is read.
            if (!ModJarReader.LooksLikeArchive(StripDisabledSuffix(path))) continue;
            FileInfo info;
            try
            {
                info = new FileInfo(path);
                if (!info.Exists) continue;                 // 半截文件、符号链接目标不存在的情况
            }
            catch (Exception)
            {
                continue;
            }
            // Enabled status comes from the file name alone, not from the metadata.
            var enabled = !IsDisabled(path);

            // Metadata stays null when readMetadata is false, and Analyze's metadata-based checks
            // skip such entries.
            result.Add(new ModFileEntry
            {
                FileName = info.Name,
                FullPath = path,
                Enabled = enabled,
                SizeBytes = info.Length,
                Modified = info.LastWriteTime,
                Metadata = readMetadata ? ModJarReader.Read(path) : null
            });
        }

        // 启用的排前面，再按文件名——和 LORVARA 的模组列表保持一致
        return result
            .OrderByDescending(e => e.Enabled)
            .ThenBy(e => e.FileName, StringComparer.OrdinalIgnoreCase)
            .ToList();
    }

    /// 资源包/光影/存档目录：只列出名字和大小。
    public static List<(string Name, string Path, bool IsDirectory, long Size, DateTime
        Modified)> ScanEntries(string directory)
    {
        var result = new List<(string Name, string Path, bool IsDirectory, long Size, DateTime Modified)>();
        if (!Directory.Exists(directory)) return result;

        // Any exception while listing stops the scan but keeps the entries already gathered, which
        // are still sorted and returned.
        try
        {
            foreach (var dir in Directory.EnumerateDirectories(directory))
            {
                var info = new DirectoryInfo(dir);
                // Folders are recorded with size 0; only files carry their length.
                result.Add((info.Name, dir, true, 0, info.LastWriteTime));
            }
            foreach (var file in Directory.EnumerateFiles(directory))
            {
                var info = new FileInfo(file);
                if (!info.Exists) continue;
                result.Add((info.Name, file, false, info.Length, info.LastWriteTime));
            }
        }
        catch (Exception)
        {
        }
        // Folders and files end up in one list ordered by name, case-insensitively.
        return result.OrderBy(x => x.Name, StringComparer.OrdinalIgnoreCase).ToList();
    }
}

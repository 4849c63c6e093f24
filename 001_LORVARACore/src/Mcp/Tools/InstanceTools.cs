/*
 * Registers three read-only instance tools: one lists every instance, one describes a single
 * instance, and one browses files under an instance's game root. The list tool asks McpHostBridge
 * for instance names and locations directly, while the other two resolve the instance argument
 * through McpInstanceResolver and return its failure result unchanged. Directory locations come
 * from ModDirectoryScanner helpers, and the browse tool confines its area argument to the game
 * root through McpPath.ResolveUnder. DescribeDirectory is the shared helper that reports whether a
 * directory exists and how many entries it holds.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using LORVARA.Core.Mcp.Analysis;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// 实例管理类工具：列出实例、实例详情、浏览实例目录。
/// 这是 AI「回答它知道的事」的基础：装了什么版本、目录长什么样，都从这里拿准。
/// 不靠猜，也不靠把路径透给模型自己读。
/// </summary>
internal static class InstanceTools
{
    /// <summary>
    /// Registration order sets the order in which the three tools are added to catalog.Tools.
    /// </summary>
    public static void Register(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new()
        {
            Name = "lorvara_list_instances",
            Title = "列出游戏实例",
            Description =
                "列出启动器里所有 Minecraft 实例（版本），带 MC 版本、加载器、mod 数量。\n\n" +
                "任何涉及具体实例的操作之前都该先调一次：不要猜实例名，用这里返回的真实名字。\n" +
                "返回里的 current 字段是用户当前在启动器里选中的实例，多数工具不传 instance 参数时会用它。",
            InputSchema = new McpParams()
                .Bool("withModCount", "是否顺便统计每个实例的 mod 数量（会多花一点时间，实例多时建议关掉）")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // The tool needs both host delegates, because names come from one and per-instance
                // details from the other.
                if (McpHostBridge.ListInstances == null || McpHostBridge.LocateInstance == null)
                    return Task.FromResult<object>(McpResults.Error(McpHostBridge.HostNotAttachedMessage()));
                var names = McpHostBridge.ListInstances();
                // Mod counting defaults to on when the argument is omitted.
                var withCount = args.Bool("withModCount", true);

                var list = new System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, object?>>();
                foreach (var name in names)
                {
                    var loc = McpHostBridge.LocateInstance(name);
                    // A name the host cannot locate is skipped silently, so count can be lower
                    // than the number of names the host returned.
                    if (loc == null) continue;
                    // isolated is true only when the instance directory and the game root name the
                    // same folder. Both paths are made absolute, a trailing backslash is trimmed,
                    // and they are compared ignoring case, so "C:\mc\versions\A\" and
                    // "C:\MC\versions\A" count as equal.
                    var item = new System.Collections.Generic.Dictionary<string, object?>
                    {
                        ["name"] = loc.Name,
                        ["mcVersion"] = loc.McVersion,
                        ["loader"] = loc.Loader,
                        ["loaderVersion"] = loc.LoaderVersion,
                        ["path"] = loc.InstanceDirectory,
                        ["isolated"] = string.Equals(
                            System.IO.Path.GetFullPath(loc.InstanceDirectory).TrimEnd('\\'),
                            System.IO.Path.GetFullPath(loc.GameRoot).TrimEnd('\\'),
                            System.StringComparison.OrdinalIgnoreCase)
                    };
                    if (withCount)
                    {
                        // This scans each instance's mods directory, which is the per-instance
                        // cost that withModCount lets callers turn off.
                        var mods = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(loc));
                        item["mods"] = mods.Count;
                        // mods counts every scanned file, and modsEnabled counts only those whose
                        // Enabled flag is set.
                        item["modsEnabled"] = mods.Count(m => m.Enabled);
                    }
                    list.Add(item);
                }
                // count reflects the instances actually listed, after any skips.
                return Task.FromResult<object>(McpResults.Ok(
                    ("count", list.Count),
                    ("current", McpHostBridge.GetSelectedInstance?.Invoke()),
                    ("instances", list)));
            }
        });

        catalog.Tools.Register(new()
        {
            Name = "lorvara_instance_info",
            Title = "实例详情",
            Description =
                "查看单个实例的完整信息：目录位置、是否版本隔离、内存分配、Java 路径、以及 mods / resourcepacks / saves / logs / crash-reports 各目录是否存在、有多少内容。\n\n" +
                "排查「文件到底该放哪」这类问题时先看这个——版本隔离开关会让 mods 目录的位置完全不同。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // Resolve yields either a location or a ready-made failure result, and the failure
                // is returned as is.
                var (loc, fail) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (fail != null)
                    return Task.FromResult<object>(fail);
                // With no failure, the location is taken to be non-null.
                var instance = loc!;
                // isolated uses the same comparison as lorvara_list_instances. Keep the two in step or
                // they will disagree for the same instance.
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", instance.Name),
                    ("instanceDirectory", instance.InstanceDirectory),
                    ("gameRoot", instance.GameRoot),
                    ("isolated", string.Equals(
                        System.IO.Path.GetFullPath(instance.InstanceDirectory).TrimEnd('\\'),
                        System.IO.Path.GetFullPath(instance.GameRoot).TrimEnd('\\'),
                        System.StringComparison.OrdinalIgnoreCase)),
                    ("mcVersion", instance.McVersion),
                    ("loader", instance.Loader),
                    ("loaderVersion", instance.LoaderVersion),
                    ("javaPath", instance.JavaPath),
                    ("ramMb", instance.RamMb),
                    ("javaRecommended", InstanceAnalyzer.RecommendedJavaMajor(instance.McVersion)),
                    ("directories", new Dictionary<string, object?>
                    {
                        ["mods"] = DescribeDirectory(ModDirectoryScanner.Mods(instance), countArchives: true),
                        ["resourcepacks"] = DescribeDirectory(ModDirectoryScanner.ResourcePacks(instance), countArchives: false),
                        ["shaderpacks"] = DescribeDirectory(ModDirectoryScanner.ShaderPacks(instance), countArchives: false),
                        ["saves"] = DescribeDirectory(ModDirectoryScanner.Saves(instance), countArchives: false),
                        ["config"] = DescribeDirectory(ModDirectoryScanner.Config(instance), countArchives: false),
                        ["logs"] = DescribeDirectory(ModDirectoryScanner.Logs(instance), countArchives: false),
                        ["crash-reports"] = DescribeDirectory(ModDirectoryScanner.CrashReports(instance), countArchives: false)
                    })));
            }
        });

        catalog.Tools.Register(new()
        {
            Name = "lorvara_list_directory",
            Title = "浏览实例目录",
            Description =
                "列出实例目录下某个子目录的内容（只读）。\n\n" +
                "常用 area 取值：mods、resourcepacks、shaderpacks、saves、config、logs、crash-reports。\n" +
                "也可以传 area=\"\" 看游戏根目录下都有什么，用来确认目录结构。\n" +
                "和 lorvara_list_mods 的区别：这个只看文件名和大小，不解析 jar 内容，速度快、适用于任何目录。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("area", "子目录名，相对游戏根目录。留空表示游戏根目录本身。")
                .Bool("recursive", "是否递归子目录，默认只列一层。")
                .Int("limit", "最多返回多少条，默认 200。", false, 1, 2000)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var (loc, fail) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (fail != null)
                    return Task.FromResult<object>(fail);
                var instance = loc!;
                // An omitted area defaults to empty, which selects the game root.
                var area = args.Str("area", "");
                string? dir;
                if (string.IsNullOrWhiteSpace(area))
                    dir = instance.GameRoot;
                else
                {
                    // ResolveUnder returns null for an area that escapes the game root, for
                    // example "../other". Such an area is rejected before anything on disk is
                    // touched.
                    dir = McpPath.ResolveUnder(instance.GameRoot, area);
                    if (dir == null)
                        return Task.FromResult<object>(McpResults.Error(
                            $"路径「{area}」超出了游戏目录范围，已拒绝。", "area 必须是游戏根目录下的相对路径。"));
                }
                // Existence is checked only after containment, so the error never names a path
                // outside the game root.
                if (!System.IO.Directory.Exists(dir))
                    return Task.FromResult<object>(McpResults.Error(
                        $"目录不存在：{dir}", "先用 lorvara_instance_info 看这个实例有哪些目录。"));

                // The limit is clamped here as well as in the schema, so any value that gets
                // through is pulled into range: 5000 becomes 2000 and 0 becomes 1.
                var limit = System.Math.Clamp(args.Int("limit", 200), 1, 2000);
                var opt = args.Bool("recursive") ? System.IO.SearchOption.AllDirectories : System.IO.SearchOption.TopDirectoryOnly;

                var entries = new System.Collections.Generic.List<System.Collections.Generic.Dictionary<string, object?>>();
                try
                {
                    // Directories are added before files, so when the output is truncated the
                    // directories are kept first. Each path is relative to the game root, not to
                    // dir, so entries under area "mods" carry the mods prefix.
                    foreach (var d in System.IO.Directory.EnumerateDirectories(dir, "*", opt))
                        entries.Add(new()
                        {
                            ["name"] = System.IO.Path.GetFileName(d),
                            ["type"] = "directory",
                            ["path"] = System.IO.Path.GetRelativePath(instance.GameRoot, d)
                        });
                    // The whole enumeration is collected before the limit applies, so total is
                    // exact even for large recursive walks.
                    foreach (var f in System.IO.Directory.EnumerateFiles(dir, "*", opt))
                    {
                        var fi = new System.IO.FileInfo(f);
                        entries.Add(new()
                        {
                            ["name"] = fi.Name,
                            ["type"] = "file",
                            ["sizeBytes"] = fi.Length,
                            ["size"] = InstanceAnalyzer.FormatSize(fi.Length),
                            ["modified"] = fi.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss"),
                            ["disabled"] = ModDirectoryScanner.IsDisabled(fi.Name),
                            ["path"] = System.IO.Path.GetRelativePath(instance.GameRoot, fi.FullName)
                        });
                    }
                }
                catch (System.Exception ex)
                {
                    // Any enumeration error, such as a denied subdirectory, discards the entries
                    // already gathered and returns only the error.
                    return Task.FromResult<object>(McpResults.Error($"读取目录失败：{ex.Message}"));
                }

                // An empty area is echoed as "." for the root. returned and truncated show how far
                // total exceeds limit.
                return Task.FromResult<object>(McpResults.Ok(
                    ("area", string.IsNullOrWhiteSpace(area) ? "." : area),
                    ("directory", dir),
                    ("total", entries.Count),
                    ("returned", System.Math.Min(entries.Count, limit)),
                    ("truncated", entries.Count > limit),
                    ("entries", entries.Take(limit).ToList())));
            }
        });
    }

    /// <summary>
    /// 描述一个实例子目录：是否存在，以及有多少内容。这些目录不一定都有、有也可能是空的。
    /// </summary>
    internal static Dictionary<string, object?> DescribeDirectory(string path, bool countArchives)
    {
        // A missing directory returns only path and exists, with no count key, so callers must not
        // expect count to be present.
        var exists = System.IO.Directory.Exists(path);
        var result = new Dictionary<string, object?>
        {
            ["path"] = path,
            ["exists"] = exists
        };
        if (!exists)
            return result;
        // Archive mode counts scanned files and how many are enabled. Otherwise ScanEntries gives
        // only a total.
        if (countArchives)
        {
            var scanned = ModDirectoryScanner.Scan(path);
            result["count"] = scanned.Count;
            result["enabled"] = scanned.Count(f => f.Enabled);
        }
        else
        {
            var entries = ModDirectoryScanner.ScanEntries(path);
            result["count"] = entries.Count;
        }
        return result;
    }
}

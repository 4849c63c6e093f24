/*
 * Registers four read-only MCP tools that inspect a game instance: a full health check, a
 * mod-level conflict and dependency scan, crash log analysis, and a keyword search over installed
 * mods. Handlers resolve the target instance through McpInstanceResolver and hand back its error
 * object as the tool result when resolution fails; the crash tool skips that step when given a
 * file path. The work itself goes to InstanceAnalyzer, ModDirectoryScanner or CrashLogAnalyzer,
 * and the results are flattened into dictionaries. Every handler runs synchronously and wraps its
 * answer in an already-completed task.
 */
using System.Collections.Generic;
using System.Linq;
using System.Text.Json.Nodes;
using LORVARA.Core.Mcp.Analysis;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// mod 与实例分析类工具。这一组解决的是「游戏为什么起不来 / 打不开就崩」这类问题——
/// 用户最高频的求助场景之一。
/// </summary>
internal static class AnalysisTools
{
    /// <summary>
    /// Entry point for this group: adds the four tool definitions to catalog.Tools, so none of them
    /// exists until this has run on the catalog.
    /// </summary>
    public static void Register(McpServerCatalog catalog)
    {
        RegisterAnalyzeInstance(catalog);
        RegisterAnalyzeMods(catalog);
        RegisterAnalyzeCrash(catalog);
        RegisterFindMod(catalog);
    }

    private static void RegisterAnalyzeInstance(McpServerCatalog catalog)
    {
        // Needs only read capability; the handler reports findings and changes nothing in the
        // instance.
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_analyze_instance",
            Title = "实例体检",
            Description =
                "对实例做一次完整体检，回答「这个实例现在能不能正常启动」。\n\n" +
                "检查项：\n" +
                "- 同一个 mod 装了多份（必然崩）\n" +
                "- 加载器混装（Fabric 实例里放了 Forge mod）\n" +
                "- 前置 mod 缺失（从每个 jar 的依赖声明反推）\n" +
                "- mod 声明的 MC 版本与实例不符\n" +
                "- Java 版本是否满足 MC 版本要求\n" +
                "- 内存分配是否与 mod 数量匹配\n\n" +
                "返回里的 issues 已按严重程度排序（error → warning → info），每条都带 suggestion。" +
                "summary 是一句话结论，可以直接转述给用户。\n\n" +
                "这是排查「游戏起不来 / 起起来就崩」的第一个工具，比翻日志快得多。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // Resolve yields either an instance or a ready-made error result; the
                // null-forgiving inst! below relies on the instance being set whenever err is
                // null.
                var (inst, err) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (err != null) return System.Threading.Tasks.Task.FromResult<object?>(err);

                // The whole check lives in InstanceAnalyzer; this handler only reshapes its result
                // through ToDictionary.
                var analysis = InstanceAnalyzer.Analyze(inst!);
                return System.Threading.Tasks.Task.FromResult<object?>(ToDictionary(analysis));
            },
        });
    }

    /// <summary>
    /// Flattens an InstanceAnalysis into plain nested dictionaries, keeping Issues in the order the
    /// analyzer produced them. errorCount and warningCount match the severity strings exactly, so
    /// an issue with any other severity, such as "info", is counted in neither. modSize is the
    /// formatted text from FormatSize rather than a byte count, and each duplicate's Identity is
    /// exposed under the key "modId".
    /// </summary>
    private static Dictionary<string, object?> ToDictionary(InstanceAnalysis analysis)
    {
        return new()
        {
            ["ok"] = true,
            ["summary"] = analysis.Summary,
            ["instance"] = analysis.Instance,
            ["instanceDirectory"] = analysis.InstanceDirectory,
            ["gameRoot"] = analysis.GameRoot,
            ["mcVersion"] = analysis.McVersion,
            ["loader"] = analysis.Loader,
            ["loaderVersion"] = analysis.LoaderVersion,
            ["javaPath"] = analysis.JavaPath,
            ["ramMb"] = analysis.RamMb,
            ["stats"] = new Dictionary<string, object?>
            {
                ["modTotal"] = analysis.ModTotal,
                ["modEnabled"] = analysis.ModEnabled,
                ["modDisabled"] = analysis.ModDisabled,
                ["modSize"] = InstanceAnalyzer.FormatSize(analysis.TotalModBytes),
                ["resourcePacks"] = analysis.ResourcePackCount,
                ["saves"] = analysis.SaveCount,
                ["loaderHistogram"] = analysis.LoaderHistogram,
            },
            ["errorCount"] = analysis.Issues.Count(i => i.Severity == "error"),
            ["warningCount"] = analysis.Issues.Count(i => i.Severity == "warning"),
            ["issues"] = analysis.Issues.Select(i => new Dictionary<string, object?>
            {
                ["severity"] = i.Severity,
                ["code"] = i.Code,
                ["title"] = i.Title,
                ["detail"] = i.Detail,
                ["suggestion"] = i.Suggestion,
                ["files"] = i.Files,
            }).ToList(),
            ["duplicates"] = analysis.Duplicates.Select(d => new Dictionary<string, object?>
            {
                ["modId"] = d.Identity,
                ["files"] = d.Files,
            }).ToList(),
        };
    }

    private static void RegisterAnalyzeMods(McpServerCatalog catalog)
    {
        // Unlike lorvara_analyze_instance, this handler computes its mod checks inline from a
        // single directory scan.
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_analyze_mods",
            Title = "mod 冲突与依赖分析",
            Description =
                "只看 mod 层面的问题，不检查 Java/内存这些环境项。\n\n" +
                "输出三块：\n" +
                "- duplicates：同一个 modId 出现多份，附全部文件名\n" +
                "- missingDependencies：哪些 mod 的哪个前置没装\n" +
                "- versionMismatch：哪些 mod 声明的 MC 版本与实例不符\n\n" +
                "和 lorvara_analyze_instance 的区别：这个更聚焦，返回更短，适合在改完 mod 之后复查。" +
                "分析完可以直接按返回的文件名调 lorvara_disable_mod / lorvara_delete_mod。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Bool("includeDisabled", "是否把已禁用的 mod 也算进来，默认只看启用的。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var (inst, err) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (err != null) return System.Threading.Tasks.Task.FromResult<object?>(err);

                var loc = inst!;
                // No default is passed here, unlike lorvara_find_mod, which passes true
                // explicitly.
                var includeDisabled = args.Bool("includeDisabled");

                // 这里扫一遍就够了——几块分析共用同一份扫描结果，不重复读 jar。
                var all = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(loc), true);
                // When includeDisabled is set, considered is the very same list as all; otherwise
                // it keeps only enabled mods.
                var considered = includeDisabled ? all : all.Where(m => m.Enabled).ToList();

                // Mods with a blank Identity are left out, and grouping ignores case, so "JEI" and
                // "jei" land in one group. For example, two jars whose identity is "sodium" become
                // one entry listing both file names. versions drops empty version strings, so it
                // can be shorter than files.
                var duplicates = considered
                    .Where(m => !string.IsNullOrWhiteSpace(m.Identity))
                    .GroupBy(m => m.Identity, System.StringComparer.OrdinalIgnoreCase)
                    .Where(g => g.Count() > 1)
                    .Select(g => new Dictionary<string, object?>
                    {
                        ["modId"] = g.Key,
                        ["files"] = g.Select(m => m.FileName).ToList(),
                        ["versions"] = g.Select(m => m.Metadata?.Version ?? "")
                                        .Where(v => v.Length > 0).ToList(),
                    })
                    .ToList();

                // Every non-empty identity among the considered mods satisfies a dependency,
                // matched without regard to case. With includeDisabled false, a dependency
                // installed only as a disabled jar therefore counts as missing.
                var present = considered.Select(m => m.Identity)
                    .Where(id => id.Length > 0)
                    .ToHashSet(System.StringComparer.OrdinalIgnoreCase);

                // One entry is added per mod and per missing dependency, so three mods needing the
                // same absent library produce three entries.
                var missing = new List<Dictionary<string, object?>>();
                foreach (var mod in considered)
                {
                    // Jars without parsed metadata declare no dependencies and are skipped here;
                    // they are reported later under unreadableJars.
                    if (mod.Metadata == null) continue;
                    foreach (var dep in mod.Metadata.Depends)
                    {
                        // Keeps only the text before the first space, so a declaration such as
                        // "fabric-api >=0.90" is looked up as "fabric-api".
                        var depId = dep.Split(' ', 2)[0].Trim();
                        // Empty ids and placeholder ids from the Builtin set, such as "minecraft"
                        // or "fabricloader", are never reported as missing.
                        if (depId.Length == 0 || IsBuiltinDependency(depId)) continue;
                        if (present.Contains(depId)) continue;
                        // A mod that lists itself as a dependency is not reported.
                        if (string.Equals(depId, mod.Identity, System.StringComparison.OrdinalIgnoreCase)) continue;

                        missing.Add(new Dictionary<string, object?>
                        {
                            ["dependency"] = depId,
                            ["requiredBy"] = mod.Identity,
                            ["file"] = mod.FileName,
                        });
                    }
                }

                var versionMismatch = new List<Dictionary<string, object?>>();
                foreach (var mod in considered)
                {
                    // A check needs both sides: mods with no declared MC version are skipped.
                    if (mod.Metadata == null || mod.Metadata.McVersion.Length == 0) continue;
                    // If the instance version is unknown, no mod can be judged against it.
                    if (loc.McVersion.Length == 0) continue;
                    // InstanceAnalyzer.VersionRangeMatches decides compatibility; only mods that
                    // fail it are recorded, each with its declared range and the instance version.
                    if (InstanceAnalyzer.VersionRangeMatches(mod.Metadata.McVersion, loc.McVersion)) continue;

                    versionMismatch.Add(new Dictionary<string, object?>
                    {
                        ["file"] = mod.FileName,
                        ["modId"] = mod.Metadata.ModId,
                        ["declared"] = mod.Metadata.McVersion,
                        ["instanceVersion"] = loc.McVersion,
                    });
                }

                // 加载器不符：只报最硬的一种——实例装了 A 加载器，mod 自己声明是 B。
                var loaderMismatch = new List<Dictionary<string, object?>>();
                foreach (var mod in considered)
                {
                    if (mod.Metadata == null) continue;
                    // These loader labels mark jars that are not tied to a mod loader, so they are
                    // never reported as a loader mismatch.
                    if (mod.Metadata.Loader is "Unknown" or "Vanilla" or "ResourcePack" or "Shader")
                        continue;
                    if (loc.Loader.Length == 0) continue;
                    // See LoaderCompatible: a Quilt instance accepts Fabric mods, and otherwise
                    // the instance loader name must contain the mod's loader name.
                    if (LoaderCompatible(loc.Loader, mod.Metadata.Loader)) continue;

                    loaderMismatch.Add(new Dictionary<string, object?>
                    {
                        ["file"] = mod.FileName,
                        ["loader"] = mod.Metadata.Loader,
                        ["instanceLoader"] = loc.Loader,
                    });
                }

                // Built from all rather than considered, so a disabled jar without metadata is
                // listed even when includeDisabled is false.
                var unreadable = all.Where(m => m.Metadata == null).Select(m => m.FileName).ToList();

                // Unreadable jars do not count toward the summary. For example, 1 duplicate group
                // and 2 missing dependencies add up to a non-zero total and select the second
                // message, which prints each count.
                var summary = duplicates.Count + missing.Count + versionMismatch.Count + loaderMismatch.Count == 0
                    ? $"扫了 {considered.Count} 个 mod，没有发现重复、缺失依赖或版本不匹配。"
                    : $"发现 {duplicates.Count} 组重复、{missing.Count} 条缺失依赖、{versionMismatch.Count} 个版本不符、{loaderMismatch.Count} 个加载器不符。";

                // note is null when every jar was read; it is filled only when unreadableJars has
                // entries.
                return System.Threading.Tasks.Task.FromResult<object?>(McpResults.Ok(
                    ("instance", loc.Name),
                    ("summary", summary),
                    ("modCount", considered.Count),
                    ("duplicates", duplicates),
                    ("missingDependencies", missing),
                    ("versionMismatch", versionMismatch),
                    ("loaderMismatch", loaderMismatch),
                    ("unreadableJars", unreadable),
                    ("note", unreadable.Count > 0
                        ? "unreadableJars 里的文件没解析出元数据，可能是加密过的 jar、或者根本不是 mod。"
                        : null)));
            },
        });
    }

    private static void RegisterAnalyzeCrash(McpServerCatalog catalog)
    {
        // This tool reads a single log, either one passed in by path or the one CrashLogAnalyzer
        // finds for the instance.
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_analyze_crash",
            Title = "分析崩溃日志",
            Description =
                "读最近一次崩溃报告（优先 crash-reports，其次 logs/latest.log），按已知模式给出结论。\n\n" +
                "能识别：mod 重复、前置缺失、类/方法找不到（版本不匹配）、内存不足、显卡驱动问题、" +
                "本地库不匹配、Mixin 冲突、版本 jar 损坏、栈溢出保护终止。\n\n" +
                "返回里的 hints 按严重程度排序，每条带 suggestion；suspectMods 是从堆栈里猜出来的可疑 mod 包名，" +
                "可以作为二分排查的起点。tail 是日志最后 40 行，匹配不到已知模式时用它兜底。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("file", "直接指定一个日志文件路径（crash-report 或 latest.log）。传了就忽略 instance。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // Declared outside the branches so that the file branch and the instance branch
                // both assign it before the shared result below.
                CrashReport? report;
                var file = args.Str("file");
                // An explicit file takes precedence, and the instance argument is then ignored
                // entirely.
                if (!string.IsNullOrWhiteSpace(file))
                {
                    // The existence check comes first so that a bad path returns a clear error
                    // instead of reaching the analyzer.
                    if (!System.IO.File.Exists(file))
                        return System.Threading.Tasks.Task.FromResult<object?>(
                            McpResults.Error($"文件不存在：{file}"));
                    // The file name alone is passed as the second argument, used as the source
                    // label.
                    report = CrashLogAnalyzer.AnalyzeFile(file, System.IO.Path.GetFileName(file));
                }
                else
                {
                    var (inst, err) = McpInstanceResolver.Resolve(args.Str("instance"));
                    if (err != null) return System.Threading.Tasks.Task.FromResult<object?>(err);

                    // When AnalyzeInstance returns null, the handler answers with an error and a
                    // hint to launch the game first.
                    report = CrashLogAnalyzer.AnalyzeInstance(inst!);
                    if (report == null)
                        return System.Threading.Tasks.Task.FromResult<object?>(
                            McpResults.Error("这个实例下没有找到崩溃报告，也没有 latest.log。",
                                hint: "可能游戏还没启动过。先 lorvara_launch_game，然后再来分析。"));
                }

                // hints are flattened to severity, title, detail and suggestion; the other report
                // fields are passed through as they are.
                return System.Threading.Tasks.Task.FromResult<object?>(McpResults.Ok(
                    ("summary", report.Summary),
                    ("source", report.Source),
                    ("sourcePath", report.SourcePath),
                    ("description", report.Description),
                    ("exceptionType", report.ExceptionType),
                    ("exceptionMessage", report.ExceptionMessage),
                    ("causes", report.Causes),
                    ("suspectMods", report.SuspectMods),
                    ("stackHighlights", report.StackHighlights),
                    ("hints", report.Hints.Select(h => new Dictionary<string, object?>
                    {
                        ["severity"] = h.Severity,
                        ["title"] = h.Title,
                        ["detail"] = h.Detail,
                        ["suggestion"] = h.Suggestion,
                    }).ToList()),
                    ("tail", report.Tail)));
            },
        });
    }

    private static void RegisterFindMod(McpServerCatalog catalog)
    {
        // Matches only file names and parsed metadata text; the code inside the jars is never
        // read.
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_find_mod",
            Title = "搜索 mod",
            Description =
                "按关键词在实例的 mod 里搜索，匹配文件名、modId、显示名、描述。\n\n" +
                "回答「我装没装 XX」「哪个 mod 提供了 YY 功能」这类问题时用。\n" +
                "只搜文件名和元数据，不读 mod 里的代码。",
            InputSchema = new McpParams()
                .Str("query", "关键词，不区分大小写。", true)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Bool("includeDisabled", "是否搜已禁用的 mod，默认搜。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // Trimming before the length check means a query of only whitespace is rejected as
                // missing.
                var query = args.Str("query", "").Trim();
                if (query.Length == 0)
                    return System.Threading.Tasks.Task.FromResult<object?>(McpResults.Error("缺少 query 参数。"));

                var (inst, err) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (err != null) return System.Threading.Tasks.Task.FromResult<object?>(err);

                var loc = inst!;
                // Defaults to true here, so disabled mods are searched unless the caller turns
                // this off.
                var includeDisabled = args.Bool("includeDisabled", true);

                var all = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(loc), true);
                var considered = includeDisabled ? all : all.Where(m => m.Enabled).ToList();

                // A mod matches if any of four fields contains the query, ignoring case; for
                // example "sod" matches "sodium-fabric.jar". A jar without metadata can match only
                // on its file name.
                var matches = considered
                    .Where(m => m.FileName.Contains(query, System.StringComparison.OrdinalIgnoreCase)
                                || (m.Metadata?.ModId.Contains(query, System.StringComparison.OrdinalIgnoreCase) ?? false)
                                || (m.Metadata?.Name.Contains(query, System.StringComparison.OrdinalIgnoreCase) ?? false)
                                || (m.Metadata?.Description.Contains(query, System.StringComparison.OrdinalIgnoreCase) ?? false))
                    .Select(m => new Dictionary<string, object?>
                    {
                        ["fileName"] = m.FileName,
                        ["enabled"] = m.Enabled,
                        ["modId"] = m.Metadata?.ModId ?? "",
                        ["name"] = m.Metadata?.Name ?? "",
                        ["version"] = m.Metadata?.Version ?? "",
                        ["description"] = Truncate(m.Metadata?.Description ?? "", 160),
                    })
                    .ToList();

                return System.Threading.Tasks.Task.FromResult<object?>(McpResults.Ok(
                    ("instance", loc.Name),
                    ("query", query),
                    ("count", matches.Count),
                    ("matches", matches)));
            },
        });
    }

    /// <summary>mod 列表里常见的「占位」依赖，不是真的要装的 mod。</summary>
    private static readonly HashSet<string> Builtin = new(System.StringComparer.OrdinalIgnoreCase)
    {
        "minecraft", "java", "forge", "neoforge", "fabricloader", "fabric-loader", "fabric",
        "quilt_loader", "quilt", "liteloader", "optifine", "mcp", "javafml", "lowcodefml",
        "mixinextras", "mixinextras-fabric", "modmenu",
    };

    /// <summary>
    /// Membership ignores case through the set's comparer, so "Minecraft" and "minecraft" both
    /// count as placeholders.
    /// </summary>
    private static bool IsBuiltinDependency(string id) => Builtin.Contains(id);

    /// <summary>
    /// 实例装的是 Quilt 时，Fabric mod 也能加载。反过来不行——纯 Fabric 实例不会装 Quilt API。
    /// </summary>
    private static bool LoaderCompatible(string instanceLoader, string modLoader)
    {
        // Only this direction is special-cased: a Quilt instance with a Fabric mod. A Quilt mod on
        // a Fabric instance falls through to the check below and fails.
        if (instanceLoader.Contains("Quilt", System.StringComparison.OrdinalIgnoreCase) &&
            modLoader.Equals("Fabric", System.StringComparison.OrdinalIgnoreCase))
            return true;

        // Substring containment, ignoring case: for example, an instance loader "NeoForge" with a
        // mod loader "Forge" returns true, because "NeoForge" contains "Forge".
        return instanceLoader.Contains(modLoader, System.StringComparison.OrdinalIgnoreCase);
    }

    /// <summary>
    /// Keeps the first max characters and appends "…", so the result can be max+1 characters long;
    /// a 200-character description becomes 160 characters plus the ellipsis.
    /// </summary>
    private static string Truncate(string text, int max) =>
        text.Length <= max ? text : text[..max] + "…";
}

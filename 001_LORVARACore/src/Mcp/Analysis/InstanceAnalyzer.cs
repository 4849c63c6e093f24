/*
 * Builds a health report for one game instance. It scans the instance's mods folder through
 * ModDirectoryScanner and splits the entries into enabled and disabled. It then runs separate
 * checks for duplicates, loader mismatch, missing dependencies, declared Minecraft version,
 * memory, disk size, disabled count and Java version. Each check appends AnalysisIssue records to
 * one shared list. That list is ordered error, warning, info and packed into an InstanceAnalysis
 * together with counts, the loader histogram and a one-line summary. The version and size helpers
 * are public and work on plain strings.
 */
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace LORVARA.Core.Mcp.Analysis;

public static class InstanceAnalyzer
{
    /// <summary>
    /// Dependency ids the missing-dependency check never reports, matched case-insensitively
    /// against the first word of each declared dependency.
    /// </summary>
    private static readonly HashSet<string> BuiltinDependencies = new(StringComparer.OrdinalIgnoreCase)
    {
        "minecraft", "java", "forge", "neoforge", "fabricloader", "fabric-loader",
        "fabric", "quilt_loader", "quilt", "liteloader", "optifine", "mcp", "javafml",
        "lowcodefml", "mixinextras", "mixinextras-fabric", "modmenu"
    };

    /// <summary>
    /// Reads the mods, resource pack and saves folders and the fields of location, and changes
    /// nothing on disk. The checks do not feed each other, so one can be added or removed without
    /// touching the rest.
    /// </summary>
    public static InstanceAnalysis Analyze(InstanceLocation location)
    {
        var modsDir = ModDirectoryScanner.Mods(location);
        // Scan returns an empty list for a missing folder, so every mod check below then finds
        // nothing and only the mods-directory-missing note is raised.
        var all = ModDirectoryScanner.Scan(modsDir);
        var issues = new List<AnalysisIssue>();
        var duplicates = new List<DuplicateGroup>();

        // Only enabled mods take part in the duplicate, loader, dependency and version checks.
        // Disabled files still count toward the size total and the disabled-count note.
        var enabled = all.Where(m => m.Enabled).ToList();
        var disabled = all.Where(m => !m.Enabled).ToList();

        if (!Directory.Exists(modsDir))
        {
            issues.Add(new AnalysisIssue
            {
                Severity = "info",
                Code = "mods-directory-missing",
                Title = "没有 mods 目录",
                Detail = $"该实例下不存在 {modsDir}，说明它是纯原版实例，或者 mod 装在别的实例目录里。",
                Suggestion = "如果这个实例本该有 mod，检查「版本隔离」设置——开了隔离时 mods 在实例目录内，没开时在 .minecraft 根目录下。"
            });
        }

        // ---- 重复 mod ----
        foreach (var group in enabled.GroupBy(m => m.Identity, StringComparer.OrdinalIgnoreCase))
        {
            // Groups use Identity compared case-insensitively, so 'JEI' and 'jei' fall together. A
            // group of one is not a duplicate, and two or more give one DuplicateGroup plus one
            // error listing every file name.
            if (group.Count() <= 1) continue;
            duplicates.Add(new DuplicateGroup(group.Key, group.Select(m => m.FileName).ToList(), true));
            issues.Add(new AnalysisIssue
            {
                Severity = "error",
                Code = "duplicate-mod",
                Title = $"mod「{group.Key}」存在 {group.Count()} 份，游戏一定会崩",
                Detail = "同一个 modId 被加载两次会抛 DuplicateModsFoundException（Fabric）或直接导致 mod 注册表冲突（Forge）。",
                Files = group.Select(m => m.FileName).ToList(),
                Suggestion = "只保留其中一份：通常是版本号更高的那个。其余用 lorvara_disable_mod 或 lorvara_delete_mod 处理。"
            });
        }

        // ---- 加载器不匹配 ----
        var histogram = enabled
            .Where(m => m.Metadata != null && m.Metadata.Loader is not "Unknown" and not "Vanilla")
            .GroupBy(m => m.Metadata!.Loader)
            .ToDictionary(g => g.Key, g => g.Count());

        // The histogram counts enabled mods per metadata loader, leaving out mods without metadata
        // and those tagged Unknown or Vanilla. An empty histogram or an empty instance loader
        // string skips this check.
        var instanceLoader = location.Loader;
        if (histogram.Count > 0 && instanceLoader.Length > 0)
        {
            // NormalizeLoader turns a string such as 'NeoForge 21.1' into 'NeoForge'. That result
            // is compared with the histogram keys by ordinal, case-sensitive equality.
            var expected = NormalizeLoader(instanceLoader);
            // A key is foreign when it differs from the expected loader and IsLoaderCompatible
            // rejects it. For a Quilt instance with 5 Fabric and 2 Forge mods, only the Forge
            // entry remains.
            var foreign = histogram.Where(kv => kv.Key != expected && !IsLoaderCompatible(expected, kv.Key)).ToList();
            if (foreign.Count > 0)
            {
                // One error covers all foreign loaders: the title gives each loader's count, and
                // Files holds at most the first 20 affected file names.
                issues.Add(new AnalysisIssue
                {
                    Severity = "error",
                    Code = "loader-mismatch",
                    Title = $"实例是 {instanceLoader}，但装了 {string.Join("、", foreign.Select(f => $"{f.Value} 个 {f.Key} mod"))}",
                    Detail = "不同加载器的 mod 互不兼容，游戏会在 mod 加载阶段直接报错退出。",
                    Files = enabled.Where(m => m.Metadata != null && foreign.Any(f => f.Key == m.Metadata.Loader))
                        .Select(m => m.FileName).Take(20).ToList(),
                    Suggestion = "把不匹配的 mod 禁用掉，或者换一个对应加载器的版本重新下载。"
                });
            }
        }

        // ---- 缺失依赖：被依赖的 mod 没装或没启用 ----
        var installedIds = enabled.Select(m => m.Identity).Where(id => id.Length > 0)
            .ToHashSet(StringComparer.OrdinalIgnoreCase);
        // Pairs of (dependent mod Identity, required id) are gathered first, so a library needed
        // by many mods gives a single warning after grouping.
        var missingDeps = new List<(string Owner, string Dep)>();
        foreach (var mod in enabled)
        {
            if (mod.Metadata == null) continue;
            foreach (var dep in mod.Metadata.Depends)
            {
                // Only the first space-separated word is kept, so an entry like 'sodium >=0.5' is
                // looked up as 'sodium'.
                var needId = dep.Split(' ')[0].Trim();
                // Empty ids, built-in ids, ids provided by any enabled mod and a mod's dependency
                // on itself are all skipped before a pair is recorded.
                if (needId.Length == 0 || BuiltinDependencies.Contains(needId)) continue;
                if (installedIds.Contains(needId)) continue;
                if (string.Equals(needId, mod.Identity, StringComparison.OrdinalIgnoreCase)) continue;
                missingDeps.Add((mod.Identity, needId));
            }
        }
        foreach (var group in missingDeps.GroupBy(x => x.Dep, StringComparer.OrdinalIgnoreCase))
        {
            // Owners are de-duplicated with default case-sensitive equality, and the Detail names
            // at most 10 of them.
            var owners = group.Select(x => x.Owner).Distinct().ToList();
            issues.Add(new AnalysisIssue
            {
                Severity = "warning",
                Code = "missing-dependency",
                Title = $"缺少依赖「{group.Key}」，有 {owners.Count} 个 mod 需要它",
                Detail = $"依赖它的 mod：{string.Join("、", owners.Take(10))}",
                Suggestion = $"在下载页搜索 {group.Key} 并装到同一个实例。装好后再跑一次体检确认。"
            });
        }

        // ---- mod 声明的 MC 版本与实例不符 ----
        var declaredMismatch = new List<string>();
        // A mod without a declared version, or an instance without a version, is not judged.
        // VersionRangeMatches decides for the rest.
        foreach (var mod in enabled)
        {
            var declared = mod.Metadata?.McVersion ?? "";
            if (declared.Length == 0 || location.McVersion.Length == 0) continue;
            // Each mismatch is stored as the file name plus its declared text, and the warning
            // lists at most 20 of these.
            if (!VersionRangeMatches(declared, location.McVersion)) declaredMismatch.Add($"{mod.FileName}（声明 {declared}）");
        }
        if (declaredMismatch.Count > 0)
        {
            issues.Add(new AnalysisIssue
            {
                Severity = "warning",
                Code = "mc-version-mismatch",
                Title = $"{declaredMismatch.Count} 个 mod 声明的 MC 版本与实例（{location.McVersion}）不符",
                Detail = "版本不符的 mod 可能加载失败，也可能加载成功但在运行时随机报错，这类问题最难查，建议先排除。",
                Files = declaredMismatch.Take(20).ToList(),
                Suggestion = "确认这些 mod 是否真的有对应版本；没有的话先禁用。"
            });
        }

        // ---- 内存与磁盘 ----
        var modsTotal = all.Sum(m => m.SizeBytes);
        // Needs both 120 or more enabled mods and a RamMb from 1 to 6143. A RamMb of zero or less
        // never raises this note.
        if (enabled.Count >= 120 && location.RamMb is > 0 and < 6144)
        {
            issues.Add(new AnalysisIssue
            {
                Severity = "info",
                Code = "ram-might-be-low",
                Title = $"启用了 {enabled.Count} 个 mod，但只分配了 {location.RamMb} MB 内存",
                Detail = "大型整合包在 120 个 mod 以上时，4 GB 以下很容易在生成世界或切换维度时 OOM。",
                Suggestion = "把内存调到 6144~8192 MB 试试；如果本来就有 16 GB 以上物理内存，8 GB 更稳。"
            });
        }
        // The total sums every scanned file, disabled ones included, and the note appears above 3
        // GiB (3,221,225,472 bytes).
        if (modsTotal > 3L * 1024 * 1024 * 1024)
        {
            issues.Add(new AnalysisIssue
            {
                Severity = "info",
                Code = "mods-are-huge",
                Title = $"mods 目录占用 {FormatSize(modsTotal)}",
                Detail = "体积过大通常是整合包自带的资源类 mod（材质、音效、结构）导致的，启动时会明显变慢。",
                Suggestion = "确认这些大体积 mod 都是必需的；不需要的可以禁用。"
            });
        }
        // Raised only when at least one mod is disabled and the disabled ones are at least as many
        // as the enabled ones: 10 against 10 counts, while 0 against 0 does not.
        if (disabled.Count > 0 && disabled.Count >= enabled.Count)
        {
            issues.Add(new AnalysisIssue
            {
                Severity = "info",
                Code = "many-disabled-mods",
                Title = $"有 {disabled.Count} 个 mod 处于禁用状态，比启用的还多",
                Detail = "长期禁用的 mod 会一直占磁盘，也容易在下次整理时搞混版本。",
                Suggestion = "确认不需要的可以直接删除；只是暂时排查的留着无妨。"
            });
        }

        // ---- Java 配置 ----
        var javaIssue = CheckJava(location);
        if (javaIssue != null) issues.Add(javaIssue);

        // Unknown severity text falls to rank 3. OrderBy is stable, so issues of equal rank keep
        // the order in which the checks added them.
        var order = new Dictionary<string, int> { ["error"] = 0, ["warning"] = 1, ["info"] = 2 };
        var sorted = issues.OrderBy(i => order.GetValueOrDefault(i.Severity, 3)).ToList();
        var errors = sorted.Count(i => i.Severity == "error");
        var warnings = sorted.Count(i => i.Severity == "warning");

        // Resource packs count every file and folder in resourcepacks, while saves count only
        // folders. The summary mentions errors first, then warnings, else reports a clean
        // instance.
        return new InstanceAnalysis
        {
            Instance = location.Name,
            InstanceDirectory = location.InstanceDirectory,
            GameRoot = location.GameRoot,
            McVersion = location.McVersion,
            Loader = location.Loader,
            LoaderVersion = location.LoaderVersion,
            JavaPath = location.JavaPath,
            RamMb = location.RamMb,
            ModTotal = all.Count,
            ModEnabled = enabled.Count,
            ModDisabled = disabled.Count,
            ResourcePackCount = ModDirectoryScanner.ScanEntries(ModDirectoryScanner.ResourcePacks(location)).Count,
            SaveCount = ModDirectoryScanner.ScanEntries(ModDirectoryScanner.Saves(location)).Count(x => x.IsDirectory),
            TotalModBytes = modsTotal,
            Issues = sorted,
            Duplicates = duplicates,
            LoaderHistogram = histogram,
            Summary = errors > 0
                ? $"发现 {errors} 个会导致启动失败的问题，{warnings} 个警告。先处理 error 级的。"
                : warnings > 0
                    ? $"没有致命问题，但有 {warnings} 个警告需要留意。"
                    : "没发现明显问题，实例结构看起来是健康的。"
        };
    }

    /// <summary>
    /// Returns an error only when both the required and the actual Java major version can be read
    /// and the actual one is lower; any unreadable value gives null. For MC 1.20.4 and a path
    /// containing 'jdk-11', 17 is required and 11 found, so the issue is raised.
    /// </summary>
    private static AnalysisIssue? CheckJava(InstanceLocation location)
    {
        if (string.IsNullOrWhiteSpace(location.JavaPath)) return null;
        var mcMajor = location.McVersion.Length == 0 ? 0 : RecommendedJavaMajor(location.McVersion);
        if (mcMajor == 0) return null;
        var actualMajor = ParseJavaMajorFromPath(location.JavaPath);
        if (actualMajor == 0) return null;          // 读不出版本就不下判断
        if (actualMajor >= mcMajor) return null;

        return new AnalysisIssue
        {
            Severity = "error",
            Code = "java-too-old",
            Title = $"Java 版本过低：实例用的是 Java {actualMajor}，MC {location.McVersion} 至少需要 Java {mcMajor}",
            Detail = $"当前 Java 路径：{location.JavaPath}",
            Suggestion = $"在「设置 → Java」里换一个 Java {mcMajor} 或更高的运行时。"
        };
    }

    /// 按 MC 版本推荐的最低 Java 主版本号。
    public static int RecommendedJavaMajor(string mcVersion)
    {
        // Only versions shaped 1.minor or 1.minor.patch are recognised. A name like '24w10a'
        // splits into one part and yields 0, which turns the Java check off.
        var parts = mcVersion.Split('.');
        if (parts.Length < 2 || !int.TryParse(parts[0], out var major) || major != 1) return 0;
        if (!int.TryParse(parts[1], out var minor)) return 0;
        // A third part that is not a plain number counts as patch 0, so '1.20.1-rc1' is read as
        // 1.20.0.
        int patch = parts.Length > 2 && int.TryParse(parts[2], out var p) ? p : 0;

        // 数字是「Java 至少需要到哪个主版本」——低于它的会直接报 UnsupportedClassVersionError。
        if (minor >= 21) return 21;
        // Tests run from newest down, so each later test only sees older minors: 1.21.1 gives 21,
        // 1.20.6 gives 21, 1.19.2 gives 17 and 1.12.2 gives 8.
        if (minor == 20 && patch >= 5) return 21;   // 1.20.5 开始改用 Java 21
        if (minor >= 18) return 17;                 // 1.18~1.20.4 要 17
        if (minor == 17) return 16;                 // 1.17 要 16
        return 8;                                   // 1.16 及以下按 8 给建议
    }

    /// 从 Java 路径里推断主版本号。Java 9 之前的版本号是 1.8 这种写法，要折算。
    public static int ParseJavaMajorFromPath(string javaPath)
    {
        // Three patterns are tried in turn and the first that applies decides. A result of 0 means
        // no version could be read.
        if (string.IsNullOrWhiteSpace(javaPath)) return 0;

        // 先试 Java 8 及以前的 1.x 写法
        var legacyMatch = Regex.Match(javaPath, @"(?:jdk|jre|java)[-_]?1\.(\d+)", RegexOptions.IgnoreCase);
        // Catches pre-9 names like 'jdk1.8.0_301', giving 8. A 1.x number above 8 is not accepted
        // here and falls through.
        if (legacyMatch.Success && int.TryParse(legacyMatch.Groups[1].Value, out var legacy) && legacy <= 8)
            return legacy;

        // Java 9+ 的主版本号是目录名的一部分，也可能出现在 /java-17/ 这种路径里
        var modernMatch = Regex.Match(javaPath, @"(?:jdk|jre|java)[-_]?(\d+)", RegexOptions.IgnoreCase);
        // Takes the first jdk, jre or java followed by digits, so 'Java\jdk-17\bin' gives 17. A
        // match outside 5 to 30 returns 0 at once, without trying the bare-number pattern.
        if (modernMatch.Success && int.TryParse(modernMatch.Groups[1].Value, out var modern))
            return modern is >= 5 and <= 30 ? modern : 0;

        // 目录名里没版本号的情况：/jdk/bin/java 这种，只能在路径里找独立的版本数字
        var bareMatch = Regex.Match(javaPath, @"\b(1[789]|2[0-9])\b");
        // Handles paths like '/usr/lib/jvm/temurin-21/bin/java' by taking a standalone 17 to 29
        // between non-word characters. Versions 8 and 16 cannot be found this way.
        return bareMatch.Success && int.TryParse(bareMatch.Groups[1].Value, out var bareMajor) ? bareMajor : 0;
    }

    /// <summary>
    /// Containment is tested in a fixed order, and NeoForge must come before Forge because
    /// 'NeoForge' also contains 'Forge'. Strings matching none of the names come back unchanged.
    /// </summary>
    private static string NormalizeLoader(string loader)
    {
        if (loader.Contains("NeoForge", StringComparison.OrdinalIgnoreCase)) return "NeoForge";
        if (loader.Contains("Forge", StringComparison.OrdinalIgnoreCase)) return "Forge";
        if (loader.Contains("Quilt", StringComparison.OrdinalIgnoreCase)) return "Quilt";
        if (loader.Contains("Fabric", StringComparison.OrdinalIgnoreCase)) return "Fabric";
        if (loader.Contains("LiteLoader", StringComparison.OrdinalIgnoreCase)) return "LiteLoader";
        return loader;
    }

    /// <summary>
    /// Called only for histogram keys that differ from the expected loader. Returning true keeps
    /// that key out of the mismatch error.
    /// </summary>
    private static bool IsLoaderCompatible(string instanceLoader, string modLoader)
    {
        // Quilt 实例能加载 Fabric mod（Quilt 兼容层），反过来不行
        if (instanceLoader == "Quilt" && modLoader == "Fabric") return true;
        // RP/光影包放在 mods 里会被归到 Unknown 或 ResourcePack，不当成加载器错配
        if (modLoader is "ResourcePack" or "Shader" or "Vanilla") return true;
        return false;
    }

    /// mcmod.info 里的 mcversion 常写成「1.20|1.20.1|1.20.2」或「[1.20,1.21)」这种范围。
    /// 真实版本只要命中其中任意一段就算匹配。
    public static bool VersionRangeMatches(string declared, string actual)
    {
        // Empty input on either side counts as a match, as does declared text with no 1.x version
        // in it.
        if (declared.Length == 0 || actual.Length == 0) return true;

        // 把所有形如 1.19.2 / 1.20 的片段抓出来，只要和实例版本前两段一致就算匹配
        var candidates = Regex.Matches(declared, @"\b1\.\d{1,2}(?:\.\d{1,2})?\b")
            .Select(m => m.Value).ToList();
        if (candidates.Count == 0) return true;            // 读不出来就不乱报

        foreach (var c in candidates)
        {
            // A candidate matches when it equals the actual version, when a two-part candidate
            // prefixes the actual ('1.20' for '1.20.1'), or the reverse. So '[1.20,1.21)' matches
            // 1.20.4 through its '1.20' candidate.
            if (string.Equals(c, actual, StringComparison.OrdinalIgnoreCase)) return true;
            if (c.Count(ch => ch == '.') == 1 && actual.StartsWith(c + ".", StringComparison.OrdinalIgnoreCase)) return true;
            if (actual.Count(ch => ch == '.') == 1 && c.StartsWith(actual + ".", StringComparison.OrdinalIgnoreCase)) return true;
        }
        return false;
    }

    /// <summary>
    /// Uses 1024-based units, with up to two decimals for GB and one for MB and KB. 1536 bytes
    /// gives '1.5 KB' and 3,500,000,000 bytes gives '3.26 GB'.
    /// </summary>
    public static string FormatSize(long bytes)
    {
        if (bytes >= 1024L * 1024 * 1024) return $"{bytes / 1024.0 / 1024 / 1024:0.##} GB";
        if (bytes >= 1024L * 1024) return $"{bytes / 1024.0 / 1024:0.#} MB";
        if (bytes >= 1024) return $"{bytes / 1024.0:0.#} KB";
        return $"{bytes} B";
    }
}

/*
 * Registers MCP tools that inspect and rearrange an instance's mods, resource packs, shader packs
 * and saves. Every handler follows the same path: it resolves the instance through
 * McpInstanceResolver and returns that error object unchanged if one is set. Otherwise it scans
 * the relevant directory through ModDirectoryScanner and shapes the answer with McpResults. The
 * tools that act on a single mod (info, disable, enable, move, delete) all find their file with
 * FindMod over a scan that skips metadata. A caller can therefore name a mod with or without its
 * disabled suffix, or by a fragment that matches only one file. Handlers do their work
 * synchronously and wrap the result in a completed task; rename, move and delete failures are
 * caught and returned as error results.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using LORVARA.Core.Mcp.Analysis;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// mod 与资源包的查看和整理工具。
/// </summary>
internal static class ModTools
{
    /// <summary>
    /// Soft-deleted mods go under the game root in LORVARA/McpTrash/&lt;timestamp&gt;/.
    /// </summary>
    private const string TrashFolderName = "McpTrash";

    /// <summary>
    /// Adds this group's tools to the catalog's tool registry; RegisterToggle runs twice, so one
    /// parameterized definition produces both the disable and the enable tool.
    /// </summary>
    public static void Register(McpServerCatalog catalog)
    {
        RegisterListMods(catalog);
        RegisterModInfo(catalog);
        RegisterToggle(catalog, disable: true);
        RegisterToggle(catalog, disable: false);
        RegisterMoveMod(catalog);
        RegisterDeleteMod(catalog);
        RegisterListResourcePacks(catalog);
        RegisterListSaves(catalog);
    }

    private static void RegisterListMods(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_list_mods",
            Title = "列出 mod",
            Description = "列出实例 mods 目录里的所有 mod，默认包含已禁用的。\n\n"
                + "每条带：文件名、是否启用、大小、modId、显示名、版本、加载器、声明的 MC 版本、依赖。\n"
                + "整理 mod 的第一步永远是这里——先看清有什么，再决定动哪个。\n\n"
                + "注意：mod 的启用/禁用是靠文件名后缀 `.disabled` 实现的，返回里的 enabled 字段已经帮你判断好了。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Bool("includeDisabled", "是否包含已禁用的 mod，默认包含。")
                .Bool("readMetadata", "是否打开 jar 读元数据（modId/版本/依赖）。关掉只列文件名，速度快很多。")
                .Str("filter", "按关键词过滤，匹配文件名、modId 或显示名。")
                .Int("limit", "最多返回多少条，默认 300。", min: 1, max: 5000)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                // Error and Location are treated as exclusive: when Error is null, Location is
                // dereferenced with the null-forgiving operator, so the resolver must fill one or
                // the other.
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                // Both flags default to true, so a call without arguments lists disabled mods too
                // and opens every jar, which the readMetadata description calls much slower.
                var includeDisabled = args.Bool("includeDisabled", true);
                var readMetadata = args.Bool("readMetadata", true);
                var filter = args.Str("filter", "");
                // Clamped again even though the schema declares 1 to 5000, so a value that gets
                // past schema validation, such as 0 or 99999, becomes 1 or 5000.
                var limit = Math.Clamp(args.Int("limit", 300), 1, 5000);

                var modsDirectory = ModDirectoryScanner.Mods(location);
                var all = ModDirectoryScanner.Scan(modsDirectory, readMetadata);

                // Filtering replaces the all list itself, so total, the enabled and disabled
                // counts, and duplicate detection below all describe the filtered set, not the
                // whole directory.
                if (!includeDisabled)
                {
                    all = all.Where(m => m.Enabled).ToList();
                }
                // A null Metadata counts as no match on modId or name, so an entry without
                // metadata can only match by its file name.
                if (!string.IsNullOrWhiteSpace(filter))
                {
                    all = all.Where(m =>
                        m.FileName.Contains(filter, StringComparison.OrdinalIgnoreCase)
                        || (m.Metadata?.ModId.Contains(filter, StringComparison.OrdinalIgnoreCase) ?? false)
                        || (m.Metadata?.Name.Contains(filter, StringComparison.OrdinalIgnoreCase) ?? false)).ToList();
                }

                // The limit applies only to the returned list: 420 matches with limit 300 return
                // 300 entries and set truncated, while total still reports 420. Missing metadata
                // fields become empty strings or an empty array, so every entry has the same keys.
                var list = all.Take(limit).Select(m => new Dictionary<string, object?>
                {
                    ["fileName"] = m.FileName,
                    ["enabled"] = m.Enabled,
                    ["size"] = InstanceAnalyzer.FormatSize(m.SizeBytes),
                    ["modified"] = m.Modified.ToString("yyyy-MM-dd HH:mm"),
                    ["modId"] = m.Metadata?.ModId ?? "",
                    ["name"] = m.Metadata?.Name ?? "",
                    ["version"] = m.Metadata?.Version ?? "",
                    ["loader"] = m.Metadata?.Loader ?? "",
                    ["mcVersion"] = m.Metadata?.McVersion ?? "",
                    ["depends"] = m.Metadata?.Depends ?? Array.Empty<string>(),
                }).ToList();

                // 同一个 modId 出现多次是最常见的「为什么游戏起不来」原因之一，
                // 直接在这里标出来，不让 Agent 自己去比对十几个条目。
                var duplicateIds = all
                    .Where(m => m.Enabled && !string.IsNullOrWhiteSpace(m.Identity))
                    .GroupBy(m => m.Identity!, StringComparer.OrdinalIgnoreCase)
                    .Where(g => g.Count() > 1)
                    .Select(g => g.Key)
                    .ToList();

                // duplicateModIds holds each Identity shared by two or more enabled entries,
                // compared case-insensitively; one enabled and one disabled copy of a mod is not
                // flagged. directoryExists lets a caller tell an empty mods folder from a missing
                // one.
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", location.Name),
                    ("directory", modsDirectory),
                    ("directoryExists", Directory.Exists(modsDirectory)),
                    ("total", all.Count),
                    ("enabled", all.Count(m => m.Enabled)),
                    ("disabled", all.Count(m => !m.Enabled)),
                    ("returned", list.Count),
                    ("truncated", all.Count > list.Count),
                    ("duplicateModIds", duplicateIds),
                    ("mods", list)));
            },
        });
    }

    private static void RegisterModInfo(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_mod_info",
            Title = "查看单个 mod 详情",
            Description = "读取单个 jar 的完整元数据：modId、显示名、版本、作者、描述、入口点、依赖、不兼容项。\n\n"
                + "用来回答「这个 mod 是干嘛的」「它需要什么前置」「它跟哪个版本冲突」这类问题。\n"
                + "fileName 可以带也可以不带 `.disabled` 后缀，两种都能匹配到。",
            InputSchema = new McpParams()
                .Str("fileName", "jar 文件名，例如 sodium-0.5.8.jar。", required: true)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                var fileName = McpPath.FileNameOnly(args.Str("fileName"));
                // The name is normalized by McpPath.FileNameOnly first, and an empty result is
                // rejected before any directory is scanned.
                if (fileName.Length == 0)
                {
                    return Task.FromResult<object>(McpResults.Error("缺少 fileName 参数。"));
                }

                // The scan skips metadata because only one jar needs it; after FindMod picks the
                // entry, ModJarReader reads just that file.
                var entries = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(location), readMetadata: false);
                var mod = FindMod(entries, fileName);
                if (mod is null)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"在 {location.Name} 的 mods 目录里找不到「{fileName}」。",
                        "用 lorvara_list_mods 看真实文件名。"));
                }

                // A null result is not treated as an error: the response still succeeds with blank
                // fields, loader set to Unknown and parsed set to false.
                var meta = ModJarReader.Read(mod.FullPath);
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", location.Name),
                    ("fileName", mod.FileName),
                    ("fullPath", mod.FullPath),
                    ("enabled", mod.Enabled),
                    ("size", InstanceAnalyzer.FormatSize(mod.SizeBytes)),
                    ("modified", mod.Modified.ToString("yyyy-MM-dd HH:mm:ss")),
                    ("modId", meta?.ModId ?? ""),
                    ("name", meta?.Name ?? ""),
                    ("version", meta?.Version ?? ""),
                    ("description", meta?.Description ?? ""),
                    ("authors", meta?.Authors ?? ""),
                    ("loader", meta?.Loader ?? "Unknown"),
                    ("mcVersion", meta?.McVersion ?? ""),
                    ("entry", meta?.Entry ?? ""),
                    ("depends", meta?.Depends ?? Array.Empty<string>()),
                    ("breaks", meta?.Breaks ?? Array.Empty<string>()),
                    ("metadataSource", meta?.Source ?? ""),
                    ("parsed", meta is not null)));
            },
        });
    }

    /// <summary>
    /// One body builds either tool; the disable flag chooses the name, title, description and the
    /// direction of the rename.
    /// </summary>
    private static void RegisterToggle(McpServerCatalog catalog, bool disable)
    {
        var name = disable ? "lorvara_disable_mod" : "lorvara_enable_mod";
        var title = disable ? "禁用 mod" : "启用 mod";

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = name,
            Title = title,
            Description = disable
                ? "禁用一个 mod：把 `xxx.jar` 重命名为 `xxx.jar.disabled`。\n\n"
                    + "只是改名，不删文件，随时可以用 lorvara_enable_mod 恢复。\n"
                    + "排查 mod 冲突时这就是最常用的操作——二分法禁用一半，看还崩不崩。\n\n"
                    + "一次只能处理一个文件；要批量禁用请多次调用，每次都在结果里确认 ok。"
                : "启用一个 mod：把 `xxx.jar.disabled` 改回 `xxx.jar`。\n\n"
                    + "如果目标文件名已经被占用（说明同一个 mod 有两份），会直接报错而不会覆盖。",
            InputSchema = new McpParams()
                .Str("fileName", "jar 文件名。禁用时可带可不带 .disabled；启用时必须指向那个已禁用的文件。", required: true)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Write,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                var fileName = McpPath.FileNameOnly(args.Str("fileName"));
                if (fileName.Length == 0)
                {
                    return Task.FromResult<object>(McpResults.Error("缺少 fileName 参数。"));
                }

                var entries = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(location), readMetadata: false);
                var mod = FindMod(entries, fileName);
                if (mod is null)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"找不到「{fileName}」。",
                        "用 lorvara_list_mods 看真实文件名。"));
                }

                // Returns early when the mod is already in the requested state: disabling an entry
                // whose Enabled is false, or enabling one whose Enabled is true, makes both sides
                // equal, so the tool reports ok with changed false and renames nothing.
                if (disable == !mod.Enabled)
                {
                    return Task.FromResult<object>(McpResults.Ok(
                        ("fileName", mod.FileName),
                        ("enabled", mod.Enabled),
                        ("changed", false),
                        ("message", $"「{mod.FileName}」已经处于{(disable ? "禁用" : "启用")}状态，无需操作。")));
                }

                // Disabling appends DisabledSuffix to the real on-disk path and enabling strips it
                // off; because FindMod accepts either spelling, the path used here comes from the
                // scanned entry, not from the caller's text.
                var target = disable
                    ? mod.FullPath + ModDirectoryScanner.DisabledSuffix
                    : ModDirectoryScanner.StripDisabledSuffix(mod.FullPath);

                // Only enabling checks for an existing target, which gives a clear message about a
                // duplicate copy; when disabling, a clashing target makes File.Move throw and the
                // catch below reports it.
                if (!disable && File.Exists(target))
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"无法启用：目标文件「{Path.GetFileName(target)}」已经存在，说明同一个 mod 有两份。",
                        "先用 lorvara_analyze_instance 看重复项，删掉多余的那份再启用。"));
                }

                // Any exception from the rename, not only a locked file, becomes an error result
                // carrying the stop-game hint.
                try
                {
                    File.Move(mod.FullPath, target);
                }
                catch (Exception ex)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"改名失败：{ex.Message}",
                        "游戏正在运行时会占用 jar 文件，先 lorvara_stop_game 再试。"));
                }

                // fileName reports the new on-disk name after the rename, while the message quotes
                // the old one.
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", location.Name),
                    ("fileName", Path.GetFileName(target)),
                    ("enabled", !disable),
                    ("changed", true),
                    ("message", $"已{(disable ? "禁用" : "启用")}「{mod.FileName}」。")));
            },
        });
    }

    private static void RegisterMoveMod(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_move_mod",
            Title = "移动 mod",
            Description = "把 mod 文件移到别的地方。两种用法：\n"
                + "1. 传 targetInstance：移到另一个实例的 mods 目录（跨实例共享 mod 时用）。\n"
                + "2. 传 targetDirectory：移到当前游戏根目录下的相对目录，例如 \"mods-backup\"。\n\n"
                + "两个都不传会报错。目标已存在同名文件时不会覆盖，直接失败。\n"
                + "移动不改变启用状态（`.disabled` 后缀会跟着走）。",
            InputSchema = new McpParams()
                .Str("fileName", "要移动的 jar 文件名。", required: true)
                .Str("instance", "源实例名。留空使用当前选中实例。")
                .Str("targetInstance", "目标实例名。会移到该实例的 mods 目录。")
                .Str("targetDirectory", "目标目录，相对当前实例的游戏根目录，例如 mods-backup。")
                .Build(),
            Required = McpCapability.Write,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var source = located.Location!;

                var fileName = McpPath.FileNameOnly(args.Str("fileName"));
                if (fileName.Length == 0)
                {
                    return Task.FromResult<object>(McpResults.Error("缺少 fileName 参数。"));
                }

                var targetInstanceName = args.Str("targetInstance");
                var targetDirectory = args.Str("targetDirectory");
                // Whitespace-only values count as absent, so a call with both targets blank is
                // rejected before the mods folder is scanned.
                if (string.IsNullOrWhiteSpace(targetInstanceName) && string.IsNullOrWhiteSpace(targetDirectory))
                {
                    return Task.FromResult<object>(McpResults.Error(
                        "必须指定 targetInstance 或 targetDirectory 其中之一。",
                        "移到别的实例用 targetInstance；移到备份目录用 targetDirectory。"));
                }

                var entries = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(source), readMetadata: false);
                var mod = FindMod(entries, fileName);
                if (mod is null)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"在 {source.Name} 里找不到「{fileName}」。",
                        "用 lorvara_list_mods 看真实文件名。"));
                }

                string destinationDirectory;
                string destinationLabel;
                // When both targets are given, targetInstance takes precedence and targetDirectory
                // is ignored.
                if (!string.IsNullOrWhiteSpace(targetInstanceName))
                {
                    // The target goes through the same resolver as the source, so an unknown
                    // instance name returns the resolver's own error.
                    var targetLocated = McpInstanceResolver.Resolve(targetInstanceName!);
                    if (targetLocated.Error is not null)
                    {
                        return Task.FromResult<object>(targetLocated.Error);
                    }
                    var target = targetLocated.Location!;
                    destinationDirectory = ModDirectoryScanner.Mods(target);
                    destinationLabel = $"实例 {target.Name}";
                }
                else
                {
                    // The relative path is resolved against the source instance's GameRoot, and a
                    // null result is refused as lying outside that root.
                    var resolved = McpPath.ResolveUnder(source.GameRoot, targetDirectory!);
                    if (resolved is null)
                    {
                        return Task.FromResult<object>(McpResults.Error(
                            $"目标目录「{targetDirectory}」超出了游戏目录范围，已拒绝。"));
                    }
                    destinationDirectory = resolved;
                    destinationLabel = targetDirectory!;
                }

                // The destination keeps mod.FileName as it is, so a disabled mod is still disabled
                // after the move.
                var destinationFile = Path.Combine(destinationDirectory, mod.FileName);
                // Full paths are compared case-insensitively, which catches a target that leads
                // back to the same file, for example a targetInstance that resolves to the source
                // instance.
                if (string.Equals(Path.GetFullPath(destinationFile), Path.GetFullPath(mod.FullPath), StringComparison.OrdinalIgnoreCase))
                {
                    return Task.FromResult<object>(McpResults.Error("源和目标是同一个文件。"));
                }
                // Existing files are never overwritten; this check returns a clearer message
                // before File.Move would throw on the clash.
                if (File.Exists(destinationFile))
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"目标位置已经有同名文件：{destinationFile}",
                        "先用 lorvara_list_mods 确认目标实例里是不是已经有这个 mod 了。"));
                }

                try
                {
                    // The destination folder is created on demand, which a new backup directory
                    // needs; CreateDirectory does nothing when the folder already exists.
                    Directory.CreateDirectory(destinationDirectory);
                    File.Move(mod.FullPath, destinationFile);
                }
                catch (Exception ex)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"移动失败：{ex.Message}",
                        "游戏运行中会占用 jar 文件，先 lorvara_stop_game 再试。"));
                }

                return Task.FromResult<object>(McpResults.Ok(
                    ("fileName", mod.FileName),
                    ("from", mod.FullPath),
                    ("to", destinationFile),
                    ("target", destinationLabel),
                    ("message", $"已把「{mod.FileName}」移动到 {destinationLabel}。")));
            },
        });
    }

    private static void RegisterDeleteMod(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_delete_mod",
            Title = "删除 mod",
            Description = "删除一个 mod 文件。默认是软删除：文件被移到游戏目录下的 `LORVARA/McpTrash/<时间戳>/`，用户随时可以手动恢复。\n\n"
                + "只有传 hard=true 才真正从磁盘删除，且不可恢复。\n\n"
                + "如果只是想临时排除一个 mod，用 lorvara_disable_mod 更合适——它只改名，零风险。",
            InputSchema = new McpParams()
                .Str("fileName", "要删除的 jar 文件名。", required: true)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Bool("hard", "true 表示彻底删除，不可恢复。默认 false（移到回收目录）。")
                .Build(),
            Required = McpCapability.Write,
            Destructive = true,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                var fileName = McpPath.FileNameOnly(args.Str("fileName"));
                if (fileName.Length == 0)
                {
                    return Task.FromResult<object>(McpResults.Error("缺少 fileName 参数。"));
                }

                var entries = ModDirectoryScanner.Scan(ModDirectoryScanner.Mods(location), readMetadata: false);
                var mod = FindMod(entries, fileName);
                if (mod is null)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"找不到「{fileName}」。",
                        "用 lorvara_list_mods 看真实文件名。"));
                }

                // hard defaults to false, so a caller that leaves it out gets a soft delete into
                // the trash folder.
                var hard = args.Bool("hard", false);

                try
                {
                    if (hard)
                    {
                        // The hard delete returns from inside the try, so its failures go through
                        // the same catch as the soft path.
                        File.Delete(mod.FullPath);
                        return Task.FromResult<object>(McpResults.Ok(
                            ("fileName", mod.FileName),
                            ("hard", true),
                            ("message", $"已彻底删除「{mod.FileName}」（不可恢复）。")));
                    }

                    // The folder name uses local time to the second (yyyyMMdd-HHmmss). Soft
                    // deletes in the same second share one folder, and if a file with the same
                    // name is already there, File.Move throws and the catch reports the failure.
                    var trashDirectory = Path.Combine(location.GameRoot, "LORVARA", TrashFolderName,
                        DateTime.Now.ToString("yyyyMMdd-HHmmss"));
                    Directory.CreateDirectory(trashDirectory);
                    var trashFile = Path.Combine(trashDirectory, mod.FileName);
                    File.Move(mod.FullPath, trashFile);

                    // trashPath gives the exact location to restore from, since nothing here moves
                    // the file back.
                    return Task.FromResult<object>(McpResults.Ok(
                        ("fileName", mod.FileName),
                        ("hard", false),
                        ("trashPath", trashFile),
                        ("message", $"已把「{mod.FileName}」移到回收目录，需要时可以手动移回来。")));
                }
                catch (Exception ex)
                {
                    return Task.FromResult<object>(McpResults.Error(
                        $"删除失败：{ex.Message}",
                        "游戏运行中会占用 jar 文件，先 lorvara_stop_game 再试。"));
                }
            },
        });
    }

    private static void RegisterListResourcePacks(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_list_resourcepacks",
            Title = "列出资源包与光影",
            Description = "列出实例的 resourcepacks（资源包）和 shaderpacks（光影）目录内容。\n\n"
                + "注意：这两类文件的「启用状态」由 Minecraft 自己的 options.txt 控制，不是靠文件名后缀，"
                + "所以这里只能列出有哪些，无法从这里改启用状态。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                // PackList returns an empty list for a missing directory, so an instance without
                // these folders still succeeds with counts of zero.
                var packs = PackList(ModDirectoryScanner.ResourcePacks(location));
                var shaders = PackList(ModDirectoryScanner.ShaderPacks(location));

                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", location.Name),
                    ("resourcepacks", packs),
                    ("shaderpacks", shaders),
                    ("resourcepackCount", packs.Count),
                    ("shaderpackCount", shaders.Count)));
            },
        });
    }

    private static void RegisterListSaves(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_list_saves",
            Title = "列出存档",
            Description = "列出实例的 saves（存档）目录，每个存档带大小和最后修改时间。\n\n"
                + "开了版本隔离时每个实例有自己的存档；没开时所有实例共用 .minecraft/saves。"
                + "返回里的 gameRoot 就是实际生效的位置，用它来判断属于哪种情况。",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var located = McpInstanceResolver.Resolve(args.Str("instance"));
                if (located.Error is not null)
                {
                    return Task.FromResult<object>(located.Error);
                }
                var location = located.Location!;

                var savesDirectory = ModDirectoryScanner.Saves(location);
                var saves = new List<Dictionary<string, object?>>();

                // A missing saves folder is not an error: the response succeeds with count 0 and
                // an empty list.
                if (Directory.Exists(savesDirectory))
                {
                    // Only subdirectories are treated as saves; loose files in the saves folder
                    // are skipped.
                    foreach (var entry in ModDirectoryScanner.ScanEntries(savesDirectory)
                                 .Where(e => e.IsDirectory))
                    {
                        // 存档体积不算在每次扫描里（递归统计很慢），这里按需算一次单个存档
                        long size = 0;
                        try
                        {
                            // Sums the length of every file in all nested folders of this one
                            // save; if this fails, size stays 0 for that save.
                            size = new DirectoryInfo(entry.Path)
                                .EnumerateFiles("*", SearchOption.AllDirectories)
                                .Sum(f => f.Length);
                        }
                        catch (Exception)
                        {
                            // 个别存档无法读取时跳过统计，不影响列出
                        }

                        saves.Add(new Dictionary<string, object?>
                        {
                            ["name"] = entry.Name,
                            ["size"] = InstanceAnalyzer.FormatSize(size),
                            ["modified"] = entry.Modified.ToString("yyyy-MM-dd HH:mm"),
                            ["path"] = entry.Path,
                        });
                    }
                }

                // Sorting on the formatted modified string is chronological because the format is
                // fixed-width, zero-padded and has the largest unit first. Saves changed in the
                // same minute keep their scan order, because the LINQ sort is stable.
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", location.Name),
                    ("gameRoot", location.GameRoot),
                    ("directory", savesDirectory),
                    ("count", saves.Count),
                    ("saves", saves.OrderByDescending(s => s["modified"]?.ToString()).ToList())));
            },
        });
    }

    /// <summary>按文件名匹配一个 mod，同时兼容带/不带 .disabled 后缀的写法。</summary>
    private static ModFileEntry? FindMod(List<ModFileEntry> mods, string fileName)
    {
        // First tier: an exact, case-insensitive match on the on-disk name, so a precisely named
        // file wins over any looser match.
        var exact = mods.FirstOrDefault(m =>
            string.Equals(m.FileName, fileName, StringComparison.OrdinalIgnoreCase));
        if (exact is not null)
        {
            return exact;
        }

        // Second tier compares names with the disabled suffix stripped from both sides, so an
        // input of sodium-0.5.8.jar finds sodium-0.5.8.jar.disabled, and the disabled spelling
        // finds the plain jar.
        var stripped = ModDirectoryScanner.StripDisabledSuffix(fileName);
        var byCore = mods.FirstOrDefault(m =>
            string.Equals(ModDirectoryScanner.StripDisabledSuffix(m.FileName), stripped, StringComparison.OrdinalIgnoreCase));
        if (byCore is not null)
        {
            return byCore;
        }

        // 最后尝试按文件名局部匹配，唯一命中才算数
        var loose = mods.Where(m => ModDirectoryScanner.StripDisabledSuffix(m.FileName)
            .Contains(stripped, StringComparison.OrdinalIgnoreCase)).ToList();
        // Third tier looks for the stripped input inside each stripped name. With lithium.jar and
        // lithium-extra.jar both present, the input lithium hits both and returns null, so the
        // caller reports not found instead of guessing.
        return loose.Count == 1 ? loose[0] : null;
    }

    /// <summary>
    /// Lists a pack folder as one entry per file or subdirectory, giving its name, type, size and
    /// time. Directories get an empty size string because no recursive size is computed, and a
    /// missing folder returns an empty list.
    /// </summary>
    internal static List<Dictionary<string, object?>> PackList(string directory)
    {
        if (!Directory.Exists(directory))
        {
            return [];
        }

        return ModDirectoryScanner.ScanEntries(directory).Select(e => new Dictionary<string, object?>
        {
            ["name"] = e.Name,
            ["type"] = e.IsDirectory ? "directory" : "file",
            ["size"] = e.IsDirectory ? "" : InstanceAnalyzer.FormatSize(e.Size),
            ["modified"] = e.Modified.ToString("yyyy-MM-dd HH:mm"),
        }).ToList();
    }
}

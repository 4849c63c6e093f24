/*
 * Registers three MCP tools over a per-instance trash folder at GameRoot/LORVARA/McpTrash, whose
 * batch subdirectory names are parsed as yyyyMMdd-HHmmss timestamps. The list tool walks batches
 * newest-name-first and reports paths relative to the trash root. The restore tool takes such a
 * path, confines it under the root with McpPath.ResolveUnder, and moves the file back into the
 * mods directory. The clean tool permanently deletes batches older than a day threshold. Each
 * handler first resolves the instance, returns the resolver's error unchanged, and wraps its
 * synchronous result in a completed task.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using LORVARA.Core.Mcp.Analysis;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// 回收站工具：列出、还原、清空。
/// </summary>
internal static class TrashTools
{
    private const string TrashFolderName = "McpTrash";

    public static void Register(McpServerCatalog catalog)
    {
        RegisterList(catalog);
        RegisterRestore(catalog);
        RegisterClean(catalog);
    }

    /// <summary>
    /// All three tools derive the trash location from this one helper, so list, restore and clean
    /// stay in agreement.
    /// </summary>
    private static string TrashRoot(InstanceLocation location) => Path.Combine(location.GameRoot, "LORVARA", TrashFolderName);

    private static void RegisterList(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_list_trash",
            Title = "查看回收站",
            Description = """
                列出被 lorvara_delete_mod 软删除的文件。

                每条带：批次时间、原文件名、大小、可以传给 lorvara_restore 的 trashPath。
                删完东西想确认「到底挪走了什么」时用这个，比让用户去翻目录快。
                """,
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Int("limit", "最多返回多少条，默认 200。", min: 1, max: 2000)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) =>
            {
                var (location, error) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (error is not null) return Task.FromResult<object?>(error);
                var root = TrashRoot(location!);
                // Clamps again beyond the schema's bounds, so any out-of-range argument is
                // coerced; for example 0 becomes 1 and 5000 becomes 2000.
                var limit = System.Math.Clamp(args.Int("limit", 200), 1, 2000);
                var entries = new List<Dictionary<string, object?>>();
                if (Directory.Exists(root))
                {
                    // Ordinal descending order of full paths; with yyyyMMdd-HHmmss names, string
                    // order equals time order, so the newest batch comes first. Only top-level
                    // files in each batch are listed.
                    foreach (var batch in Directory.EnumerateDirectories(root).OrderByDescending(static d => d))
                    {
                        foreach (var file in Directory.EnumerateFiles(batch))
                        {
                            var info = new FileInfo(file);
                            entries.Add(new Dictionary<string, object?>
                            {
                                ["trashPath"] = Path.GetRelativePath(root, file),
                                ["fileName"] = info.Name,
                                ["batch"] = Path.GetFileName(batch),
                                ["size"] = InstanceAnalyzer.FormatSize(info.Length),
                                // 移动文件不改修改时间，删除时间只记在批次目录名里。
                                ["deletedAt"] = System.DateTime.TryParseExact(Path.GetFileName(batch), "yyyyMMdd-HHmmss", null, System.Globalization.DateTimeStyles.None, out var deletedAt)
                                    ? deletedAt.ToString("yyyy-MM-dd HH:mm:ss")
                                    : null,
                            });
                        }
                    }
                }

                // Every entry is collected before truncation, so count reports the full total
                // while entries holds at most limit items.
                return Task.FromResult<object?>(McpResults.Ok(
                    ("instance", location!.Name),
                    ("directory", root),
                    ("count", entries.Count),
                    ("returned", System.Math.Min(entries.Count, limit)),
                    ("truncated", entries.Count > limit),
                    ("entries", entries.Take(limit).ToList())));
            },
        });
    }

    private static void RegisterRestore(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_restore",
            Title = "从回收站还原",
            Description = """
                把回收站里的文件放回实例的 mods 目录。

                trashPath 用 lorvara_list_trash 返回的那个值，例如 `20261025-071500/sodium.jar`。
                目标位置已有同名文件时不会覆盖，会直接报错。
                """,
            InputSchema = new McpParams()
                .Str("trashPath", "lorvara_list_trash 返回的相对路径。", required: true)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Write,
            Handler = (args, _) =>
            {
                var (location, error) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (error is not null) return Task.FromResult<object?>(error);
                var relative = args.Str("trashPath", "").Trim();
                if (relative.Length == 0) return Task.FromResult<object?>(McpResults.Error("缺少 trashPath 参数。"));
                var root = TrashRoot(location!);
                // A null result is treated as a path that escapes the trash root and is rejected
                // before any file access.
                var source = McpPath.ResolveUnder(root, relative);
                if (source is null)
                    return Task.FromResult<object?>(McpResults.Error($"「{relative}」超出了回收站范围，已拒绝。", "用 lorvara_list_trash 取准确的 trashPath。"));
                if (!File.Exists(source))
                    return Task.FromResult<object?>(McpResults.Error($"回收站里找不到「{relative}」。", "用 lorvara_list_trash 看现在还有哪些文件。"));

                var modsDir = ModDirectoryScanner.Mods(location!);
                // Only the file name is used, so a file from any batch lands directly in the mods
                // directory.
                var target = Path.Combine(modsDir, Path.GetFileName(source));
                // Refuses to overwrite. The two-argument File.Move also throws if a same-named
                // file appears in the meantime, and the catch below turns that into an error.
                if (File.Exists(target))
                    return Task.FromResult<object?>(McpResults.Error($"mods 目录里已经有「{Path.GetFileName(source)}」了，不覆盖。", "先确认是不是重复文件，必要时先 lorvara_delete_mod 再还原。"));

                try
                {
                    // Recreates the mods directory in case it was removed since the file was
                    // trashed.
                    Directory.CreateDirectory(modsDir);
                    File.Move(source, target);
                    // 批次目录空了就一起收掉，别让回收站越堆越乱
                    var batch = Path.GetDirectoryName(source);
                    // The non-recursive Delete runs only after confirming the batch is empty, so
                    // other trashed files are never removed here.
                    if (batch is not null && Directory.Exists(batch) && !Directory.EnumerateFileSystemEntries(batch).Any())
                        Directory.Delete(batch);
                    return Task.FromResult<object?>(McpResults.Ok(
                        ("instance", location!.Name),
                        ("fileName", Path.GetFileName(target)),
                        ("restoredTo", target),
                        ("message", $"已把「{Path.GetFileName(target)}」还原到 mods 目录。")));
                }
                catch (System.Exception ex)
                {
                    return Task.FromResult<object?>(McpResults.Error("还原失败：" + ex.Message, "游戏运行中会占用 jar 文件，先 lorvara_stop_game 再试。"));
                }
            },
        });
    }

    private static void RegisterClean(McpServerCatalog catalog)
    {
        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_clean_trash",
            Title = "清理回收站",
            Description = """
                删除回收站里超过指定天数的批次，真正从磁盘删掉，不可恢复。

                默认只清 30 天前的。传 keepDays=0 会清空整个回收站——这一步不可逆，执行前务必先告诉用户要删什么、删多少。
                """,
            InputSchema = new McpParams()
                .Int("keepDays", "保留最近多少天的内容，默认 30。0 表示全部清空。", min: 0, max: 3650)
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Write,
            Destructive = true,
            Handler = (args, _) =>
            {
                var (location, error) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (error is not null) return Task.FromResult<object?>(error);
                var root = TrashRoot(location!);
                if (!Directory.Exists(root))
                    return Task.FromResult<object?>(McpResults.Ok(
                        ("instance", location!.Name), ("removedBatches", 0), ("message", "回收站是空的。")));

                // Clamped to 0–3650. With keepDays 30, the cutoff is 30 days before the current
                // local time: a batch stamped 31 days ago is deleted, and one stamped 29 days ago
                // is kept.
                var keepDays = System.Math.Clamp(args.Int("keepDays", 30), 0, 3650);
                var cutoff = System.DateTime.Now.AddDays(-keepDays);
                int removed = 0, removedFiles = 0;
                // The directory list is snapshotted with ToList before deleting, so removals don't
                // disturb the enumeration.
                foreach (var batch in Directory.EnumerateDirectories(root).ToList())
                {
                    // When keepDays > 0, batches whose names don't parse are kept. When keepDays
                    // is 0, every subdirectory is deleted regardless of its name.
                    if (keepDays > 0 && (!System.DateTime.TryParseExact(Path.GetFileName(batch), "yyyyMMdd-HHmmss", null, System.Globalization.DateTimeStyles.None, out var time) || time >= cutoff))
                        continue;
                    try
                    {
                        // Files are counted recursively before deletion so the report can state
                        // how many were removed.
                        removedFiles += Directory.EnumerateFiles(batch, "*", SearchOption.AllDirectories).Count();
                        Directory.Delete(batch, recursive: true);
                        removed++;
                    }
                    catch (System.Exception ex)
                    {
                        // Stops at the first failure; batches already deleted stay deleted, and
                        // their counts are not reported.
                        return Task.FromResult<object?>(McpResults.Error($"删除「{batch}」失败：{ex.Message}"));
                    }
                }

                return Task.FromResult<object?>(McpResults.Ok(
                    ("instance", location!.Name),
                    ("keepDays", keepDays),
                    ("removedBatches", removed),
                    ("removedFiles", removedFiles),
                    ("message", removed == 0
                        ? $"没有超过 {keepDays} 天的内容，回收站未变动。"
                        : $"已清理 {removed} 个批次、{removedFiles} 个文件（不可恢复）。")));
            },
        });
    }
}

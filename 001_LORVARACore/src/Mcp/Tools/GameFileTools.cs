/*
 * Registers MCP tools that read and change files inside a game instance: reading and editing
 * options.txt, zipping saves, listing backups, and downloading a mod jar into the mods folder.
 * Every handler first resolves the instance through McpInstanceResolver and returns the resolver's
 * failure result unchanged when there is one. The option editor and the save backup write into
 * GameRoot/LORVARA/McpBackup, and the listing tool reads that same folder. The installer streams
 * the download into a temporary sibling file and checks its size, zip header and optional SHA-256.
 * Only a file that passes all three is moved to its final name in the mods folder.
 */
using System.IO.Compression;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Text.RegularExpressions;
using LORVARA.Core.IO.Net.Http;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>
/// 会改变游戏行为的工具：设置、备份、装 mod。
/// </summary>
/// <remarks>
/// 能恢复的就留一份备份（<c>LORVARA/McpBackup/</c>），让用户至少有退路。
/// </remarks>
internal static class GameFileTools {
    /// <summary>
    /// Shared by the options snapshot, the save backup and the backup listing, always under
    /// GameRoot/LORVARA.
    /// </summary>
    private const string BackupFolderName = "McpBackup";

    /// <summary>单个 mod 文件上限。整合 jar 也才几十 MB，别给磁盘灌水。</summary>
    private const long MaxModBytes = 128L * 1024 * 1024;

    /// <summary>
    /// Used by the set tool to accept 1 to 64 letters, digits, underscores, dots or hyphens.
    /// Because a colon can never match, a key such as "a:b" is rejected, and the written
    /// "key:value" line always splits back at the right place.
    /// </summary>
    private static readonly Regex OptionKeyPattern = new("^[A-Za-z0-9_.-]{1,64}$", RegexOptions.Compiled);

    /// <summary>
    /// Adds the five tools to the catalog one after another. Nothing is shared between them except
    /// the backup folder on disk.
    /// </summary>
    public static void Register(McpServerCatalog catalog) {
        RegisterOptionGet(catalog);
        RegisterOptionSet(catalog);
        RegisterBackupSaves(catalog);
        RegisterListBackups(catalog);
        RegisterInstallMod(catalog);
    }

    // ------------------------------------------------------------------
    //  游戏设置 options.txt
    // ------------------------------------------------------------------

    private static void RegisterOptionGet(McpServerCatalog catalog) {
        catalog.Tools.Register(new McpToolDefinition {
            Name = "lorvara_game_option_get",
            Title = "读取游戏设置",
            Description = """
读实例的 options.txt（游戏内的视频/音频/控制设置）。

传 key 只取一项（例如 renderDistance、fov、lang）；不传就列出全部，条目很多，建议先按关键词过滤。
这个文件在游戏退出时会被游戏自己重写，所以「读到的」和「现在界面上的」可能差一次退出。
""",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("key", "只读某一项，例如 renderDistance。")
                .Str("filter", "按关键词过滤键名，例如 \"volume\"。")
                .Int("limit", "最多返回多少项，默认 200。", min: 1, max: 2000)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) => {
                // Both results come from one call: a non-null failure is returned as the tool's
                // result, and otherwise location is taken to be set.
                var (location, failure) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (failure != null) return Task.FromResult<object>(failure);
                var instance = location!;

                // options.txt sits directly in the instance's game root. When it is missing,
                // reading reports an error instead of showing an empty list.
                var path = Path.Combine(instance.GameRoot, "options.txt");
                if (!File.Exists(path))
                    return Task.FromResult<object>(McpResults.Error(
                        $"实例 {instance.Name} 里没有 options.txt。", "游戏至少启动过一次才会生成这个文件。"));

                // The file is parsed once, and the single-key lookup and the listing below both
                // work on the same parsed list.
                var options = ReadOptions(path);

                var key = args.Str("key", "").Trim();
                if (key.Length > 0) {
                    // The match ignores case, and the first match wins. When nothing matches,
                    // FirstOrDefault yields a default pair whose Key is null, and that null is the
                    // "not found" test.
                    var hit = options.FirstOrDefault(o => string.Equals(o.Key, key, StringComparison.OrdinalIgnoreCase));
                    return Task.FromResult<object>(hit.Key == null
                        ? McpResults.Error($"options.txt 里没有「{key}」这一项。", "用 lorvara_game_option_get 不带 key 看全部键名。")
                        : McpResults.Ok(
                            ("instance", instance.Name),
                            ("path", path),
                            ("key", hit.Key),
                            ("value", hit.Value),
                            ("found", true)));
                }

                var filter = args.Str("filter");
                // The limit is clamped even though the schema also declares a range. For example,
                // 5000 becomes 2000 and 0 becomes 1.
                var limit = Math.Clamp(args.Int("limit", 200), 1, 2000);
                IEnumerable<KeyValuePair<string, string>> items = options;
                if (!string.IsNullOrWhiteSpace(filter))
                    items = items.Where(o => o.Key.Contains(filter, StringComparison.OrdinalIgnoreCase));

                // Take runs after the filter, so the limit counts matching entries only.
                var list = items.Take(limit).Select(o => new Dictionary<string, object?> {
                    ["key"] = o.Key, ["value"] = o.Value
                }).ToList();

                // total counts every parsed entry, ignoring the filter. truncated re-counts the
                // filtered sequence and is true only when more entries matched than were returned.
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", instance.Name),
                    ("path", path),
                    ("total", options.Count),
                    ("returned", list.Count),
                    ("truncated", items.Count() > list.Count),
                    ("options", list)));
            },
        });
    }

    /// <summary>逐行取首个冒号，值里的冒号原样保留。</summary>
    private static List<KeyValuePair<string, string>> ReadOptions(string path) {
        var list = new List<KeyValuePair<string, string>>();
        foreach (var line in File.ReadLines(path)) {
            // Only the first colon splits a line, so "key:a:b" reads as key "key" with value
            // "a:b".
            var i = line.IndexOf(':');
            // A line with no colon (index -1) or with an empty key (colon at index 0) is skipped.
            if (i <= 0) continue;
            list.Add(new KeyValuePair<string, string>(line[..i], line[(i + 1)..]));
        }
        return list;
    }

    private static void RegisterOptionSet(McpServerCatalog catalog) {
        catalog.Tools.Register(new McpToolDefinition {
            Name = "lorvara_game_option_set",
            Title = "修改游戏设置",
            Description = """
改实例 options.txt 里的某一项，例如把 renderDistance 设成 8。

改之前会把原文件备份到 `LORVARA/McpBackup/`，改坏了可以拿回来。
只改这一行，其余行原样保留。键不存在时追加到末尾。

**游戏正在运行时不要改**：游戏退出时会把内存里的设置整个写回去，你的修改会被覆盖。需要改就先 lorvara_stop_game。

值必须是不含换行的单行文本；布尔值写 true/false。
""",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("key", "设置项键名，例如 renderDistance。", true)
                .Str("value", "新值，例如 8。", true)
                .Build(),
            Required = McpCapability.Write,
            Handler = (args, _) => {
                var (location, failure) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (failure != null) return Task.FromResult<object>(failure);
                var instance = location!;

                var key = args.Str("key", "").Trim();
                // The key is trimmed before matching, and it is written back in this trimmed form.
                if (!OptionKeyPattern.IsMatch(key))
                    return Task.FromResult<object>(McpResults.Error(
                        $"「{key}」不是合法的设置项名。", "键名只能是字母、数字、下划线、点、横线，最长 64 个字符。"));

                var value = args.Str("value", "");
                // A CR or LF in the value would split it into extra lines of options.txt, so
                // either one is rejected.
                if (value.Contains('\n') || value.Contains('\r'))
                    return Task.FromResult<object>(McpResults.Error("值里不能有换行。"));
                if (value.Length > 1024)
                    return Task.FromResult<object>(McpResults.Error("值太长了（超过 1024 字符）。"));

                var path = Path.Combine(instance.GameRoot, "options.txt");
                // When the file does not exist, the list starts empty. The key is then appended,
                // which creates the file with a single line.
                var lines = File.Exists(path) ? File.ReadAllLines(path).ToList() : new List<string>();

                var replaced = false;
                var oldValue = "";
                for (var i = 0; i < lines.Count; i++) {
                    var idx = lines[i].IndexOf(':');
                    // Keys are matched without regard to case, the same way the get tool matches
                    // them. Only the first matching line is rewritten, and any later duplicates
                    // stay as they are.
                    if (idx <= 0 || !string.Equals(lines[i][..idx], key, StringComparison.OrdinalIgnoreCase)) continue;
                    oldValue = lines[i][(idx + 1)..];
                    // The rewritten line uses the caller's spelling of the key. For example,
                    // RENDERDISTANCE replacing renderDistance:12 writes RENDERDISTANCE:8.
                    lines[i] = $"{key}:{value}";
                    replaced = true;
                    break;
                }
                // When no line matched, the new line goes at the end of the file and every
                // existing line keeps its position.
                if (!replaced) lines.Add($"{key}:{value}");

                // The snapshot is taken after the new content is built but before anything is
                // written, so it holds the old file. No snapshot is taken when there was no file,
                // and backup stays null.
                var backup = File.Exists(path) ? BackupFile(instance, path, "options") : null;

                try {
                    // The file is written as UTF-8 without a byte-order mark. A failed write
                    // leaves the snapshot above in place.
                    File.WriteAllLines(path, lines, new UTF8Encoding(false));
                } catch (Exception ex) {
                    return Task.FromResult<object>(McpResults.Error(
                        $"写入 options.txt 失败：{ex.Message}",
                        "游戏正在运行时会占用这个文件，先 lorvara_stop_game 再试。"));
                }

                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", instance.Name),
                    ("path", path),
                    ("key", key),
                    ("oldValue", replaced ? oldValue : null),
                    ("value", value),
                    ("created", !replaced),
                    ("backup", backup),
                    ("message", replaced
                        ? $"已把 {key} 从 {oldValue} 改成 {value}。"
                        : $"options.txt 里原来没有 {key}，已追加为 {value}。")));
            },
        });
    }

    // ------------------------------------------------------------------
    //  备份
    // ------------------------------------------------------------------

    private static void RegisterBackupSaves(McpServerCatalog catalog) {
        catalog.Tools.Register(new McpToolDefinition {
            Name = "lorvara_backup_saves",
            Title = "备份存档",
            Description = """
把实例的存档打包成 zip，放进 `LORVARA/McpBackup/`。

传 save 只备份那一个存档；不传就把 saves 下所有存档一起打包。
只备份，不动原存档——这是给「想试点危险操作」留的退路。

游戏正在运行且有存档被占用时，部分文件可能读不到，结果里会写明跳过数量。
""",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("save", "只备份这个存档（saves 下的目录名）。留空备份全部。")
                .Build(),
            Required = McpCapability.Write,
            Handler = (args, _) => {
                var (location, failure) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (failure != null) return Task.FromResult<object>(failure);
                var instance = location!;

                var saves = Analysis.ModDirectoryScanner.Saves(instance);
                if (!Directory.Exists(saves))
                    return Task.FromResult<object>(McpResults.Error(
                        $"实例 {instance.Name} 没有 saves 目录。", "这个实例还没生成过存档。"));

                var pick = args.Str("save", "").Trim();
                List<string> targets;
                if (pick.Length > 0) {
                    // The save name is resolved under the saves folder. A null result, or a path
                    // with no matching directory, ends with a "save not found" error.
                    var resolved = McpPath.ResolveUnder(saves, pick);
                    if (resolved == null || !Directory.Exists(resolved))
                        return Task.FromResult<object>(McpResults.Error($"找不到存档「{pick}」。",
                            "用 lorvara_list_saves 看真实目录名。"));
                    targets = [resolved];
                }
                else {
                    // Only the direct subdirectories of saves count as saves, so loose files at
                    // the top level are not archived.
                    targets = Directory.GetDirectories(saves).ToList();
                }

                if (targets.Count == 0)
                    return Task.FromResult<object>(McpResults.Error("saves 目录是空的，没有可备份的存档。"));

                var dir = Path.Combine(instance.GameRoot, "LORVARA", BackupFolderName);
                Directory.CreateDirectory(dir);
                // The stamp has one-second resolution and uses local time. Together with the tag,
                // it gives names like saves-all-<stamp>.zip.
                var stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss");
                // A chosen save name is passed through Sanitize before going into the file name.
                // When no save is chosen, the tag is "all".
                var tag = pick.Length > 0 ? Sanitize(pick) : "all";
                var zipPath = Path.Combine(dir, $"saves-{tag}-{stamp}.zip");

                long raw = 0;
                var skipped = 0;
                var created = false;
                try {
                    // Create mode opens the file as a new file, so an existing zip with the same
                    // name makes this call throw before created is set. That lets the catch below
                    // tell its own partial file apart from an older one.
                    using var zip = System.IO.Compression.ZipFile.Open(zipPath, System.IO.Compression.ZipArchiveMode.Create);
                    created = true;
                    foreach (var save in targets) {
                        var name = Path.GetFileName(save);
                        foreach (var file in Directory.EnumerateFiles(save, "*", SearchOption.AllDirectories)) {
                            try {
                                // Each entry is prefixed with the save folder's name and uses
                                // forward slashes. For example, file region\r.0.0.mca in save
                                // World1 becomes World1/region/r.0.0.mca.
                                var entry = Path.Combine(name, Path.GetRelativePath(save, file)).Replace('\\', '/');
                                zip.CreateEntryFromFile(file, entry, System.IO.Compression.CompressionLevel.Optimal);
                                // Only files that were added count toward the raw size, because a
                                // file that throws while being added never reaches this line.
                                raw += new FileInfo(file).Length;
                            }
                            catch (Exception) {
                                // A failure on one file, such as a file held open by the running
                                // game, is counted as skipped and the rest of the archive
                                // continues.
                                skipped++;
                            }
                        }
                    }
                }
                catch (Exception ex) {
                    // The archive was disposed when the try block was left, so its handle is
                    // closed and the partial zip can be removed. A zip that was already there
                    // (same save and second) is another backup and stays.
                    if (created) try { File.Delete(zipPath); } catch (Exception) { /* ignore */ }
                    // Errors outside the per-file handler, such as a failure to create the zip or
                    // to enumerate a folder, end the whole backup.
                    return Task.FromResult<object>(McpResults.Error($"打包存档失败：{ex.Message}", "游戏运行中会占用 region 文件，先 lorvara_stop_game 再试。"));
                }

                // The zip is disposed when the try block is left, so its final size on disk can be
                // read here.
                var zipSize = new FileInfo(zipPath).Length;
                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", instance.Name),
                    ("path", zipPath),
                    ("saves", targets.Select(Path.GetFileName).ToList()),
                    ("saveCount", targets.Count),
                    ("rawSize", Analysis.InstanceAnalyzer.FormatSize(raw)),
                    ("zipSize", Analysis.InstanceAnalyzer.FormatSize(zipSize)),
                    ("skippedFiles", skipped),
                    ("message", $"已备份 {targets.Count} 个存档到 {zipPath}。")));
            },
        });
    }

    private static void RegisterListBackups(McpServerCatalog catalog) {
        catalog.Tools.Register(new McpToolDefinition {
            Name = "lorvara_list_backups",
            Title = "列出备份",
            Description = """
列出 `LORVARA/McpBackup/` 里已有的备份文件（存档 zip、options.txt 快照）。

恢复动作没有做成工具：把文件复制回原位这一步涉及覆盖存档，交给用户自己在资源管理器里做更安全。
这里只负责告诉用户「备份在哪、有多新」。
""",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, _) => {
                var (location, failure) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (failure != null) return Task.FromResult<object>(failure);
                var instance = location!;

                var dir = Path.Combine(instance.GameRoot, "LORVARA", BackupFolderName);
                if (!Directory.Exists(dir))
                    return Task.FromResult<object>(McpResults.Ok(
                        ("instance", instance.Name), ("directory", dir),
                        ("exists", false), ("count", 0),
                        ("backups", new List<object>())));

                // Files are listed newest first and capped at 200, so count reports at most 200.
                // The "created" field is the file's last write time.
                var list = new DirectoryInfo(dir).EnumerateFiles()
                    .OrderByDescending(f => f.LastWriteTime)
                    .Take(200)
                    .Select(f => new Dictionary<string, object?> {
                        ["fileName"] = f.Name,
                        ["size"] = Analysis.InstanceAnalyzer.FormatSize(f.Length),
                        ["created"] = f.LastWriteTime.ToString("yyyy-MM-dd HH:mm:ss"),
                    })
                    .ToList();

                return Task.FromResult<object>(McpResults.Ok(
                    ("instance", instance.Name),
                    ("directory", dir),
                    ("exists", true),
                    ("count", list.Count),
                    ("backups", list)));
            },
        });
    }

    // ------------------------------------------------------------------
    //  下载安装 mod
    // ------------------------------------------------------------------

    private static void RegisterInstallMod(McpServerCatalog catalog) {
        catalog.Tools.Register(new McpToolDefinition {
            Name = "lorvara_install_mod",
            Title = "下载安装 mod",
            Description = """
从 https 链接下载一个 jar，校验后放进实例的 mods 目录。

用途：补齐前置（Fabric API、Architectury 之类）、装用户指定的 mod。
**不会**替你去 Modrinth / CurseForge 搜索——你得先把直链拿到。

安全检查：只接受 https；文件必须是 zip（jar 就是 zip）；体积上限 128 MB；
同名文件已存在时直接失败，不覆盖；传了 sha256 就强制校验。
装完会顺手读出 modId 和版本，方便判断前置是否装对了。
""",
            InputSchema = new McpParams()
                .Str("instance", "实例名。留空使用当前选中实例。")
                .Str("url", "jar 的 https 直链。", true)
                .Str("fileName", "保存成什么文件名。留空从 URL 最后一段推导。")
                .Str("sha256", "期望的 SHA-256（可选）。给了就必须完全匹配。")
                .Bool("enable", "是否立即启用（不加 .disabled 后缀）。默认启用。")
                .Build(),
            Required = McpCapability.Write,
            Handler = async (args, token) => {
                var (location, failure) = McpInstanceResolver.Resolve(args.Str("instance"));
                if (failure != null) return failure;
                var instance = location!;

                var url = args.Str("url", "").Trim();
                // The url must be absolute. A relative path such as "mods/x.jar" fails here.
                if (!Uri.TryCreate(url, UriKind.Absolute, out var uri))
                    return McpResults.Error("url 不是合法的绝对地址。");
                if (!string.Equals(uri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase))
                    return McpResults.Error("只接受 https 链接。", "http 下载的内容可能被中间人替换，jar 是会被游戏加载执行的代码，不能冒这个风险。");

                // FileNameOnly is applied to both sources of the name. When fileName is absent,
                // the last segment of the unescaped URL path is used, so %20 becomes a space.
                var fileName = McpPath.FileNameOnly(args.Str("fileName"));
                if (fileName.Length == 0) fileName = McpPath.FileNameOnly(Uri.UnescapeDataString(uri.AbsolutePath));
                if (fileName.Length == 0)
                    return McpResults.Error("无法从 URL 推断文件名，请显式传 fileName。");
                // The .jar check runs on the final name, whether it was given by the caller or
                // taken from the URL.
                if (!fileName.EndsWith(".jar", StringComparison.OrdinalIgnoreCase))
                    return McpResults.Error($"「{fileName}」不是 .jar 文件。", "这个工具只装 mod / 前置，不处理资源包与整合包。");

                var modsDir = Analysis.ModDirectoryScanner.Mods(instance);
                Directory.CreateDirectory(modsDir);
                var destination = Path.Combine(modsDir, fileName);
                // Both the enabled name and the .disabled name are checked, so an installed mod
                // blocks a reinstall in either state.
                if (File.Exists(destination) || File.Exists(destination + ".disabled"))
                    return McpResults.Error($"mods 目录里已经有「{fileName}」了，不覆盖。",
                        "确认要换版本的话，先 lorvara_delete_mod 删掉旧的（默认软删除，可恢复）再装。");

                // 先落到临时文件，校验通过再挪到最终位置
                var tempPath = destination + ".mcpdownload";
                // The hash is read before the download so it can be checked against the downloaded
                // file afterwards.
                var expectedHash = args.Str("sha256", "").Trim();
                try {
                    // ResponseHeadersRead lets the status and Content-Length be checked before the
                    // body is read.
                    using var response = await HttpRequest.Create(url)
                        .SendAsync(null, true, true, HttpCompletionOption.ResponseHeadersRead, 3, token)
                        .ConfigureAwait(false);
                    if (!response.IsSuccessStatusCode)
                        return McpResults.Error($"下载失败：HTTP {(int)response.StatusCode}。");

                    // Content-Length can be absent, in which case it is null and the pattern does
                    // not match, or it can be understated. Because of that, the streaming loop
                    // below also enforces the cap.
                    var length = response.Content.Headers.ContentLength;
                    if (length is > MaxModBytes)
                        return McpResults.Error($"文件太大（{Analysis.InstanceAnalyzer.FormatSize(length.Value)}），上限 128 MB。");

                    await using (var source = await response.AsStreamAsync(token).ConfigureAwait(false))
                    await using (var target = File.Create(tempPath)) {
                        var buffer = new byte[80 * 1024];
                        long total = 0;
                        int read;
                        // The running total is checked before each chunk is written. A body just
                        // over 134,217,728 bytes stops at the chunk that crosses the cap, and the
                        // finally block deletes the partial temp file.
                        while ((read = await source.ReadAsync(buffer, token).ConfigureAwait(false)) > 0) {
                            total += read;
                            if (total > MaxModBytes)
                                return McpResults.Error("文件超过 128 MB，已中止下载。");
                            await target.WriteAsync(buffer.AsMemory(0, read), token).ConfigureAwait(false);
                        }
                    }

                    // jar 的魔数是 zip 的 PK\x03\x04（空 jar 是 \x05\x06）
                    if (!LooksLikeZip(tempPath))
                        return McpResults.Error("下载到的内容不是 zip/jar（文件头不对）。",
                            "链接可能指向了网页而不是文件本体，检查一下是不是需要登录或跳转。");

                    // A blank sha256 skips this check. Otherwise the whole temp file is hashed
                    // after the zip header check has passed.
                    if (expectedHash.Length > 0) {
                        await using var hashStream = File.OpenRead(tempPath);
                        var actual = Convert.ToHexString(await SHA256.HashDataAsync(
                            hashStream, token).ConfigureAwait(false));
                        // ToHexString produces uppercase hex, and the expected value has its
                        // hyphens removed and is compared without regard to case. For example,
                        // "ab-cd…" matches "ABCD…".
                        if (!string.Equals(actual, expectedHash.Replace("-", "").Trim(), StringComparison.OrdinalIgnoreCase))
                            return McpResults.Error($"SHA-256 不匹配：期望 {expectedHash}，实际 {actual}。",
                                "文件可能不完整或被替换，已丢弃。");
                    }

                    // The .disabled suffix is added only at the end, and the existence check
                    // already covered that name.
                    if (!args.Bool("enable", true)) destination += ".disabled";
                    // The move happens only after every check has passed, so a file that fails a
                    // check never appears under the mods name.
                    File.Move(tempPath, destination);
                }
                catch (OperationCanceledException) {
                    // This is caught before the general handler so that cancellation and timeouts
                    // get their own message.
                    return McpResults.Error("下载已取消或超时。");
                }
                catch (Exception ex) {
                    return McpResults.Error($"安装失败：{ex.Message}", "检查网络与链接是否可访问；游戏运行中会占用 mods 目录。");
                }
                finally {
                    // This runs on every exit from the try, including the early returns. After a
                    // successful move the temp path no longer exists, so nothing is deleted.
                    try { if (File.Exists(tempPath)) File.Delete(tempPath); } catch (Exception) { /* ignore */ }
                }

                // 装完顺手读一下元数据，方便上层判断前置是否满足
                var meta = Analysis.ModJarReader.Read(destination);
                // The metadata may be null, and then the modId, name and version fall back to
                // empty strings, depends falls back to an empty array, and the message uses the
                // file name.
                return McpResults.Ok(
                    ("instance", instance.Name),
                    ("fileName", Path.GetFileName(destination)),
                    ("path", destination),
                    ("enabled", !destination.EndsWith(".disabled", StringComparison.OrdinalIgnoreCase)),
                    ("size", Analysis.InstanceAnalyzer.FormatSize(new FileInfo(destination).Length)),
                    ("modId", meta?.ModId ?? ""),
                    ("name", meta?.Name ?? ""),
                    ("version", meta?.Version ?? ""),
                    ("depends", meta?.Depends ?? Array.Empty<string>()),
                    ("message", $"已安装「{meta?.Name ?? Path.GetFileName(destination)}」。"));
            },
        });
    }

    // ------------------------------------------------------------------
    //  内部助手
    // ------------------------------------------------------------------

    /// <summary>改写单个文件前的快照，放在备份文件夹里，名字带时间戳。</summary>
    private static string BackupFile(InstanceLocation location, string path, string tag) {
        // This is the same backup folder that the save backup writes to and the listing tool
        // reads.
        var dir = Path.Combine(location.GameRoot, "LORVARA", BackupFolderName);
        Directory.CreateDirectory(dir);
        // The original extension is kept, so options.txt becomes options-<stamp>.txt.
        var backup = Path.Combine(dir, $"{tag}-{DateTime.Now:yyyyMMdd-HHmmss}{Path.GetExtension(path)}");
        // Names have one-second resolution, so two snapshots with the same tag in one second share
        // a name; the earlier is kept, since it holds the file as it was before that second's changes.
        if (!File.Exists(backup)) File.Copy(path, backup);
        // The returned path is the snapshot's name even when an earlier snapshot with that name
        // was kept instead of copied.
        return backup;
    }

    private static bool LooksLikeZip(string path) {
        try {
            using var fs = File.OpenRead(path);
            // Four bytes are enough to read the zip local, end or data-descriptor signature.
            Span<byte> head = stackalloc byte[4];
            // A file shorter than four bytes, including an empty body, is treated as not a zip.
            if (fs.Read(head) < 4) return false;
            // 0x04034B50 正常条目，0x06054B50 空包，0x08074B50 跨卷
            return head[0] == 0x50 && head[1] == 0x4B && (head[2] == 0x03 || head[2] == 0x05 || head[2] == 0x07);
        }
        catch (Exception) {
            // Any failure to open or read the file counts as not a zip, so the caller reports a
            // bad file header.
            return false;
        }
    }

    private static string Sanitize(string name) {
        // The set of invalid characters depends on the platform, but '/' is in it everywhere.
        var invalid = Path.GetInvalidFileNameChars();
        var sb = new StringBuilder(name.Length);
        // Each invalid character is replaced one for one, so the length stays the same. For
        // example, "my/world" becomes "my_world".
        foreach (var ch in name) sb.Append(invalid.Contains(ch) ? '_' : ch);
        return sb.ToString();
    }
}

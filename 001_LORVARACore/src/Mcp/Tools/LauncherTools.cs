/*
 * Registers five MCP tools on the catalog that expose the launcher itself: an info snapshot, a
 * filtered tail of the launcher's own log, a config lookup, a config key list and a guarded config
 * write. Each handler runs synchronously and returns a completed task holding an McpResults Ok or
 * Error dictionary, so expected failures are reported as results rather than thrown. The log tool
 * picks a file with ResolveLogFile, which sends caller-supplied names through McpPath. It then
 * buffers at most 4000 trailing lines with ReadTailLines and filters them by level (ExtractLevel
 * and Rank) and by keyword. Config reads and writes ask McpConfigGuard before touching
 * ConfigService, and the write path converts the raw string with TryConvert, then re-reads the
 * value to report whether it changed.
 */
using LORVARA.Core.App.Configuration;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace LORVARA.Core.Mcp.Tools;

/// <summary>启动器自身：信息、日志、配置。</summary>
internal static class LauncherTools
{
    /// <summary>
    /// Each tool declares the capability it needs in Required: four need only Read, while
    /// lorvara_config_set needs LauncherConfig.
    /// </summary>
    public static void Register(McpServerCatalog catalog)
    {
        // —— 启动器信息 ——

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_launcher_info",
            Title = "启动器信息",
            Description = """
                返回启动器的版本、可执行文件路径、日志目录、配置路径、当前选中实例。

                排查「我在改的到底是哪份配置」时用——Debug / Release / 打包版的数据目录不是同一个。
                """,
            InputSchema = new McpParams().Build(),
            Required = McpCapability.Read,
            Handler = (args, ct) => Task.FromResult<object>(McpResults.Ok(
                ("version", LORVARA.Core.App.Basics.VersionName),
                ("versionCode", LORVARA.Core.App.Basics.VersionCode),
                ("branch", LORVARA.Core.App.Basics.VersionBranch),
                ("executable", LORVARA.Core.App.Basics.ExecutablePath),
                ("workingDirectory", LORVARA.Core.App.Basics.ExecutableDirectory),
                ("logDirectory", Path.Combine(LORVARA.Core.App.Basics.ExecutableDirectory, "LORVARA", "Log")),
                ("currentInstance", McpHostBridge.GetSelectedInstance?.Invoke()),
                ("mcp", new Dictionary<string, object?>
                {
                    ["running"] = McpServerService.IsRunning,
                    ["port"] = McpServerService.Snapshot().Port,
                    ["endpoint"] = McpServerService.EndpointUrl(McpServerService.Snapshot()),
                })
            )),
        });

        // —— 启动器日志 ——

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_log_tail",
            Title = "读取启动器日志",
            Description = """
                读启动器自身日志的末尾若干行（不是游戏日志）。

                启动失败、界面报错、下载失败这类问题的线索都在这里。日志格式是 `[时间] [级别] [线程] [模块] 正文`，可以用 level 只留警告以上，也可以用 filter 按关键词筛（模块名、异常类型都行）。
                """,
            InputSchema = new McpParams()
                .Int("lines", "读最后多少行，默认 60，最大 2000。", false, 1, 2000)
                .Str("level", "级别下限：INF / WRN / ERR / FTL。默认全部。",
                     oneOf: ["INF", "WRN", "ERR", "FTL"])
                .Str("filter", "关键词过滤，匹配模块名和正文。")
                .Str("file", "指定日志文件名。留空用最新的一份。")
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, ct) =>
            {
                // Built the same way as logDirectory in lorvara_launcher_info, so the info tool
                // always reports the folder this tool reads.
                var directory = Path.Combine(LORVARA.Core.App.Basics.ExecutableDirectory, "LORVARA", "Log");
                // A blank file argument picks the newest .log file. A named file must resolve
                // inside the directory, otherwise the result is null and the error below is
                // returned.
                var file = ResolveLogFile(directory, args.Str("file"));
                if (file == null)
                    return Task.FromResult<object>(McpResults.Error(
                        $"没有在 {directory} 下找到日志文件。",
                        "启动器还没产生过日志，或者这是第一次运行。"));

                // The 4000-line read window is larger than the 2000-line cap on lines, so filters
                // see more than is returned. Matches older than the last 4000 lines are never
                // found, and totalLines counts this window, not the whole file.
                var all = ReadTailLines(file, 4000);
                if (all == null)
                    return Task.FromResult<object>(McpResults.Error(
                        $"无法读取日志文件 {file}。", "文件可能被占用或没有读取权限。"));
                // Upper-cased so that 'wrn' works too. A level that Rank does not know ranks 0 and
                // therefore filters nothing out.
                var level = args.Str("level", "").ToUpperInvariant();
                var filter = args.Str("filter", "");
                // Clamped here as well, so a missing or out-of-range value still ends up in
                // 1..2000; for example, 5000 becomes 2000.
                var count = Math.Clamp(args.Int("lines", 60), 1, 2000);

                IEnumerable<string> selected = all;
                if (level.Length > 0)
                {
                    var floor = Rank(level);
                    // A line without a '[...] [LEVEL]' prefix gets an empty level, which ranks 0.
                    // Any floor above TRA therefore drops such lines; with level=INF (floor 2)
                    // they are all removed.
                    selected = selected.Where(l => Rank(ExtractLevel(l)) >= floor);
                }
                // The keyword is matched case-insensitively against the whole line, including the
                // time and thread fields, not only the module and body.
                if (!string.IsNullOrWhiteSpace(filter))
                    selected = selected.Where(l => l.Contains(filter, StringComparison.OrdinalIgnoreCase));

                // Materialised once so that matchedLines and the tail come from the same pass.
                var matched = selected.ToList();
                // With 150 matches and lines=60, the last 60 are returned and truncated is true.
                var tail = matched.TakeLast(count).ToList();

                return Task.FromResult<object>(McpResults.Ok(
                    ("file", Path.GetFileName(file)),
                    ("path", file),
                    ("totalLines", all.Count),
                    ("matchedLines", matched.Count),
                    ("returned", tail.Count),
                    ("truncated", matched.Count > tail.Count),
                    ("lines", tail)
                ));
            },
        });

        // —— 配置读 ——

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_config_get",
            Title = "读取启动器配置",
            Description = """
                按配置键读取启动器的一项设置。

                配置键是源码里 `[ConfigItem<T>("Key")]` 括号里那个名字，例如 `UiDarkMode`、`SystemMaxLog`、`LaunchRamType`。
                不确定键名时先调 lorvara_config_list 看全部可用键。

                **凭据类配置（口令、密钥等）一律读不到**，会直接返回拒绝说明。
                """,
            InputSchema = new McpParams()
                .Str("key", "配置键名。", required: true)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, ct) =>
            {
                var key = args.Str("key", "").Trim();
                if (key.Length == 0)
                    return Task.FromResult<object>(McpResults.Error("缺少 key 参数。"));

                // The secret check runs before the existence check, so a credential-like key is
                // refused whether or not it exists, and the reply never reveals which is the case.
                if (McpConfigGuard.IsSecret(key))
                    return Task.FromResult<object>(McpResults.Error(
                        McpConfigGuard.ReadDeniedMessage(key),
                        "用户可以在「设置 → 启动器 → MCP 服务」里自己查看或重设口令。"));

                if (!ConfigService.TryGetConfigItemNoType(key, out var item))
                    return Task.FromResult<object>(McpResults.Error(
                        $"配置键「{key}」不存在。", "调 lorvara_config_list 看所有可用键名。"));

                object? value;
                try
                {
                    // A failing getter becomes an error result carrying the exception message
                    // instead of escaping the handler.
                    value = item.GetValueNoType();
                }
                catch (Exception e)
                {
                    return Task.FromResult<object>(McpResults.Error($"读取失败：{e.Message}"));
                }

                return Task.FromResult<object>(McpResults.Ok(
                    ("key", key),
                    ("value", value),
                    ("type", item.Type.Name),
                    ("source", item.Source.ToString())
                ));
            },
        });

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_config_list",
            Title = "列出启动器配置键",
            Description = """
                列出所有可读写的配置键。可以按前缀过滤，例如 `Ui`、`System`、`Launch`、`Mcp`。

                返回的键可以直接拿去调 lorvara_config_get / lorvara_config_set。
                """,
            InputSchema = new McpParams()
                .Str("prefix", "按键名前缀过滤，不区分大小写。留空返回全部。")
                .Int("limit", "最多返回多少条，默认 300。", false, 1, 3000)
                .Build(),
            Required = McpCapability.Read,
            Handler = (args, ct) =>
            {
                var prefix = args.Str("prefix", "").Trim();
                // Clamped to 1..3000. total still counts every match, so the caller can see when
                // limit shortened the list.
                var limit = Math.Clamp(args.Int("limit", 300), 1, 3000);

                // The prefix filter and the sort both ignore case. Keys that McpConfigGuard treats
                // as secret still appear here; only reading their value is refused.
                var keys = ConfigService.KeySet
                    .Where(k => prefix.Length == 0 || k.StartsWith(prefix, StringComparison.OrdinalIgnoreCase))
                    .OrderBy(k => k, StringComparer.OrdinalIgnoreCase)
                    .ToList();

                return Task.FromResult<object>(McpResults.Ok(
                    ("prefix", prefix),
                    ("total", keys.Count),
                    ("returned", Math.Min(keys.Count, limit)),
                    ("keys", keys.Take(limit).ToList())
                ));
            },
        });

        // —— 配置写 ——

        catalog.Tools.Register(new McpToolDefinition
        {
            Name = "lorvara_config_set",
            Title = "修改启动器配置",
            Description = """
                修改启动器的一项设置。改完会重新读一次确认真的写进去了。

                支持的类型：布尔（true/false）、整数、字符串、枚举名。
                注意这个工具受「允许修改启动器设置」开关控制，默认是关的——用户需要在设置里显式打开才能用。

                **安全相关配置一律改不了**：MCP 自身的开关/端口/口令/权限项，以及启动器的调试与受限功能开关。这些只能由用户在界面里手动调整，工具会直接返回拒绝说明。

                改之前建议先 lorvara_config_get 看当前值，改完把前后值都告诉用户。
                """,
            InputSchema = new McpParams()
                .Str("key", "配置键名。", required: true)
                .Str("value", "新值。布尔写 true/false，数字直接写，字符串照写。", required: true)
                .Build(),
            Required = McpCapability.LauncherConfig,
            Handler = (args, ct) =>
            {
                var key = args.Str("key", "").Trim();
                // No default is given, so null means the argument was absent. An empty string
                // passes on and is a valid value for string settings.
                var raw = args.Str("value");
                if (key.Length == 0)
                    return Task.FromResult<object>(McpResults.Error("缺少 key 参数。"));
                if (raw == null)
                    return Task.FromResult<object>(McpResults.Error("缺少 value 参数。"));

                // IsProtected includes every secret key, so credentials can be neither read nor
                // written. As in lorvara_config_get, the check runs before the key is looked up.
                if (McpConfigGuard.IsProtected(key))
                    return Task.FromResult<object>(McpResults.Error(
                        McpConfigGuard.WriteDeniedMessage(key),
                        "需要改这些设置时，请让用户自己在启动器界面里操作。"));

                if (!ConfigService.TryGetConfigItemNoType(key, out var item))
                    return Task.FromResult<object>(McpResults.Error(
                        $"配置键「{key}」不存在。", "调 lorvara_config_list 看所有可用键名。"));

                object? previous;
                // A failing getter leaves previous null instead of aborting the write.
                try { previous = item.GetValueNoType(); }
                catch { previous = null; }

                if (!TryConvert(raw, item.Type, out var converted, out var convertError))
                    return Task.FromResult<object>(McpResults.Error(convertError!));

                try
                {
                    // The return value is not used; whether the write took effect is judged by
                    // re-reading the value below.
                    ConfigService.TrySetValue(key, converted);
                }
                catch (Exception e)
                {
                    return Task.FromResult<object>(McpResults.Error($"写入失败：{e.Message}"));
                }

                object? current;
                try { current = item.GetValueNoType(); }
                catch { current = null; }

                // Values are compared by their string form. Writing the value a key already holds
                // gives changed=false and the 'did not take effect' message; for example, setting
                // true over true.
                var changed = !Equals(previous?.ToString(), current?.ToString());
                return Task.FromResult<object>(McpResults.Ok(
                    ("key", key),
                    ("before", previous),
                    ("after", current),
                    ("changed", changed),
                    ("message", changed
                        ? $"「{key}」已从 {previous} 改为 {current}。"
                        : $"写入没有生效，值仍然是 {current}。该键可能来自受保护的作用域，或者需要重启启动器。")
                ));
            },
        });
    }

    /// <summary>选要读的日志文件。传了文件名就必须在日志目录内解析。</summary>
    private static string? ResolveLogFile(string directory, string fileName)
    {
        // A missing directory yields null, which the tool reports as no log found.
        if (!Directory.Exists(directory))
            return null;

        if (!string.IsNullOrWhiteSpace(fileName))
        {
            // McpPath returns null for names that leave the directory, such as ../ segments,
            // absolute paths or links pointing outside.
            var resolved = McpPath.ResolveUnder(directory, fileName);
            return resolved != null && File.Exists(resolved) ? resolved : null;
        }

        // Newest by last write time; an enumeration error yields null.
        return Analysis.CrashLogAnalyzer.FindLatest(directory, "*.log");
    }

    /// <summary>只保留最后若干行，不把几 MB 的日志整个留在内存里。</summary>
    private static List<string>? ReadTailLines(string path, int maxLines)
    {
        try
        {
            // FileShare.ReadWrite lets the read succeed while another handle still has the file
            // open for writing.
            using var stream = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            // UTF-8 is assumed unless a byte-order mark says otherwise.
            using var reader = new StreamReader(stream, encoding: System.Text.Encoding.UTF8, detectEncodingFromByteOrderMarks: true);

            var buffer = new Queue<string>(maxLines);
            while (reader.ReadLine() is { } line)
            {
                if (buffer.Count == maxLines)
                    buffer.Dequeue();
                buffer.Enqueue(line);
            }
            return buffer.ToList();
        }
        catch
        {
            // An unreadable file yields null, which the tool reports as an error.
            return null;
        }
    }

    private static string ExtractLevel(string line)
    {
        // The level is the second bracketed token, and only when the line starts with '['.
        // '[12:00:01] [WRN] [Main] x' yields WRN, while a lowercase level or a line without the
        // prefix yields an empty string.
        var match = System.Text.RegularExpressions.Regex.Match(line, @"^\[[^\]]*\]\s*\[([A-Z]+)\]");
        return match.Success ? match.Groups[1].Value : "";
    }

    /// <summary>
    /// Short and long spellings share a rank, so either style compares correctly. Anything
    /// unrecognised, including an empty string, ranks with TRACE at 0.
    /// </summary>
    private static int Rank(string level) => level switch
    {
        "TRA" or "TRACE" => 0,
        "DBG" or "DEBUG" => 1,
        "INF" or "INFO" => 2,
        "WRN" or "WARN" => 3,
        "ERR" or "ERROR" => 4,
        "FTL" or "FATAL" => 5,
        _ => 0,
    };

    /// <summary>把自然语言值转成配置项需要的真实类型。失败返回原因。</summary>
    private static bool TryConvert(string raw, Type targetType, out object? value, out string? error)
    {
        value = null;
        error = null;
        var text = raw.Trim();

        if (targetType == typeof(bool))
        {
            if (bool.TryParse(text, out var b)) { value = b; return true; }
            // Besides true/false in any case, 1 and 0 are accepted; words such as 'yes' are
            // rejected.
            if (text is "1" or "0") { value = text == "1"; return true; }
            error = "这个配置项是布尔值，请传 true 或 false。";
            return false;
        }

        if (targetType == typeof(int))
        {
            // Integer style allows surrounding whitespace and a leading sign but no group
            // separators, so '1,024' fails.
            if (int.TryParse(text, System.Globalization.NumberStyles.Integer,
                System.Globalization.CultureInfo.InvariantCulture, out var i)) { value = i; return true; }
            error = "这个配置项是整数，请传数字。";
            return false;
        }

        if (targetType == typeof(double) || targetType == typeof(float))
        {
            // The invariant culture requires '.' as the decimal mark, so '0,5' fails. A float
            // target is parsed as a double and then narrowed.
            if (double.TryParse(text, System.Globalization.NumberStyles.Float,
                System.Globalization.CultureInfo.InvariantCulture, out var d))
            {
                value = targetType == typeof(float) ? (object)(float)d : d;
                return true;
            }
            error = "这个配置项是数字，请传小数。";
            return false;
        }

        if (targetType == typeof(string))
        {
            value = raw; // 字符串保留原始内容，不 trim
            return true;
        }

        if (targetType.IsEnum)
        {
            // Member names match without regard to case, and numeric text is accepted as well.
            if (Enum.TryParse(targetType, text, ignoreCase: true, out var e)) { value = e; return true; }
            error = $"这个配置项是枚举 {targetType.Name}，可选值：{string.Join("、", Enum.GetNames(targetType))}。";
            return false;
        }

        // 兜底：交给 ConfigService 自己转换
        value = text;
        // Other types report success with the trimmed text, so any conversion failure only shows
        // up when TrySetValue throws or when the re-read value is unchanged.
        return true;
    }
}

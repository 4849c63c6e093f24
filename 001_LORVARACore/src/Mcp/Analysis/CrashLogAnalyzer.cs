/*
 * Picks the most relevant crash artifact of a game instance and turns its text into a structured
 * CrashReport. AnalyzeInstance tries the newest crash-*.txt first, then latest.log, then
 * debug.log, and passes the chosen path to AnalyzeFile. AnalyzeFile reads at most the last 6 MiB
 * through ReadTail. It pulls the description, exception type, message and "Caused by" lines out
 * with multiline regexes, collects suspect mod packages from stack frames, and turns fixed text
 * patterns into hints. The first hint, if there is one, becomes the summary; ModDirectoryScanner
 * supplies the directory paths.
 */
using System.Text.RegularExpressions;
using LORVARA.Core.Minecraft;

namespace LORVARA.Core.Mcp.Analysis;

/// <summary>崩溃报告与 latest.log 分析。</summary>
public static class CrashLogAnalyzer
{
    /// <summary>
    /// Read cap of 6 * 1024 * 1024 = 6,291,456 bytes; larger files are read from their end, so the
    /// newest output is kept.
    /// </summary>
    private const long MaxReadBytes = 6 * 1024 * 1024;

    /// <summary>
    /// Returns null only when none of the three candidates exists. Any crash-*.txt wins even if
    /// latest.log is newer, because timestamps are compared only among crash reports.
    /// </summary>
    public static CrashReport? AnalyzeInstance(InstanceLocation location)
    {
        var crashDir = ModDirectoryScanner.CrashReports(location);
        var latest = FindLatest(crashDir, "crash-*.txt");
        if (latest is not null)
            return AnalyzeFile(latest, "crash-report");

        var logsDir = ModDirectoryScanner.Logs(location);
        var log = Path.Combine(logsDir, "latest.log");
        if (File.Exists(log))
            return AnalyzeFile(log, "latest.log");

        var debug = Path.Combine(logsDir, "debug.log");
        return File.Exists(debug) ? AnalyzeFile(debug, "debug.log") : null;
    }

    /// <summary>
    /// Returns the full path of the newest match by last write time, or null when the directory is
    /// missing or nothing matches. The Exists filter drops files that vanish between enumeration
    /// and FileInfo creation.
    /// </summary>
    public static string? FindLatest(string directory, string pattern)
    {
        if (!Directory.Exists(directory))
            return null;
        try
        {
            return Directory.EnumerateFiles(directory, pattern)
                .Select(p => new FileInfo(p))
                .Where(f => f.Exists)
                .OrderByDescending(f => f.LastWriteTime)
                .Select(f => f.FullName)
                .FirstOrDefault();
        }
        catch
        {
            // Enumeration failures, such as access denied, are treated the same as finding no
            // file.
            return null;
        }
    }

    /// <summary>分析单个日志/报告文件；source 标记来源类别（crash-report / latest.log / debug.log）。</summary>
    public static CrashReport AnalyzeFile(string path, string source)
    {
        // If reading fails, ReadTail returns "" and the analysis still runs, producing an empty
        // report with the fallback summary.
        var text = ReadTail(path, MaxReadBytes);
        // Splitting on '\n' and trimming '\r' handles both CRLF and LF logs; these lines feed only
        // the highlights and the tail, while the regexes run on the full text.
        var lines = text.Split('\n').Select(l => l.TrimEnd('\r')).ToList();

        // With CRLF input, Multiline's $ matches before '\n', so the captured text ends in '\r';
        // FirstMatch's Trim removes it.
        var description = FirstMatch(text, @"^Description:\s*(.+)$");
        // The optional prefix is tried first and left out of the group.
        // "java.lang.NullPointerException: x" gives "NullPointerException", while
        // "com.foo.BarException" keeps its full dotted name. The pattern is anchored at line
        // start.
        var exceptionType = FirstMatch(text,
            @"^(?:java\.lang\.|net\.minecraft\.|org\.spongepowered\.)?(\w+(?:\.\w+)*(?:Exception|Error))\b");
        // Not anchored at line start, so the message can come from a different line than
        // exceptionType; it captures everything after the first "Exception:" or "Error:" up to the
        // end of the line.
        var exceptionMessage = FirstMatch(text, @"(?:Exception|Error)(?::\s*)(.+)$");

        // Causes are kept in file order, trimmed, deduplicated and capped at 8; BuildHints treats
        // the last one as the innermost cause.
        var causes = Regex.Matches(text, @"^Caused by:\s*(.+)$", RegexOptions.Multiline)
            .Select(m => m.Groups[1].Value.Trim())
            .Distinct()
            .Take(8)
            .ToList();

        var suspects = ExtractSuspectMods(text);
        var hints = BuildHints(text, causes, suspects);

        // Keeps up to 12 frame lines of the form "at pkg.Class.method(", allowing up to two
        // slash-separated module prefixes and skipping JDK frames tagged java.base/.
        var highlights = lines
            .Where(l => Regex.IsMatch(l, @"^\s*at\s+(?:[^\s/(]+/){0,2}[\w$.]+\(") && !l.Contains("java.base/", StringComparison.Ordinal))
            .Take(12)
            .ToList();

        // Because BuildHints adds a suspect-mod warning whenever any non-library package shows up
        // in the stack, the summary then is at least that hint's title. With no hints and
        // exceptionType "NullPointerException", the summary is "崩溃类型：NullPointerException".
        var summary = hints.Count > 0
            ? hints[0].Title
            : exceptionType.Length > 0
                ? "崩溃类型：" + exceptionType
                : "没有识别出明确的崩溃特征，可能需要看完整日志。";

        // The last 40 lines of the text that was read, i.e. of the file's tail when it exceeds the
        // cap.
        var tail = string.Join('\n', lines.TakeLast(40));

        return new CrashReport
        {
            Source = source,
            SourcePath = path,
            Description = description,
            ExceptionType = exceptionType,
            ExceptionMessage = exceptionMessage,
            Causes = causes,
            SuspectMods = suspects,
            StackHighlights = highlights,
            Hints = hints,
            Summary = summary,
            Tail = tail,
        };
    }

    /// <summary>
    /// Each check runs independently, so several hints can be added. Check order fixes hints[0] and
    /// thus the summary; for example, the Mixin warning comes before the later error checks.
    /// </summary>
    private static List<CrashHint> BuildHints(string text, List<string> causes, List<string> suspects)
    {
        var hints = new List<CrashHint>();

        if (text.Contains("DuplicateModsFoundException", StringComparison.Ordinal)
            || text.Contains("duplicate mods", StringComparison.OrdinalIgnoreCase))
        {
            // Collects every "Mod ID: x" in the whole text, not only those near the duplicate
            // message.
            var dups = Regex.Matches(text, @"Mod ID:\s*(\S+)")
                .Select(m => m.Groups[1].Value).Distinct().ToList();
            Add("error", "mod 重复安装",
                dups.Count > 0 ? "重复的 mod：" + string.Join("、", dups) : "检测到 DuplicateModsFoundException。",
                "同一个 mod 在 mods 目录里有多份，只保留一份。用 lorvara_analyze_instance 可以直接看到是哪几个文件。");
        }

        if (text.Contains("Missing or unsupported mandatory dependencies", StringComparison.OrdinalIgnoreCase)
            || text.Contains("ModResolutionException", StringComparison.Ordinal))
        {
            // Accepts "Mod ID: x", "modId: x" and quoted forms such as "modId': 'x", keeping at
            // most 10 distinct ids.
            var missing = Regex.Matches(text, @"(?:Mod ID|modId)'?:\s*'?([\w-]+)")
                .Select(m => m.Groups[1].Value).Distinct().Take(10).ToList();
            Add("error", "缺少前置 mod",
                missing.Count > 0 ? "涉及：" + string.Join("、", missing) : "加载器报依赖解析失败。",
                "按提示的 modId 去下载页补装前置；装完再启动。");
        }

        if (text.Contains("NoSuchMethodError", StringComparison.Ordinal)
            || text.Contains("NoClassDefFoundError", StringComparison.Ordinal)
            || text.Contains("ClassNotFoundException", StringComparison.Ordinal))
        {
            Add("error", "类/方法找不到：mod 版本与游戏版本不匹配",
                "最常见的原因是 mod 是给另一个 MC 版本编译的，或者缺了它依赖的库 mod。",
                "用 lorvara_analyze_instance 看有没有 mc-version-mismatch 和 missing-dependency 两项。");
        }

        if (text.Contains("OutOfMemoryError", StringComparison.Ordinal))
        {
            Add("error", "内存不足",
                "Java 堆在运行中耗尽，通常是分配的内存不够或者有 mod 内存泄漏。",
                "把实例内存调到 6~8 GB；如果已经是 8 GB 还 OOM，用 lorvara_analyze_instance 看 mod 数量是否过多。");
        }

        if (text.Contains("Pixel format not accelerated", StringComparison.Ordinal)
            || text.Contains("Failed to create window", StringComparison.Ordinal)
            || text.Contains("GLFW error", StringComparison.Ordinal)
            || text.Split('\n').Any(l => l.Contains("OpenGL", StringComparison.Ordinal) && l.Contains("error", StringComparison.OrdinalIgnoreCase)))
        {
            Add("error", "显卡 / OpenGL 初始化失败",
                "游戏窗口创建不出来，一般是显卡驱动过旧、缺少 OpenGL 支持，或者在远程桌面/虚拟机里跑。",
                "更新显卡驱动；如果是核显老机器，可以试试关掉光影、降低 OpenGL 要求。");
        }

        if (text.Contains("UnsatisfiedLinkError", StringComparison.Ordinal))
        {
            Add("error", "本地库加载失败",
                "多为 LWJGL 版本与系统架构不匹配（例如 32 位 Java 跑 64 位库）。",
                "确认用的是 64 位 Java；如果装了自定义 LWJGL，先删掉换回默认。");
        }

        // The three words need only appear somewhere in the text, not on the same line.
        if (text.Contains("Mixin", StringComparison.Ordinal) && text.Contains("apply", StringComparison.OrdinalIgnoreCase)
            && text.Contains("failed", StringComparison.OrdinalIgnoreCase))
        {
            Add("warning", "Mixin 注入失败",
                "某个 mod 试图改动的游戏代码被另一个 mod 改过了，两者冲突。",
                "看 stack 里提到的类名属于哪个 mod，禁用其中一个；常见冲突组合是优化类 mod 之间。");
        }

        if (text.Contains("Could not find or load main class", StringComparison.Ordinal)
            || text.Contains("Error: Could not find or load", StringComparison.Ordinal))
        {
            Add("error", "版本 jar 损坏或缺失",
                "启动参数里的主类在 jar 里找不到，通常是版本文件下载不完整。",
                "在实例设置里重新下载该版本（或删掉 versions 下对应目录重装）。");
        }

        if (text.Contains("Exit Code: -1073740791", StringComparison.Ordinal)
            || text.Contains("0xC0000409", StringComparison.OrdinalIgnoreCase))
        {
            Add("error", "进程被系统强制终止（栈溢出保护）",
                "常见于显卡驱动崩溃或某个 mod 递归过深。",
                "先更新显卡驱动；仍然复现的话逐个禁用近期新装的 mod。");
        }

        if (suspects.Count > 0)
        {
            Add("warning", "可疑 mod",
                "栈里出现了这些 mod 的包名：" + string.Join("、", suspects),
                "先用 lorvara_disable_mod 把它们逐个禁用做二分排查，能最快定位问题源。");
        }

        // Because any suspect package adds a hint above, this fallback fires only when no pattern
        // matched and no suspects were found; causes[^1] is the last of the at most 8 kept causes.
        if (hints.Count == 0 && causes.Count > 0)
        {
            Add("info", "只抓到异常链，没匹配到已知模式",
                "最内层原因：" + causes[^1],
                "把完整的 crash-report 内容交给模型分析，或者按「最近装了什么 mod」的思路排查。");
        }

        return hints;

        // Local function that appends to the enclosing hints list, keeping every check above to
        // one call.
        void Add(string severity, string title, string detail, string suggestion)
        {
            hints.Add(new CrashHint
            {
                Severity = severity,
                Title = title,
                Detail = detail,
                Suggestion = suggestion,
            });
        }
    }

    /// <summary>
    /// Returns the first two package segments of each stack frame's class, excluding loader,
    /// library and JDK namespaces. Results are deduplicated case-insensitively, kept in order of
    /// first appearance, and capped at 12.
    /// </summary>
    private static List<string> ExtractSuspectMods(string text)
    {
        var skip = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "java", "javax", "jdk", "sun", "net.minecraft", "net.minecraftforge", "cpw",
            "org.spongepowered", "com.mojang", "org.lwjgl", "it.unimi", "io.netty",
            "org.apache", "com.google", "org.slf4j", "kotlin", "kotlinx", "org.jetbrains",
            "oshi", "com.electronwill", "org.objectweb", "net.fabricmc", "net.neoforged", "org.quiltmc",
        };
        var result = new List<string>();
        // Captures two to four segments before a final dot, e.g. "at com.example.foo.Bar.tick("
        // gives "com.example.foo.Bar", keyed as "com.example". A module prefix such as
        // "TRANSFORMER/create@0.5.1.f/" (Forge 1.17+) or "java.base/" is passed over.
        foreach (Match m in Regex.Matches(text, @"^\s*at\s+(?:[^\s/(]+/){0,2}([\w$]+(?:\.[\w$]+){1,3})\.", RegexOptions.Multiline))
        {
            var parts = m.Groups[1].Value.Split('.');
            var pkg = string.Join('.', parts.Take(2));
            // One-word entries (java, sun, cpw, ...) match the first segment. The prefix checks also
            // drop keys like "net.minecraftforge" that the set lists only by exact name.
            if (skip.Contains(pkg) || skip.Contains(parts[0]) || pkg.StartsWith("java.", StringComparison.Ordinal)
                || pkg.StartsWith("net.minecraft", StringComparison.Ordinal))
                continue;
            // Case-insensitive dedupe, matching the comparer of the skip set.
            if (!result.Contains(pkg, StringComparer.OrdinalIgnoreCase))
                result.Add(pkg);
            // Stops scanning once 12 distinct packages are collected, so later frames are ignored.
            if (result.Count >= 12)
                break;
        }
        return result;
    }

    /// <summary>
    /// Returns capture group 1 of the first multiline match, trimmed, or "" on no match; callers
    /// test Length rather than null.
    /// </summary>
    private static string FirstMatch(string text, string pattern)
    {
        var match = Regex.Match(text, pattern, RegexOptions.Multiline);
        return match.Success ? match.Groups[1].Value.Trim() : "";
    }

    /// <summary>
    /// FileShare.ReadWrite lets the file be opened while the game still holds latest.log for
    /// writing. Any failure, including a missing file or a sharing violation, yields "".
    /// </summary>
    private static string ReadTail(string path, long maxBytes)
    {
        try
        {
            using var fs = new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            // Small files are decoded whole, with BOM detection picking the encoding.
            if (fs.Length <= maxBytes)
            {
                using var sr = new StreamReader(fs, System.Text.Encoding.UTF8, true);
                return sr.ReadToEnd();
            }
            // Large files are read from the last maxBytes and decoded as UTF-8 without BOM
            // detection; the cut can fall mid-character, turning the first bytes into a
            // replacement character.
            fs.Seek(-maxBytes, SeekOrigin.End);
            var buffer = new byte[maxBytes];
            // A single Read may return fewer bytes than requested; only the bytes actually read
            // are decoded.
            var read = fs.Read(buffer, 0, buffer.Length);
            return System.Text.Encoding.UTF8.GetString(buffer, 0, read);
        }
        catch
        {
            return "";
        }
    }
}

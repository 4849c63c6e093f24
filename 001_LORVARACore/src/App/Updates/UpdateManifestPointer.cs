/*
 * Turns the body of a fallback update manifest into an owner/repo pair. Extract accepts a bare
 * line, a JSON string or a JSON object. It rejects empty or HTML bodies, expands the self keyword
 * and checks the result with LooksLikePointer. Parse then drops a URL's scheme and host, a
 * github.com/ prefix and a .git suffix, and splits out owner and repo. UpdateManifestPlanner.Build
 * calls Extract first and passes its result to Parse, and every failure surfaces as a
 * FormatException carrying a shortened preview of the text.
 */
using System;
using System.Linq;
using System.Text.Json.Nodes;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 后备更新清单（单仓库指针）的提取与解析
/// </summary>
/// <remarks>
/// <para>正文提取抽成纯函数：单指针格式问题在这里带回结论，出问题的那一层单独可断言</para>
/// </remarks>
public static class UpdateManifestPointer
{
    /* 只认一行单指针 owner/repo（可带 .git 或一整串 GitHub 链接） */

    /// <summary>
    /// 「指向清单自身的仓库」关键字（大小写不敏感）
    /// </summary>
    /// <remarks>
    /// 解析时展开成 <c>torranor/LORVARA-Max/releases/latest</c>
    /// </remarks>
    public const string SelfKeyword = "self";

    /// <summary>
    /// 仓库地址的长度上限（超出视为散播内容，而非合法指针）
    /// </summary>
    private const int MaxLength = 200;

    /* 提示文案里的原文上限 */
    private const int PreviewLength = 60;

    /// <summary>
    /// 已知的更新仓库候补键，由 <see cref="_FromObject"/> 按顺序查找
    /// </summary>
    private static readonly string[] KnownKeys = ["update", "repository", "repo", "target", "url", "latest"];

    /// <summary>
    /// 从一份后备更新清单正文里取出仓库地址
    /// </summary>
    /// <returns>
    /// 仓库地址，形如 <c>owner/repo</c>（owner/repo 的拆分由 <see cref="Parse"/> 完成）
    /// </returns>
    /// <exception cref="FormatException">
    /// 正文为空、是网页、不是合法的 JSON、没有写仓库地址，或内容不形如仓库指针
    /// </exception>
    public static string Extract(string body)
    {
        // Trimming whitespace, then a leading byte order mark, then whitespace again leaves the
        // first real character at text[0] even when the mark is surrounded by spaces; a null body
        // becomes empty.
        var text = (body ?? string.Empty).Trim().TrimStart('\uFEFF').Trim();
        if (text.Length == 0) throw new FormatException("清单是空的。");

        // 正文是网页时不把它当仓库地址解析
        if (text[0] == '<')
            throw new FormatException($"返回的是网页而不是清单（{_Preview(text)}），多半是通道被墙或仓库不可见。");

        string pointer;
        // Only bodies opening with a quote, bracket or brace go through JSON, so a plain line such
        // as o/r is used verbatim as the pointer.
        if (text[0] is '"' or '[' or '{')
        {
            JsonNode? node;
            try
            {
                node = JsonNode.Parse(text);
            }
            catch (Exception ex)
            {
                // Any parser exception is rewrapped as FormatException with the original as inner
                // exception, so callers only have to catch one type.
                throw new FormatException($"清单不是合法的 JSON（{_Preview(text)}）。", ex);
            }

            // A JSON string yields its trimmed value and an object goes to _FromObject; arrays,
            // numbers, booleans and a literal null all fall to empty, which the check below
            // reports as a missing address.
            pointer = node switch
            {
                JsonValue value when value.TryGetValue<string>(out var scalar) => scalar?.Trim() ?? string.Empty,
                JsonObject obj => _FromObject(obj),
                _ => string.Empty
            };
        }
        else
        {
            pointer = text;
        }

        if (pointer.Length == 0)
            throw new FormatException($"清单里没有写仓库地址（{_Preview(text)}）。");

        // Expansion happens before validation, so the bare keyword never reaches LooksLikePointer
        // from here.
        pointer = ResolveSelf(pointer);
        if (!LooksLikePointer(pointer))
            throw new FormatException($"清单内容「{_Preview(pointer)}」不是仓库指针，应该写成 owner/repo，例如 talroTix/LORVARA_Plus_OTA。");

        return pointer;
    }

    /// <summary>
    /// 展开「指向清单自身仓库」的关键字
    /// </summary>
    /// <remarks>
    /// 仅当去引号后的指针<b>恰好等于</b> <see cref="SelfKeyword"/>（大小写不敏感）时改写成
    /// <c>torranor/LORVARA-Max/releases/latest</c>；其余一切去引号后原样返回。
    /// 只按整词匹配，不做子串替换——<c>self</c> 碰巧出现在某个 URL 或 owner 里时必须不动
    /// </remarks>
    public static string ResolveSelf(string pointer)
    {
        // Surrounding quotes are removed before the whole-word comparison: 'Self' is expanded, but
        // myself/repo is returned unchanged.
        var trimmed = (pointer ?? string.Empty).Trim().Trim('"', '\'').Trim();
        return trimmed.Equals(SelfKeyword, StringComparison.OrdinalIgnoreCase)
            ? "torranor/LORVARA-Max/releases/latest"
            : trimmed;
    }

    /// <summary>
    /// 正文是否形如「仓库指针」
    /// </summary>
    public static bool LooksLikePointer(string pointer)
    {
        if (string.IsNullOrWhiteSpace(pointer)) return false;

        var text = pointer.Trim().Trim('"', '\'').Trim();
        if (text.Length > MaxLength || text.Length == 0) return false;
        if (text.Equals(SelfKeyword, StringComparison.OrdinalIgnoreCase)) return true;

        foreach (var ch in text)
        {
            if (char.IsWhiteSpace(ch) || char.IsControl(ch)) return false;
            // Whitespace, control characters, query and fragment markers, backslashes and bracket
            // characters anywhere in the text reject it outright.
            if (ch is '#' or '?' or '\\' or '<' or '>' or '[' or ']' or '{' or '}') return false;
        }

        if (text.StartsWith("http://", StringComparison.OrdinalIgnoreCase)
            || text.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
        {
            if (!Uri.TryCreate(text, UriKind.Absolute, out var uri)) return false;
            text = uri.AbsolutePath;
        }

        text = text.Trim('/');
        if (text.StartsWith("github.com/", StringComparison.OrdinalIgnoreCase))
            text = text["github.com/".Length..];

        var parts = text.Split('/', StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length < 2) return false;

        // Only the first two segments are checked, so trailing segments such as releases/latest
        // are allowed; neither of the two may be a dot segment or contain a colon.
        return parts.Take(2).All(part => part is { Length: > 0 }
            && part is not ("." or "..")
            && !part.Contains(':'));
    }

    /// <summary>
    /// 把一份后备更新清单正文解析成 <c>(owner, repo)</c>
    /// </summary>
    /// <returns>owner 与 repo（repo 已去掉 <c>.git</c> 后缀）</returns>
    /// <exception cref="FormatException">指针格式不符，或不形如 owner/repo</exception>
    public static (string Owner, string Repo) Parse(string pointer)
    {
        // Resolving and unquoting again lets Parse take raw text directly, not only what Extract
        // returned.
        var text = ResolveSelf(pointer).Trim().Trim('"', '\'').Trim();
        if (text.Length == 0) throw new FormatException("清单里没有写仓库地址。");

        // Any text that begins with http and forms an absolute URI is reduced to its path; other
        // text is kept as it is.
        if (text.StartsWith("http", StringComparison.OrdinalIgnoreCase)
            && Uri.TryCreate(text, UriKind.Absolute, out var uri))
        {
            text = uri.AbsolutePath;
        }

        text = text.Trim('/');
        if (text.StartsWith("github.com/", StringComparison.OrdinalIgnoreCase))
            text = text["github.com/".Length..];

        var parts = text.Split('/', StringSplitOptions.RemoveEmptyEntries);
        if (parts.Length < 2)
            throw new FormatException($"仓库地址「{_Preview(text)}」看不懂，应该写成 owner/repo，例如 talroTix/LORVARA_Plus_OTA。");

        var owner = parts[0].Trim();
        var repo = parts[1].Trim();
        if (repo.EndsWith(".git", StringComparison.OrdinalIgnoreCase))
            repo = repo[..^4];

        // This catches a repo segment that was only .git and is empty after the suffix is removed.
        if (owner.Length == 0 || repo.Length == 0)
            throw new FormatException($"仓库地址「{_Preview(text)}」看不懂，应该写成 owner/repo，例如 talroTix/LORVARA_Plus_OTA。");

        return (owner, repo);
    }

    /// <summary>
    /// 从 JSON 对象里拣出仓库地址：先按已知键名找，找不到再看是否只有一个字符串值可用
    /// </summary>
    private static string _FromObject(JsonObject obj)
    {
        // The order of KnownKeys sets priority: when both update and url hold strings, update
        // wins; non-string or blank values are skipped.
        foreach (var key in KnownKeys)
        {
            if (obj[key] is JsonValue v && v.TryGetValue<string>(out var s) && !string.IsNullOrWhiteSpace(s))
                return s.Trim();
        }

        // 只有一个字符串属性时，无需强制键名
        var stringValues = new System.Collections.Generic.List<string>();
        foreach (var kv in obj)
        {
            if (kv.Value is JsonValue v && v.TryGetValue<string>(out var s) && !string.IsNullOrWhiteSpace(s))
                stringValues.Add(s);
        }

        // With two or more usable string values the choice is ambiguous, so empty is returned and
        // Extract reports that no address was written.
        return stringValues.Count == 1 ? stringValues[0].Trim() : string.Empty;
    }

    private static string _Preview(string text)
    {
        var cleaned = text.Replace('\r', ' ').Replace('\n', ' ').Trim();
        // Line breaks become spaces and the text is cut to 60 characters plus an ellipsis, so
        // messages stay on one line.
        return cleaned.Length <= PreviewLength ? cleaned : cleaned[..PreviewLength] + "…";
    }
}

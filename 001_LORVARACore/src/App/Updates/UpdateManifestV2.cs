/*
 * Turns the text of a multi-source update manifest into a deduplicated list of sources ordered by
 * weight, and throws FormatException only when not even one usable source is left. Parse cleans up
 * the text and parses it as JSON. _CollectEntries flattens the top level into candidate nodes, and
 * _ToEntry turns each node into an entry, recording its reasons in the shared problems list and
 * skipping the node if it fails. A failing entry does not stop the others. The problems that were
 * collected come back with the result, or they are folded into the exception message.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 多源清单的解析。
/// <para>
/// 本类只管把「一段文本」解析成一个规整的源列表，
/// 「那段文本从哪儿拿来」是通道的事（见 <see cref="UpdateManifestPointer"/>）。
/// </para>
/// </summary>
public static class UpdateManifestV2
{
    /// <summary>官方源：这是上游维护的那一份，优先级最高。</summary>
    public const string TierOfficial = "official";

    /// <summary>
    /// 镜像源：内容与官方源一致，只是位置不同——国内镜像、CDN 加速这一类。
    /// 优先级最高的下一档。
    /// </summary>
    public const string TierMirror = "mirror";

    /// <summary>备用源：临时替代、应急用的，可能滞后于官方。</summary>
    public const string TierBackup = "backup";

    /// <summary>第三方源：社区作者自己发、不属于上游团队的，公信力最低。</summary>
    public const string TierCommunity = "community";

    /// <summary>认不出 tier 时取的默认权重。</summary>
    public const int DefaultWeight = 50;

    /// <summary>
    /// 条目数的硬上限。
    /// 不能让文件大小决定「我们要探测的仓库有多少个」。
    /// </summary>
    private const int MaxSources = 16;

    /// <summary>错误提示里回显的正文预览长度。</summary>
    private const int PreviewLength = 60;

    /// <summary>
    /// Each array is searched front to back, so the first key that matches wins. For example, an
    /// object with both "sources" and "mirrors" only uses "sources".
    /// </summary>
    private static readonly string[] ListKeys = ["sources", "repositories", "repos", "mirrors", "servers", "nodes"];
    private static readonly string[] PointerKeys = ["repo", "repository", "update", "target", "url", "latest", "pointer"];
    private static readonly string[] TierKeys = ["tier", "level", "kind", "role", "class"];
    private static readonly string[] WeightKeys = ["weight", "priority", "score", "rank"];

    /// <summary>把一个 tier 的写法归一成固定权重，认不出来就是 <see cref="DefaultWeight"/>。</summary>
    public static int WeightOfTier(string tier) => (tier ?? string.Empty).Trim().ToLowerInvariant() switch
    {
        TierOfficial or "primary" or "main" or "官方" => 100,
        TierMirror or "cdn" or "镜像" => 70,
        TierBackup or "fallback" or "备用" => 40,
        TierCommunity or "thirdparty" or "第三方" => 25,
        _ => DefaultWeight,
    };

    /// <summary>
    /// 把一段清单文本解析成 <see cref="UpdateManifestV2Result"/>。
    /// <para>
    /// 支持两种写法：顶层一个数组（每个元素就是一个源），或者顶层一个带
    /// <c>sources</c>/<c>mirrors</c> 这种数组字段的对象。
    /// 两种都认不出来才抛 <see cref="FormatException"/>，
    /// 错误里带上正文的一段预览，方便在界面上直接摆给用户看。
    /// </para>
    /// </summary>
    public static UpdateManifestV2Result Parse(string? body)
    {
        // A leading BOM is not removed by the first Trim, so the order here is: trim, strip the
        // BOM, then trim again. This also clears any whitespace that comes after the BOM.
        var text = (body ?? string.Empty).Trim().TrimStart('\uFEFF').Trim();
        if (text.Length == 0)
        {
            throw new FormatException("多源清单是空的。");
        }

        // Any body whose first visible character is '<' is treated as an HTML page, before JSON
        // parsing is even tried.
        if (text[0] == '<')
        {
            // 拿到的是 HTML：明确告诉用户是网络问题，别让人去查格式。
            throw new FormatException(
                $"返回的是网页而不是多源清单（{_Preview(text)}），多半是通道被墙或仓库不可见。");
        }

        JsonNode? root;
        try
        {
            root = JsonNode.Parse(text);
        }
        catch (Exception ex)
        {
            // Every parser exception becomes a FormatException carrying a preview of the text, and
            // the original is kept as the inner exception.
            throw new FormatException($"多源清单不是合法的 JSON（{_Preview(text)}）。", ex);
        }

        var problems = new List<string>();
        // A JSON literal null yields a null root. That adds a problem, produces no entries, and
        // ends in the "no usable address" exception below.
        var raw = _CollectEntries(root, problems);

        var entries = new List<UpdateSourceEntry>();
        foreach (var node in raw)
        {
            // The cap counts accepted entries, not raw nodes, because skipped and merged nodes
            // never grow the list. With 17 distinct valid nodes, 16 are kept, one problem is
            // added, and the loop stops.
            if (entries.Count >= MaxSources)
            {
                problems.Add($"源数量超过 {MaxSources} 个，后面的已忽略。");
                break;
            }

            var entry = _ToEntry(node, problems);
            if (entry is null)
            {
                continue;
            }

            // Owner and repo are matched case-insensitively. On a duplicate only a strictly higher
            // weight replaces the entry, so with equal weights the first one stays.
            var same = entries.FindIndex(x =>
                x.Owner.Equals(entry.Owner, StringComparison.OrdinalIgnoreCase) &&
                x.Repo.Equals(entry.Repo, StringComparison.OrdinalIgnoreCase));
            if (same < 0)
            {
                entries.Add(entry);
            }
            else if (entries[same].Weight < entry.Weight)
            {
                // 同一个仓库写了两次的时候留权重高的那条。
                entries[same] = entry;
            }
        }

        // Only an empty result throws. If at least one entry survives, the skipped ones are
        // reported only through Problems.
        if (entries.Count == 0)
        {
            var why = problems.Count > 0
                ? "问题：" + string.Join("；", problems)
                : string.Empty;
            throw new FormatException($"多源清单里没有一个可用的仓库地址（{_Preview(text)}）。{why}");
        }

        // The LINQ ordering is stable, with the higher weight first and the pointer text compared
        // ordinally as the tiebreak. This gives the same order every time.
        return new UpdateManifestV2Result
        {
            Sources = entries
                .OrderByDescending(x => x.Weight)
                .ThenBy(x => x.Pointer, StringComparer.Ordinal)
                .ToList(),
            Problems = problems,
        };
    }

    /// <summary>
    /// 把清单顶层摊平成「一串要逐个识别的节点」：
    /// 顶层数组直接用元素，顶层对象就去找它的源列表，找不到就按单指针写法认。
    /// </summary>
    private static List<JsonNode> _CollectEntries(JsonNode? root, List<string> problems)
    {
        var nodes = new List<JsonNode>();
        switch (root)
        {
            case JsonArray array:
                // Array elements are taken as they are, including null elements. _ToEntry reports
                // those as unrecognised.
                nodes.AddRange(array);
                break;

            case JsonObject obj:
                foreach (var key in ListKeys)
                {
                    if (obj[key] is JsonArray list)
                    {
                        nodes.AddRange(list);
                        // Returns at the first list key holding an array. A key holding anything
                        // else is passed over, and the next key is tried.
                        return nodes;
                    }
                }

                // 没有源列表但本身能当一个指针解析——单源也是清单的合法写法。
                try
                {
                    // The whole object is serialised back to JSON for the pointer extractor. Its
                    // result is wrapped as a string node, so _ToEntry handles it like a plain
                    // string element.
                    var pointer = UpdateManifestPointer.Extract(obj.ToJsonString());
                    nodes.Add(JsonValue.Create(pointer)!);
                }
                catch (FormatException ex)
                {
                    throw new FormatException(
                        $"多源清单里既没有源列表，也不是单指针写法：{ex.Message}", ex);
                }

                break;

            // A top-level JSON string counts as a single pointer.
            case JsonValue value when value.TryGetValue<string>(out var text):
                nodes.Add(JsonValue.Create(text)!);
                break;

            default:
                problems.Add("清单顶层既不是数组也不是对象。");
                break;
        }

        return nodes;
    }

    /// <summary>把一个候选节点归一成 <see cref="UpdateSourceEntry"/>。写不出来返回 null 并登记原因。</summary>
    private static UpdateSourceEntry? _ToEntry(JsonNode? node, List<string> problems)
    {
        string? pointer;
        string? tier = null;
        int? weight = null;

        switch (node)
        {
            case JsonValue value when value.TryGetValue<string>(out var text):
                pointer = text;
                break;

            case JsonObject obj:
                // Pointer keys are tried in PointerKeys order. _FirstString already trims the
                // value and ignores blank or non-string values.
                pointer = _FirstString(obj, PointerKeys);
                if (string.IsNullOrWhiteSpace(pointer))
                {
                    // 兜底：对象里只有一个非空字符串值就当它是。
                    var candidates = obj
                        .Where(pair => pair.Value is JsonValue v && v.TryGetValue<string>(out _))
                        .Select(pair => pair.Value!.GetValue<string>())
                        .Where(s => !string.IsNullOrWhiteSpace(s))
                        .ToList();
                    // The fallback only works when exactly one value is unambiguous.
                    // {"addr":"a/b","note":""} gives "a/b", while two non-blank strings give no
                    // pointer.
                    if (candidates.Count == 1)
                    {
                        pointer = candidates[0];
                    }
                }

                // Tier and weight are read only from object entries. String entries always fall
                // back to the default tier below.
                tier = _FirstString(obj, TierKeys);
                weight = _FirstInt(obj, WeightKeys);
                break;

            default:
                problems.Add($"无法识别的条目（{node?.GetType().Name ?? "null"}），已跳过。");
                return null;
        }

        if (string.IsNullOrWhiteSpace(pointer))
        {
            problems.Add("有条目没有写仓库地址，已跳过。");
            return null;
        }

        // The cheap shape check runs first, so obvious non-addresses get a "does not look like an
        // address" message instead of a parse error.
        if (!UpdateManifestPointer.LooksLikePointer(pointer))
        {
            problems.Add($"「{_Preview(pointer)}」不像仓库地址，已跳过。");
            return null;
        }

        (string Owner, string Repo) at;
        try
        {
            at = UpdateManifestPointer.Parse(pointer);
        }
        catch (FormatException ex)
        {
            // 能被 LooksLikePointer 放行但真解析不出来的情形。
            // 单条坏了不该拖垮整份清单——其他源还能用。
            problems.Add($"「{_Preview(pointer)}」解析失败：{ex.Message}");
            return null;
        }

        // A missing tier becomes mirror, with weight 70. A given tier is only lowercased and not
        // mapped to its canonical name, so "官方" is stored as it is but still weighs 100. An
        // explicit weight always takes precedence over the tier.
        var resolvedTier = string.IsNullOrWhiteSpace(tier)
            ? TierMirror
            : tier.Trim().ToLowerInvariant();
        return new UpdateSourceEntry(
            at.Owner,
            at.Repo,
            weight ?? WeightOfTier(resolvedTier),
            resolvedTier);
    }

    /// <summary>
    /// Returns the trimmed first non-blank string, in key order. A key holding a number or a blank
    /// string is skipped in favour of the next key.
    /// </summary>
    private static string? _FirstString(JsonObject obj, IEnumerable<string> keys)
    {
        foreach (var key in keys)
        {
            if (obj[key] is JsonValue value && value.TryGetValue<string>(out var text) && !string.IsNullOrWhiteSpace(text))
            {
                return text.Trim();
            }
        }

        return null;
    }

    /// <summary>
    /// A key whose value can't be turned into an int, such as a boolean, falls through to the next
    /// key. Null means no key gave a number.
    /// </summary>
    private static int? _FirstInt(JsonObject obj, IEnumerable<string> keys)
    {
        foreach (var key in keys)
        {
            if (obj[key] is not JsonValue value)
            {
                continue;
            }

            if (value.TryGetValue<int>(out var asInt))
            {
                return asInt;
            }

            // Fractional weights are rounded with Math.Round's default midpoint-to-even rule, so
            // 70.6 gives 71 and 2.5 gives 2.
            if (value.TryGetValue<double>(out var asDouble))
            {
                return (int)Math.Round(asDouble);
            }

            // Numeric strings such as " 80 " are also accepted, parsed with the invariant culture
            // and an optional sign.
            if (value.TryGetValue<string>(out var asText)
                && int.TryParse(asText.Trim(), System.Globalization.NumberStyles.Integer,
                    System.Globalization.CultureInfo.InvariantCulture, out var parsed))
            {
                return parsed;
            }
        }

        return null;
    }

    /// <summary>错误提示用的文本预览：压成一行，截断到 <see cref="PreviewLength"/>。</summary>
    private static string _Preview(string text)
    {
        // Line breaks become spaces so that the message stays on one line. Anything over 60
        // characters is cut to 60, and an ellipsis is added.
        var oneLine = text.Replace('\r', ' ').Replace('\n', ' ').Trim();
        return oneLine.Length <= PreviewLength ? oneLine : oneLine[..PreviewLength] + "…";
    }
}

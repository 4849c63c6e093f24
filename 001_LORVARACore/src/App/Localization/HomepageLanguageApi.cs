/*
 * Picks which language variant of homepage content to show. For JSON envelope text, SelectContent
 * returns the string for the current language, falling back from the exact code to its leading
 * segment and then to "default"; any other text passes through unchanged. For a built WPF tree,
 * ApplyToTree walks containers, keeps the matching or default card among children tagged "lang:"
 * and detaches the other variants. Both paths compare codes through NormalizeCode, so "zh_CN" and
 * "zh-cn" are equal.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Json;
using System.Windows;
using System.Windows.Controls;
using LORVARA.Core.Logging;

namespace LORVARA.Core.App.Localization;

/// <summary>
/// 主页内容的语言处理：语言标记匹配、信封式(JSON)主页内容语言选择，
/// 以及在 WPF 视觉树上挑出当前语言的卡片。
/// </summary>
public static class HomepageLanguageApi
{
    /// <summary>主页控件上用于标记语言变体的 `Tag` 前缀（例如 <c>lang:zh-CN</c>）。</summary>
    public const string LanguageTagPrefix = "lang:";

    /// <summary>"当前语言没有自己的卡片时"显示的卡片 `Tag`（例如 <c>lang:default</c>，不区分大小写）。</summary>
    public const string DefaultLanguageTag = "lang:default";

    /// <summary>把语言码规范化为小写、连字符写法（<c>zh_CN</c>、<c>ZH-CN</c> → <c>zh-cn</c>）。</summary>
    public static string NormalizeCode(string? code)
    {
        // Null, empty and whitespace-only codes all become the empty string, which the matching
        // methods treat as no language.
        if (string.IsNullOrWhiteSpace(code)) return string.Empty;
        return code.Trim().Replace('_', '-').ToLowerInvariant();
    }

    /// <summary>取语言码里连字符之前的那一段（<c>zh-cn</c> → <c>zh</c>，<c>en</c> → <c>en</c>）。</summary>
    public static string GetNeutralCode(string? code)
    {
        var normalized = NormalizeCode(code);
        var dash = normalized.IndexOf('-');
        // Because the test is dash > 0, a code that starts with a dash, such as "-x", is returned
        // whole rather than as an empty segment.
        return dash > 0 ? normalized[..dash] : normalized;
    }

    /// <summary>`Tag` 是不是一个带有 <see cref="LanguageTagPrefix"/> 前缀的字符串标记。</summary>
    public static bool IsLanguageTag(object? tag)
        => tag is string s && s.StartsWith(LanguageTagPrefix, StringComparison.OrdinalIgnoreCase);

    /// <summary>此控件的标记是否匹配某种语言（精确匹配 <c>lang:zh-cn</c>，或 <c>lang:zh</c> 与当前变体 <c>zh-cn</c> 兼容）。</summary>
    public static bool IsLanguageTagMatch(object? tag, string? languageCode)
    {
        if (!IsLanguageTag(tag)) return false;
        // The prefix is cut by length; StartsWith ignored case, so a tag written "LANG:zh" is read
        // the same way.
        var tagValue = ((string)tag!)[LanguageTagPrefix.Length..];
        var target = NormalizeCode(languageCode);
        if (target.Length == 0) return false;

        var tagCode = NormalizeCode(tagValue);
        if (tagCode.Length == 0) return false;

        // Example: tag "lang:zh" against "zh-CN" matches through the neutral "zh"; tag
        // "lang:zh-tw" does not match "zh-cn", and tag "lang:zh-cn" does not match a plain "zh".
        return string.Equals(tagCode, target, StringComparison.Ordinal)
            || string.Equals(tagCode, GetNeutralCode(target), StringComparison.Ordinal);
    }

    /// <summary>此控件是否为"应急兜底"卡片（不区分大小写的 <c>lang:default</c>）。</summary>
    public static bool IsDefaultLanguageTag(object? tag)
        => tag is string s && string.Equals(s.Trim(), DefaultLanguageTag, StringComparison.OrdinalIgnoreCase);

    /// <summary>
    /// 从原始 <c>.json</c> 主页内容里选出当前语言的 <c>content</c> 原文。
    /// 不是信封格式（原始 XAML、Markdown、无法解析或非对象 JSON）时原样返回输入，
    /// 信封里既没有当前语言也没有 default 分支时返回空串。
    /// 调用方负责把返回值当 XAML 还是 Markdown 渲染。
    /// </summary>
    public static string SelectContent(string? rawContent, string? languageCode)
    {
        // Null becomes the empty string; whitespace-only input is returned exactly as given.
        if (string.IsNullOrWhiteSpace(rawContent)) return rawContent ?? string.Empty;

        var trimmedStart = rawContent.TrimStart();
        // Only text whose first non-blank character is '{' is parsed, so arrays, XAML and Markdown
        // skip parsing entirely.
        if (trimmedStart.Length == 0 || trimmedStart[0] != '{') return rawContent; // 非 JSON 原样返回

        JsonDocument? document = null;
        try
        {
            // Comments and trailing commas are accepted so that hand-edited envelopes still parse;
            // malformed JSON falls back to the raw text.
            document = JsonDocument.Parse(rawContent, new JsonDocumentOptions
            {
                CommentHandling = JsonCommentHandling.Skip,
                AllowTrailingCommas = true,
            });
        }
        catch (JsonException)
        {
            return rawContent;
        }

        using (document)
        {
            var root = document.RootElement;
            if (root.ValueKind != JsonValueKind.Object) return rawContent;

            // The object counts as an envelope only if "languages" is an object or "default" is a
            // string; a "default" of any other kind is ignored.
            var hasLanguages = root.TryGetProperty("languages", out var langs) && langs.ValueKind == JsonValueKind.Object;
            var hasDefault = root.TryGetProperty("default", out var defaultElem) && defaultElem.ValueKind == JsonValueKind.String;
            if (!hasLanguages && !hasDefault) return rawContent; // 不是信封格式

            // Example: {"languages":{"en":"A"},"default":"B"} with "fr-FR" finds neither "fr-fr"
            // nor "fr", so "B" is returned.
            var picked = hasLanguages ? _SelectFromLanguages(langs, languageCode) : null;
            if (picked != null) return picked;
            if (hasDefault) return defaultElem.GetString() ?? string.Empty;
            LogWrapper.Warn("HomepageLanguage", $"主页语言信封中没有当前语言（{languageCode}）的分支，也没有 default 分支，主页将显示为空白");
            return string.Empty;
        }
    }

    private static string? _SelectFromLanguages(JsonElement languages, string? languageCode)
    {
        // Keys are normalized the same way, so a key written "zh_CN" matches the target "zh-cn".
        var target = NormalizeCode(languageCode);
        var neutral = GetNeutralCode(target);

        // 先完整匹配（zh-cn ↔ zh-cn），再退到主版本号（en-us 缺失时退 en，zh-cn 缺失时退 zh）。
        foreach (var prop in languages.EnumerateObject())
        {
            // When several keys normalize to the target, the first one wins. If that branch is not
            // a string, the method returns null at once and the neutral pass is never tried.
            if (string.Equals(NormalizeCode(prop.Name), target, StringComparison.Ordinal))
            {
                // A branch that is not a string (null, number, object) yields null here, so the
                // caller falls back to "default".
                return prop.Value.ValueKind == JsonValueKind.String ? prop.Value.GetString() : null;
            }
        }
        if (neutral.Length > 0)
        {
            foreach (var prop in languages.EnumerateObject())
            {
                if (string.Equals(NormalizeCode(prop.Name), neutral, StringComparison.Ordinal))
                {
                    return prop.Value.ValueKind == JsonValueKind.String ? prop.Value.GetString() : null;
                }
            }
        }
        return null;
    }

    /// <summary>
    /// 在一棵 WPF 视觉树上应用主页语言选择，返回因语言变体而从树里移除的元素个数。
    /// 被排除的语言变体分支从父节点里移除，保留下来的变体被重新设为可见。
    ///
    /// 规则（对每个容器，只对其直接的语言变体子元素分组，再递归处理仍挂着的子元素）：
    ///   - 存在匹配当前语言的变体，则这些变体保留（显示）、其余变体移除；
    ///   - 否则存在带 <see cref="DefaultLanguageTag"/> 的应急变体，则它保留（显示）、其余变体移除；
    ///   - 否则所有变体都不动；
    ///   - 无变体（普通结构）一律不动。
    /// </summary>
    public static int ApplyToTree(DependencyObject? root, string? languageCode)
        => ApplyToTree(root, languageCode, out _);

    /// <summary>与 <see cref="ApplyToTree(DependencyObject?,string?)"/> 相同，额外返回被重新设为可见的变体个数。</summary>
    public static int ApplyToTree(DependencyObject? root, string? languageCode, out int revealed)
    {
        revealed = 0;
        if (root is null) return 0;
        var removed = 0;
        // Only the root's descendants are judged; the root itself is never removed, even if its
        // own Tag is a language tag.
        _ProcessChildren(root, languageCode, ref removed, ref revealed);
        return removed;
    }

    private static void _ProcessChildren(DependencyObject parent, string? languageCode, ref int removed, ref int revealed)
    {
        // Only FrameworkElement children are considered, since Tag lives there; the array is a
        // snapshot taken before any removal.
        var children = _GetChildren(parent).OfType<FrameworkElement>().ToArray();
        if (children.Length == 0) return;

        var variants = children.Where(child => IsLanguageTag(child.Tag)).ToArray();
        if (variants.Length > 0)
        {
            var matched = variants.Where(child => IsLanguageTagMatch(child.Tag, languageCode)).ToArray();
            var defaults = variants.Where(child => IsDefaultLanguageTag(child.Tag)).ToArray();
            // A match takes precedence over the default card: when matched is non-empty,
            // default-tagged siblings are removed like any other variant.
            var keep = matched.Length > 0 ? matched : defaults;
            foreach (var child in keep)
                if (_Reveal(child))
                    revealed++;
            foreach (var child in variants)
                if (!keep.Contains(child) && keep.Length > 0 && _RemoveChild(parent, child)) removed++;
        }

        // 遍历副本——子元素可能已经被移除
        foreach (var child in children)
        {
            // Variants removed above are skipped along with their subtrees; kept and untagged
            // children are processed recursively.
            if (!_IsStillAttached(parent, child)) continue;
            _ProcessChildren(child, languageCode, ref removed, ref revealed);
        }
    }

    /// <summary>把保留下来的语言卡片设为可见。</summary>
    private static bool _Reveal(FrameworkElement element)
    {
        // Only an actual change to Visible counts toward revealed.
        if (element.Visibility == Visibility.Visible) return false;
        element.Visibility = Visibility.Visible;
        return true;
    }

    /// <summary>
    /// ContentControl content that is not a DependencyObject, such as plain text, contributes no
    /// children, and neither does a Decorator with no child.
    /// </summary>
    private static IEnumerable<DependencyObject> _GetChildren(DependencyObject parent) => parent switch
    {
        Panel panel => panel.Children.OfType<DependencyObject>(),
        Decorator { Child: { } child } => new[] { (DependencyObject)child },
        ContentControl { Content: DependencyObject content } => new[] { content },
        ItemsControl items => items.Items.OfType<DependencyObject>(),
        _ => System.Array.Empty<DependencyObject>(),
    };

    private static bool _RemoveChild(DependencyObject parent, DependencyObject child)
    {
        switch (parent)
        {
            case Panel panel when child is UIElement element && panel.Children.Contains(element):
                panel.Children.Remove(element);
                return true;
            case Decorator decorator when ReferenceEquals(decorator.Child, child):
                decorator.Child = null;
                return true;
            case ContentControl { Content: var content } control when ReferenceEquals(content, child):
                control.Content = null;
                return true;
            // ItemsControl parents and other container kinds land here, so their variants stay in
            // place and are not counted as removed.
            default:
                return false;
        }
    }

    private static bool _IsStillAttached(DependencyObject parent, DependencyObject child) => parent switch
    {
        Panel panel => panel.Children.Contains(child as UIElement),
        Decorator decorator => ReferenceEquals(decorator.Child, child),
        ContentControl content => ReferenceEquals(content.Content, child),
        _ => true, // 其他容器一律视为仍挂着
    };
}

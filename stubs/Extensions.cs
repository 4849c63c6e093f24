// Stand-in for MeloongCore.Extensions (the maker's library, not served): the extension methods the app calls.
using Newtonsoft.Json.Linq;

namespace MeloongCore.Extensions;

public static class StringExtensions
{
    /// <summary>把 JSON 文本解析为 <see cref="JToken"/>。</summary>
    public static JToken DeserializeJson(this string text) => JToken.Parse(text);

    /// <summary>每次运行都相同的哈希值（FNV-1a），不像 <see cref="string.GetHashCode()"/> 那样随进程变化。</summary>
    public static uint GetStableHashCode(this string text)
    {
        var hash = 2166136261u;
        foreach (var c in text)
            hash = (hash ^ c) * 16777619u;
        return hash;
    }
}

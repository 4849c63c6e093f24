/*
 * Shared lenient JSON settings: the serializer and document readers skip comments and accept
 * trailing commas, and the serializer also takes web defaults such as camelCase names and
 * case-insensitive matching.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace LORVARA.Core.Utils;

/// <summary>宽松的 JSON 设置：跳过注释、允许尾随逗号。</summary>
public static class JsonCompat
{
    /// <summary>
    /// Web defaults also let numbers be read from JSON strings.
    /// </summary>
    public static readonly JsonSerializerOptions SerializerOptions = new(JsonSerializerDefaults.Web)
    {
        ReadCommentHandling = JsonCommentHandling.Skip,
        AllowTrailingCommas = true
    };

    public static readonly JsonNodeOptions NodeOptions = new();

    public static readonly JsonDocumentOptions DocumentOptions = new()
    {
        CommentHandling = JsonCommentHandling.Skip,
        AllowTrailingCommas = true
    };
}

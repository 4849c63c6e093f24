/*
 * Builds the JSON Schema that describes a tool's parameters, and reads the matching arguments a
 * client sends. McpParams collects properties through chained calls that each return the same
 * builder, and Build emits deep copies, so later calls do not alter a schema already handed out.
 * McpArguments reads the root element leniently: absent, null or wrongly typed values give a
 * fallback, and strings are parsed as booleans or integers where possible.
 */
using System.Text.Json;
using System.Text.Json.Nodes;

namespace LORVARA.Core.Mcp;

/// <summary>工具参数的 JSON Schema 构造器。</summary>
public sealed class McpParams
{
    private readonly JsonObject _properties = new();
    private readonly JsonArray _required = new();

    public McpParams Str(string name, string description, bool required = false, string[]? oneOf = null)
    {
        var property = Add(name, "string", description, required);
        if (oneOf != null) property["enum"] = new JsonArray(oneOf.Select(v => (JsonNode?)v).ToArray());
        return this;
    }

    public McpParams Bool(string name, string description)
    {
        // Boolean parameters, like string lists, are never marked required.
        Add(name, "boolean", description, false);
        return this;
    }

    public McpParams Int(string name, string description, bool required = false, int? min = null, int? max = null)
    {
        var property = Add(name, "integer", description, required);
        // The bounds go only into the schema; McpArguments.Int does not check them.
        if (min != null) property["minimum"] = min;
        if (max != null) property["maximum"] = max;
        return this;
    }

    public McpParams StrList(string name, string description)
    {
        Add(name, "array", description, false)["items"] = new JsonObject { ["type"] = "string" };
        return this;
    }

    public JsonObject Build() => new()
    {
        ["type"] = "object",
        ["properties"] = _properties.DeepClone(),
        ["required"] = _required.DeepClone()
    };

    private JsonObject Add(string name, string type, string description, bool required)
    {
        var property = new JsonObject { ["type"] = type, ["description"] = description };
        // Adding the same name again replaces the earlier property.
        _properties[name] = property;
        if (required) _required.Add(name);
        return property;
    }
}

/// <summary>tools/call 传来的参数。缺少的参数取回退值；类型不对时尽量按字符串转换。</summary>
public sealed class McpArguments(JsonElement root)
{
    /// <summary>参数缺失或为 null 时返回 null。</summary>
    public string? Str(string name) => Get(name) is { } value
        ? value.ValueKind == JsonValueKind.String ? value.GetString() : value.GetRawText()
        : null;

    /// <summary>
    /// The single-argument Str returns raw JSON text for values that are not strings, so a number 5
    /// yields "5" here, and only a missing or null value uses the fallback.
    /// </summary>
    public string Str(string name, string fallback) => Str(name) ?? fallback;

    /// <summary>
    /// Accepts JSON true or false, or a string that bool.TryParse accepts such as "True"; a number
    /// such as 1 falls through to the fallback.
    /// </summary>
    public bool Bool(string name, bool fallback = false) => Get(name) switch
    {
        { ValueKind: JsonValueKind.True } => true,
        { ValueKind: JsonValueKind.False } => false,
        { ValueKind: JsonValueKind.String } value when bool.TryParse(value.GetString(), out var parsed) => parsed,
        _ => fallback
    };

    /// <summary>
    /// TryGetInt32 fails for fractions and for values outside int range, so 2.5 or 3000000000 give
    /// the fallback, while a string such as "42" is parsed.
    /// </summary>
    public int Int(string name, int fallback) => Get(name) switch
    {
        { ValueKind: JsonValueKind.Number } value when value.TryGetInt32(out var number) => number,
        { ValueKind: JsonValueKind.String } value when int.TryParse(value.GetString(), out var parsed) => parsed,
        _ => fallback
    };

    /// <summary>字符串数组；参数缺失或不是数组时返回 null。</summary>
    public List<string>? StrList(string name) => Get(name) is { ValueKind: JsonValueKind.Array } value
        ? value.EnumerateArray().Select(v => v.ValueKind == JsonValueKind.String ? v.GetString()! : v.GetRawText()).ToList()
        : null;

    /// <summary>
    /// A root that is not a JSON object makes every lookup miss, and a JSON null counts as absent.
    /// </summary>
    private JsonElement? Get(string name) =>
        root.ValueKind == JsonValueKind.Object && root.TryGetProperty(name, out var value)
        && value.ValueKind is not (JsonValueKind.Null or JsonValueKind.Undefined)
            ? value
            : null;
}

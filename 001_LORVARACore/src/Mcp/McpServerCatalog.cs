/*
 * Gathers the tools, resources and prompts an MCP server exposes, with lookups by exact,
 * case-sensitive URI or name that return the first match or null. A resource produces its text
 * only when its Reader delegate is called, and a prompt fills its template by plain text
 * replacement.
 */
namespace LORVARA.Core.Mcp;

/// <summary>MCP 服务公开的全部内容：工具、资源、提示词。</summary>
public sealed class McpServerCatalog
{
    public McpToolRegistry Tools { get; } = new();

    public List<McpResource> Resources { get; } = [];

    public List<McpPrompt> Prompts { get; } = [];

    public McpResource? FindResource(string uri) => Resources.Find(r => string.Equals(r.Uri, uri, StringComparison.Ordinal));

    public McpPrompt? FindPrompt(string name) => Prompts.Find(p => string.Equals(p.Name, name, StringComparison.Ordinal));
}

/// <summary>一个可读取的资源（resources/read）。</summary>
public sealed class McpResource
{
    public required string Uri { get; init; }
    public required string Name { get; init; }
    public string Description { get; init; } = "";
    public string MimeType { get; init; } = "text/plain";
    public required Func<CancellationToken, Task<string>> Reader { get; init; }
}

/// <summary>一个提示词模板（prompts/get），模板里的 {参数名} 会被替换。</summary>
public sealed class McpPrompt
{
    public required string Name { get; init; }
    public string Description { get; init; } = "";
    public required string Template { get; init; }

    public Dictionary<string, object?> ToProtocolJson() => new() { ["name"] = Name, ["description"] = Description };

    /// <summary>
    /// Each argument replaces every {key} in turn, with null becoming empty; placeholders with no
    /// argument stay as written, so "Hi {name}" with name=Al gives "Hi Al".
    /// </summary>
    public string Render(IReadOnlyDictionary<string, string?> args) =>
        args.Aggregate(Template, (text, arg) => text.Replace("{" + arg.Key + "}", arg.Value ?? ""));
}

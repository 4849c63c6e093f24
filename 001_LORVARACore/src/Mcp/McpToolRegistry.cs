/*
 * Describes MCP tools and keeps them in a list for lookup and listing. Each McpToolDefinition
 * carries metadata, a required capability and a handler delegate; the registry finds a definition
 * by exact name and turns every definition into a dictionary for the tools/list reply.
 */
using System.Text.Json.Nodes;

namespace LORVARA.Core.Mcp;

/// <summary>工具处理函数：由 Shell 提供具体实现，Core 只管描述和分发。</summary>
public delegate System.Threading.Tasks.Task<object?> McpToolHandler(McpArguments args, System.Threading.CancellationToken cancellationToken);

/// <summary>一个 MCP 工具的描述：名字、说明、参数结构、所需权限和处理函数。</summary>
public sealed class McpToolDefinition
{
    public required string Name { get; init; }
    public string? Title { get; init; }
    public string Description { get; init; } = "";
    /// <summary>
    /// The initializer runs for each instance, so every definition without an explicit schema gets
    /// its own object from McpParams.
    /// </summary>
    public JsonObject InputSchema { get; init; } = new McpParams().Build();
    public McpCapability Required { get; init; } = McpCapability.Read;
    /// <summary>会删除或覆盖用户数据，作为 destructiveHint 告诉客户端。</summary>
    public bool Destructive { get; init; }
    public required McpToolHandler Handler { get; init; }
}

/// <summary>工具表：按名字注册与查找，并生成 tools/list 的描述。</summary>
public sealed class McpToolRegistry
{
    /// <summary>
    /// Tools are listed in registration order; duplicate names are not rejected, and Find returns
    /// the earliest one, using case-sensitive ordinal matching.
    /// </summary>
    private readonly List<McpToolDefinition> _tools = [];

    public int Count => _tools.Count;

    public IReadOnlyList<McpToolDefinition> Tools => _tools;

    /// <summary>只有这一个重载，调用处的 <c>Register(new() { ... })</c> 才能按目标类型推断。</summary>
    public void Register(McpToolDefinition tool) => _tools.Add(tool);

    public McpToolDefinition? Find(string name) => _tools.Find(t => string.Equals(t.Name, name, StringComparison.Ordinal));

    /// <summary>MCP 的工具描述：name、title、description、inputSchema 和 annotations。</summary>
    public IEnumerable<Dictionary<string, object?>> ListProtocolJson() => _tools.Select(t => new Dictionary<string, object?>
    {
        ["name"] = t.Name,
        ["title"] = t.Title,
        ["description"] = t.Description,
        ["inputSchema"] = t.InputSchema,
        ["annotations"] = new Dictionary<string, object?> { ["destructiveHint"] = t.Destructive }
    });
}

namespace LORVARA.Core.Mcp;

/// <summary>工具处理函数：由 Shell 提供具体实现，Core 只管描述和分发。</summary>
public delegate System.Threading.Tasks.Task<object?> McpToolHandler(McpArguments args, System.Threading.CancellationToken cancellationToken);

using System;

namespace LORVARA.Core.Mcp;

/// <summary>
/// MCP 服务器的能力位。服务器启动时用这些位筛选「向客户端公开哪些工具」，
/// 没被打开的能力对应的工具压根不会出现在 tools/list 里。
/// </summary>
[Flags]
public enum McpCapability
{
    /// <summary>
    /// None exposes no tools. Combine the others with bitwise OR, e.g. Read | Write = 3.
    /// </summary>
    None = 0,

    /// <summary>读取实例信息、列出文件、看日志。</summary>
    Read = 1 << 0,

    /// <summary>修改实例内容：安装删除 mod、改 modpack、导出日志。会改动用户文件，必须单独授权。</summary>
    Write = 1 << 1,

    /// <summary>启动 / 停止游戏。</summary>
    GameControl = 1 << 2,

    /// <summary>修改启动器设置。</summary>
    LauncherConfig = 1 << 3,
}

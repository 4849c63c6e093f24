using System.Collections.Generic;

namespace LORVARA.Core.App.Updates;

/// <summary>
/// 一份 v2 更新清单的解析结果：可用的源 + 解析过程中跳过的条目说明
/// </summary>
public sealed class UpdateManifestV2Result
{
    /// <summary>
    /// Required, so every result states its sources. Problems defaults to an empty list.
    /// </summary>
    public required IReadOnlyList<UpdateSourceEntry> Sources { get; init; }

    /* 解析时跳过的条目说明 */
    public IReadOnlyList<string> Problems { get; init; } = [];
}

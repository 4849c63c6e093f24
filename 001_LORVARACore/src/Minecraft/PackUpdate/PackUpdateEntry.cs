namespace LORVARA.Core.Minecraft.PackUpdate;

/// <summary>
///     实例与整合包快照的单文件比对结果；建议动作与路径需经调用方自己的安全边界使用。
/// </summary>
public sealed record PackUpdateEntry(string RelativePath, PackUpdateKind Kind, string Reason,
                                     string? ExistingSha1, string? IncomingSha1, bool PersonalModified);

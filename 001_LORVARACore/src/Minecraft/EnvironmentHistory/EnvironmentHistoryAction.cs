/*
 * Two actions recorded against a user file: written or deleted.
 */
namespace LORVARA.Core.Minecraft.EnvironmentHistory;

/// <summary>对用户文件的改动方式：新增或覆盖一个文件，或删掉一个文件。</summary>
internal enum EnvironmentHistoryAction
{
    Write,
    Delete,
}

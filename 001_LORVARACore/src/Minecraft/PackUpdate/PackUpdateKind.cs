/*
 * Labels an entry in a pack update as added, updated, removed or preserved.
 */
namespace LORVARA.Core.Minecraft.PackUpdate;

public enum PackUpdateKind { Added, Updated, Removed, Preserved }

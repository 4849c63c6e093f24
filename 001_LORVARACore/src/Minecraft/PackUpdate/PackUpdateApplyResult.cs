/*
 * Tallies of an update apply's written, deleted, preserved and skipped files, and whether it
 * rolled back.
 */
namespace LORVARA.Core.Minecraft.PackUpdate;

public sealed record PackUpdateApplyResult(

	int Written,

	int Deleted,

	int Preserved,

	int Skipped,

	bool RolledBack);

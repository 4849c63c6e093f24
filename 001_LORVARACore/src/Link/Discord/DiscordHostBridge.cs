/*
 * Static hook for supplying game state; while it is null, presence is built with no game.
 */
namespace LORVARA.Core.Link.Discord;

public static class DiscordHostBridge {
  public static Func<DiscordGameSnapshot?>? GameSnapshotProvider { get; set; }
}

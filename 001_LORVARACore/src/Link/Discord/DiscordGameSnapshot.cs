/*
 * Immutable game-state snapshot that the rich presence service reads through DiscordHostBridge on
 * each tick.
 */
namespace LORVARA.Core.Link.Discord;

public sealed record DiscordGameSnapshot(bool Running, string InstanceName, long MemoryBytes, string ServerAddress);

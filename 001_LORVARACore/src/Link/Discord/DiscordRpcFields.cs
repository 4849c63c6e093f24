/*
 * Names of the selectable presence fields, written as comma-separated config text that the service
 * parses case-insensitively; DefaultValue enables three of the six.
 */
namespace LORVARA.Core.Link.Discord;

public static class DiscordRpcFields {
  public const string LauncherVersion = "launcherVersion";
  public const string LauncherMemory = "launcherMemory";
  public const string GameVersion = "gameVersion";
  public const string GameMemory = "gameMemory";
  public const string PlayTime = "playTime";
  public const string ServerAddress = "serverAddress";
  
  public const string DefaultValue = "launcherVersion,launcherMemory,playTime";

  public static readonly IReadOnlyList<string> All = [
    LauncherVersion, LauncherMemory, GameVersion, GameMemory, PlayTime, ServerAddress
  ];
}

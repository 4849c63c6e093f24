/*
 * Accessors for the Discord status settings. Fields defaults to the DiscordRpcFields.DefaultValue
 * constant rather than an empty string.
 */
using LORVARA.Core.App.Configuration;
using LORVARA.Core.Link.Discord;

namespace LORVARA.Core.App.Config;

/// <summary>Discord 状态显示的设置。</summary>
public static class Discord
{
    [ConfigItem<bool>("DiscordEnabled", false)]
    public static bool Enabled => ConfigService.Get<bool>("DiscordEnabled");

    [ConfigItem<string>("DiscordAppId", "")]
    public static string AppId => ConfigService.Get<string>("DiscordAppId");

    /// <summary>要显示的字段，以逗号分隔，见 <see cref="DiscordRpcFields"/>。</summary>
    [ConfigItem<string>("DiscordFields", DiscordRpcFields.DefaultValue)]
    public static string Fields => ConfigService.Get<string>("DiscordFields");
}

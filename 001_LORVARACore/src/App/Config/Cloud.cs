/*
 * Accessors for the cloud account and chat-room settings. Each string defaults to empty and is
 * read from ConfigService on every access.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>云端账号与聊天室的设置（启动器界面读写）。</summary>
public static class Cloud
{
    [ConfigItem<string>("CloudSupabaseUrl", "")]
    public static string SupabaseUrl => ConfigService.Get<string>("CloudSupabaseUrl");

    [ConfigItem<string>("CloudSupabaseAnonKey", "")]
    public static string SupabaseAnonKey => ConfigService.Get<string>("CloudSupabaseAnonKey");

    /// <summary>配套官网，注册账号用。</summary>
    [ConfigItem<string>("CloudWebsiteUrl", "")]
    public static string WebsiteUrl => ConfigService.Get<string>("CloudWebsiteUrl");

    /// <summary>
    /// The access and refresh tokens are kept in Config.json like the other keys. Nothing here
    /// refreshes or clears them.
    /// </summary>
    [ConfigItem<string>("CloudAccessToken", "")]
    public static string AccessToken => ConfigService.Get<string>("CloudAccessToken");

    [ConfigItem<string>("CloudRefreshToken", "")]
    public static string RefreshToken => ConfigService.Get<string>("CloudRefreshToken");

    [ConfigItem<string>("CloudUserEmail", "")]
    public static string UserEmail => ConfigService.Get<string>("CloudUserEmail");

    /// <summary>聊天室的 WebSocket 地址，留空时用默认地址。</summary>
    [ConfigItem<string>("ChatServerUrl", "")]
    public static string ChatServerUrl => ConfigService.Get<string>("ChatServerUrl");
}

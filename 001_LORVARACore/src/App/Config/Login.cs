/*
 * Accessors for the game login settings. Each is read from ConfigService on every access and has
 * its declared default.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>游戏登录的设置（启动器界面读写）。</summary>
public static class Login
{
    /// <summary>登录方式：0 离线，1 微软，2 第三方登录，3 统一通行证。</summary>
    [ConfigItem<int>("LoginType", 0)]
    public static int Type => ConfigService.Get<int>("LoginType");

    /// <summary>离线登录的玩家名。</summary>
    [ConfigItem<string>("LoginLegacyName", "")]
    public static string LegacyName => ConfigService.Get<string>("LoginLegacyName");

    /// <summary>
    /// A separate key from CacheMsName; both default to empty.
    /// </summary>
    [ConfigItem<string>("LoginMsName", "")]
    public static string MsName => ConfigService.Get<string>("LoginMsName");

    /// <summary>上次微软登录得到的玩家名。</summary>
    [ConfigItem<string>("CacheMsName", "")]
    public static string CacheMsName => ConfigService.Get<string>("CacheMsName");

    /// <summary>上次统一通行证登录得到的玩家名。</summary>
    [ConfigItem<string>("CacheAuthName", "")]
    public static string CacheAuthName => ConfigService.Get<string>("CacheAuthName");
}

/*
 * Accessors for the custom sign-in client id and a stored service key, each paired with a lock
 * flag. All of them default to empty, zero or false.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>微软登录的 Client ID 与 CurseForge 密钥（启动器的设置页读写）。</summary>
public static class Secret
{
    /// <summary>0 用官方 Client ID，1 用自定义的。</summary>
    [ConfigItem<int>("SecretMsUseCustom", 0)]
    public static int MsUseCustom => ConfigService.Get<int>("SecretMsUseCustom");

    [ConfigItem<string>("SecretMsClientId", "")]
    public static string MsClientId => ConfigService.Get<string>("SecretMsClientId");

    /// <summary>
    /// The lock flags are only read here; nothing in this class sets them.
    /// </summary>
    [ConfigItem<bool>("SecretMsLocked", false)]
    public static bool MsLocked => ConfigService.Get<bool>("SecretMsLocked");

    [ConfigItem<string>("SecretCurseForgeKey", "")]
    public static string CurseForgeKey => ConfigService.Get<string>("SecretCurseForgeKey");

    [ConfigItem<bool>("SecretCurseForgeLocked", false)]
    public static bool CurseForgeLocked => ConfigService.Get<bool>("SecretCurseForgeLocked");
}

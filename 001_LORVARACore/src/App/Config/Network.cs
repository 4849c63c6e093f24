/*
 * Accessors for network consent. The two properties with setters persist an assignment to the file
 * at once.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>网络访问同意的设置。</summary>
public static class Network
{
    [ConfigItem<bool>("NetworkConsentAllowAll", false)]
    public static bool ConsentAllowAll => ConfigService.Get<bool>("NetworkConsentAllowAll");

    /// <summary>默认白名单是否已经写入过。</summary>
    [ConfigItem<bool>("NetworkConsentSeeded", false)]
    public static bool ConsentSeeded
    {
        // Unlike most config properties, these two have setters that go through ConfigService.Set,
        // so each assignment rewrites Config.json.
        get => ConfigService.Get<bool>("NetworkConsentSeeded");
        set => ConfigService.Set("NetworkConsentSeeded", value);
    }

    /// <summary>永久允许的用途 id，以 | 分隔。</summary>
    [ConfigItem<string>("NetworkAllowedPurposes", "")]
    public static string AllowedPurposes
    {
        get => ConfigService.Get<string>("NetworkAllowedPurposes");
        set => ConfigService.Set("NetworkAllowedPurposes", value);
    }
}

/*
 * Accessors for the launcher's system settings. All three flags default to false.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>启动器的系统设置。</summary>
public static class System
{
    /// <summary>隐私模式：未授权的网络用途直接拒绝，不再询问。</summary>
    [ConfigItem<bool>("SystemPrivacyMode", false)]
    public static bool PrivacyMode => ConfigService.Get<bool>("SystemPrivacyMode");

    [ConfigItem<bool>("SystemDebugMode", false)]
    public static bool DebugMode => ConfigService.Get<bool>("SystemDebugMode");

    [ConfigItem<bool>("SystemDebugAllowRestrictedFeature", false)]
    public static bool DebugAllowRestrictedFeature => ConfigService.Get<bool>("SystemDebugAllowRestrictedFeature");
}

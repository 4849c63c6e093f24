using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>联机的设置。</summary>
public static class Link
{
    /// <summary>局域网广播的目标，默认是 Minecraft Java 发现局域网游戏用的组播地址。</summary>
    [ConfigItem<string>("LinkLanAnnounceEndpoint", "224.0.2.60:4445")]
    public static string LanAnnounceEndpoint => ConfigService.Get<string>("LinkLanAnnounceEndpoint");
}

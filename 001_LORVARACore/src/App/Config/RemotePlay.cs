using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>远程同乐的缓存（启动器界面读写）。</summary>
public static class RemotePlay
{
    /// <summary>上次读到的 Sunshine 发布信息。</summary>
    [ConfigItem<string>("SunshineCacheJson", "")]
    public static string SunshineCacheJson => ConfigService.Get<string>("SunshineCacheJson");

    /// <summary>上次读取的时间，Unix 秒。</summary>
    [ConfigItem<long>("SunshineCacheTime", 0L)]
    public static long SunshineCacheTime => ConfigService.Get<long>("SunshineCacheTime");
}

using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>启动游戏的设置（启动器界面读写）。</summary>
public static class Launch
{
    /// <summary>.minecraft 文件夹；相对路径以启动器所在目录为准。</summary>
    [ConfigItem<string>("LaunchFolder", ".minecraft")]
    public static string Folder => ConfigService.Get<string>("LaunchFolder");

    /// <summary>选中的实例名（versions 下的文件夹名），空为没有选中。</summary>
    [ConfigItem<string>("LaunchInstance", "")]
    public static string Instance => ConfigService.Get<string>("LaunchInstance");

    /// <summary>java 可执行文件的路径，空为使用 PATH 里的 java。</summary>
    [ConfigItem<string>("LaunchJavaPath", "")]
    public static string JavaPath => ConfigService.Get<string>("LaunchJavaPath");
}

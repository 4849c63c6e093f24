using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>启动器界面的设置。</summary>
public static class Ui
{
    /// <summary>是否隐藏 AI 页的 聊天/网页 切换。</summary>
    [ConfigItem<bool>("UiHiddenAI", false)]
    public static bool HiddenAi => ConfigService.Get<bool>("UiHiddenAI");
}

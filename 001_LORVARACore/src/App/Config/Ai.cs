/*
 * Read-only accessors for the AI chat and web-card settings. Each attribute declares a key and its
 * default, and ConfigService finds these by reflection. Each property reads the stored value on
 * every access, or the default when the key was never written.
 */
using LORVARA.Core.App.Configuration;

namespace LORVARA.Core.App.Config;

/// <summary>AI 对话与 AI 网页卡片的设置（启动器界面读写）。</summary>
public static class Ai
{
    /// <summary>OpenAI 兼容接口的地址。</summary>
    [ConfigItem<string>("AIServiceUrl", "")]
    public static string ServiceUrl => ConfigService.Get<string>("AIServiceUrl");

    /// <summary>
    /// Stored as plain JSON text in Config.json like every other key, and empty by default.
    /// </summary>
    [ConfigItem<string>("AIApiKey", "")]
    public static string ApiKey => ConfigService.Get<string>("AIApiKey");

    /// <summary>模型名，留空时用 gpt-4o-mini。</summary>
    [ConfigItem<string>("AIModel", "")]
    public static string Model => ConfigService.Get<string>("AIModel");

    /// <summary>温度的百分数，70 即 0.7。</summary>
    [ConfigItem<int>("AITemperature", 70)]
    public static int Temperature => ConfigService.Get<int>("AITemperature");

    /// <summary>系统提示词，换行存为字面的 \n。</summary>
    [ConfigItem<string>("AISystemPrompt", "你是 LORVARA 助手，帮助用户解决 Minecraft 与启动器的问题。")]
    public static string SystemPrompt => ConfigService.Get<string>("AISystemPrompt");

    /// <summary>是否允许 AI 调用联机工具。</summary>
    [ConfigItem<bool>("AILinkControl", false)]
    public static bool LinkControl => ConfigService.Get<bool>("AILinkControl");

    /// <summary>
    /// The five AIShow flags all default to true, so each entry stays shown until its flag is set
    /// to false.
    /// </summary>
    [ConfigItem<bool>("AIShowDoubao", true)]
    public static bool ShowDoubao => ConfigService.Get<bool>("AIShowDoubao");

    [ConfigItem<bool>("AIShowDeepSeek", true)]
    public static bool ShowDeepSeek => ConfigService.Get<bool>("AIShowDeepSeek");

    [ConfigItem<bool>("AIShowMimo", true)]
    public static bool ShowMimo => ConfigService.Get<bool>("AIShowMimo");

    [ConfigItem<bool>("AIShowGLM", true)]
    public static bool ShowGlm => ConfigService.Get<bool>("AIShowGLM");

    [ConfigItem<bool>("AIShowChatGPT", true)]
    public static bool ShowChatGpt => ConfigService.Get<bool>("AIShowChatGPT");
}

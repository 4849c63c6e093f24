// Stand-in for MeloongCore.Logger and MeloongCore.LogBehavior (the maker's library, not served).
// Writes through LORVARA.Core's LogWrapper; texts that need a window go to the hook the app sets at start.
using LORVARA.Core.Logging;

namespace MeloongCore;

/// <summary>一条日志除了写入文件以外还要做的事。</summary>
public enum LogBehavior
{
    None,
    /// <summary>调试模式下弹出提示。</summary>
    ToastIfDebug,
    /// <summary>弹窗告知用户。</summary>
    Alert,
    /// <summary>弹窗告知用户，并请用户反馈。</summary>
    AlertThenFeedback,
}

public static class Logger
{
    private const string Module = "App";

    /// <summary>显示需要窗口的日志：由程序在启动时设置。参数为正文与行为。</summary>
    public static Action<string, LogBehavior>? ShowHandler { get; set; }

    public static void Trace(string message) => LogWrapper.Trace(Module, message);

    public static void Info(string message, LogBehavior behavior = LogBehavior.None)
    {
        LogWrapper.Info(Module, message);
        _Show(message, null, behavior);
    }

    public static void Warn(string message, LogBehavior behavior = LogBehavior.None)
    {
        LogWrapper.Warn(Module, message);
        _Show(message, null, behavior);
    }

    public static void Warn(Exception? ex, string message, LogBehavior behavior = LogBehavior.None)
    {
        LogWrapper.Warn(ex, Module, message);
        _Show(message, ex, behavior);
    }

    public static void Error(string message, LogBehavior behavior = LogBehavior.None)
    {
        LogWrapper.Error(Module, message);
        _Show(message, null, behavior);
    }

    public static void Error(Exception? ex, string message, LogBehavior behavior = LogBehavior.None)
    {
        LogWrapper.Error(ex, Module, message);
        _Show(message, ex, behavior);
    }

    private static void _Show(string message, Exception? ex, LogBehavior behavior)
    {
        if (behavior == LogBehavior.None)
            return;
        if (behavior == LogBehavior.ToastIfDebug && !LORVARA.Core.App.Config.System.DebugMode)
            return;
        var text = ex == null ? message : $"{message}：{ex.Message}";
        try
        {
            ShowHandler?.Invoke(text, behavior);
        }
        catch (Exception showEx)
        {
            LogWrapper.Warn(showEx, Module, "显示日志提示失败");
        }
    }
}

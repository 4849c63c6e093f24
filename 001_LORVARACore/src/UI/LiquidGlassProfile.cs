/*
 * Resolves glass settings into a LiquidGlassProfile and keeps the frame-rate conventions shared by
 * the settings slider and the renderer. A preset supplies base values, and per-setting overrides
 * of -1 fall back to them. A frame rate of 0 means unlimited throughout, and slider value 211
 * stands for it.
 */
using System;

namespace LORVARA.Core.UI;

/// <summary>液态玻璃的性能配置：帧率、模糊半径、色散、高光与动效。</summary>
public sealed record LiquidGlassProfile(
    int FrameRate,
    double BlurRadius,
    double Dispersion,
    double Highlight,
    bool Motion);

/// <summary>统一管理液态玻璃的性能预设，供 WPF 层计算参数并与设置等价值共用。</summary>
public static class LiquidGlassPerformance
{
    public const int MinimumFrameRate = 30;
    public const int MaximumLimitedFrameRate = 240;
    public const int UnlimitedSliderValue = 211;
    /// <summary>使用用户手动配置时保存的特殊预设值。</summary>
    public const int CustomPreset = 4;

    /// <summary>
    /// Only presets 0, 2 and 3 have their own profiles; 1, CustomPreset 4 and any other value get
    /// the 60 fps profile.
    /// </summary>
    public static LiquidGlassProfile GetProfile(int preset) => preset switch
    {
        0 => new LiquidGlassProfile(MinimumFrameRate, 0, 0, .35, false),
        2 => new LiquidGlassProfile(90, 2, .20, .65, true),
        3 => new LiquidGlassProfile(120, 3, .30, .80, true),
        _ => new LiquidGlassProfile(60, 1, .08, .50, true),
    };

    public static int NormalizePreset(int preset) => Math.Clamp(preset, 0, 4);

    public static int Adjustment(int configured, int fallback, int maximum) =>
        Math.Clamp(configured == -1 ? fallback : configured, 0, maximum);

    public static int SamplingFrameRate(int configured, int animationFrameRate) =>
        NormalizeFrameRate(configured == -1 ? animationFrameRate : configured);

    /// <summary>
    /// Quality is a percentage clamped to 25–100, and sizes round up with a floor of 1, so
    /// 1920×1080 at 50 gives 960×540, and width 101 at 33 gives 34.
    /// </summary>
    public static (int Width, int Height) SamplingSize(int width, int height, int quality)
    {
        if (width < 1 || height < 1) throw new ArgumentOutOfRangeException(nameof(width));
        var scale = Math.Clamp(quality, 25, 100) / 100.0;
        return (Math.Max(1, (int)Math.Ceiling(width * scale)), Math.Max(1, (int)Math.Ceiling(height * scale)));
    }

    /// <summary>
    /// Blur overrides are capped at 32. Dispersion and highlight are handled as 0–100 percentages
    /// and divided by 100, and motion -1 keeps the preset value while any other nonzero value
    /// enables it.
    /// </summary>
    public static LiquidGlassProfile ResolveProfile(int preset, int frameRate, int blur, int dispersion, int highlight, int motion)
    {
        var source = GetProfile(preset);
        return new(NormalizeFrameRate(frameRate), Adjustment(blur, (int)source.BlurRadius, 32),
            Adjustment(dispersion, (int)Math.Round(source.Dispersion * 100), 100) / 100.0,
            Adjustment(highlight, (int)Math.Round(source.Highlight * 100), 100) / 100.0,
            motion == -1 ? source.Motion : motion != 0);
    }

    public static bool IsEnabled(bool enabled, bool performanceConsent) =>
        enabled && performanceConsent;

    public static bool ShouldCaptureDesktop(bool enabled, bool performanceConsent, bool desktopRequested, bool desktopConsent) =>
        IsEnabled(enabled, performanceConsent) && desktopRequested && desktopConsent;

    /// <summary>
    /// Zero stays zero for unlimited; anything else, including negatives, is clamped to 30–240.
    /// </summary>
    public static int NormalizeFrameRate(int fps) =>
        fps == 0 ? 0 : Math.Clamp(fps, MinimumFrameRate, MaximumLimitedFrameRate);

    /// <summary>
    /// Slider values 0–210 map to 30–240 fps, and 211 or above means unlimited; SliderFromFrameRate
    /// inverts this mapping.
    /// </summary>
    public static int FrameRateFromSlider(int value) =>
        value >= UnlimitedSliderValue ? 0 : Math.Clamp(value, 0, 210) + MinimumFrameRate;

    public static int SliderFromFrameRate(int fps) =>
        fps == 0 ? UnlimitedSliderValue : NormalizeFrameRate(fps) - MinimumFrameRate;

    /// <summary>
    /// A frame is due once elapsed ticks reach one frame interval, so a frequency of 10,000,000 at
    /// 60 fps needs about 166,667 ticks. Unlimited renders on every call, provided elapsed and
    /// frequency are valid.
    /// </summary>
    public static bool ShouldRender(long elapsedTicks, long frequency, int fps) =>
        elapsedTicks >= 0 && frequency > 0 && (fps == 0 || elapsedTicks >= (double)frequency / NormalizeFrameRate(fps));
}

/*
 * Computes layer opacities from the glass flag and a configured opacity. It also tracks whether a
 * window is being moved or sized from its window messages.
 */
using System;

namespace LORVARA.Core.UI;

public static class LiquidGlassComposition
{
    public static void Apply(bool glassEnabled, int configuredOpacity,
        System.Windows.Window window, System.Windows.UIElement background,
        System.Windows.UIElement wallpaper, System.Windows.UIElement desktop)
    {
        // The desktop layer always stays fully opaque, whatever the settings.
        window.Opacity = WindowOpacity(glassEnabled, configuredOpacity);
        background.Opacity = wallpaper.Opacity = BackgroundOpacity(glassEnabled, configuredOpacity);
        desktop.Opacity = 1;
    }

    /// <summary>关闭独立染色时保留旧版不透明更高的透明度可见区间。</summary>
    public static double WindowOpacity(bool glassEnabled, int configuredOpacity) =>
        glassEnabled ? 1 : Math.Clamp(configuredOpacity, 0, 600) / 1000.0 + 0.4;

    /// <summary>
    /// With glass on, 300 gives 0.5 and 600 or more gives 1.
    /// </summary>
    public static double BackgroundOpacity(bool glassEnabled, int configuredOpacity) =>
        glassEnabled ? Math.Clamp(configuredOpacity, 0, 600) / 600.0 : 1;
}

public static class LiquidGlassInteraction
{
    /// <summary>
    /// These are the Win32 WM_ENTERSIZEMOVE and WM_EXITSIZEMOVE messages. Any other message leaves
    /// the state unchanged.
    /// </summary>
    public static bool Moving(bool current, int windowMessage) => windowMessage switch
    {
        0x0231 => true,
        0x0232 => false,
        _ => current
    };

    /// <summary>
    /// With glass on, the inset is raised to at least 18.
    /// </summary>
    public static double NavigationActionInset(double original, bool glassEnabled) =>
        glassEnabled ? Math.Max(18, original) : original;
}

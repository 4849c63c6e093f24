/*
 * Turns user settings and the current theme into glass-effect values and colours for the WPF
 * layer. Clamping helpers bound each configured number, and several treat -1 as "use the default".
 * ComputePalette derives every palette colour from one hue, saturation and light offset, which
 * ResolveCurrentThemeHsl supplies from ThemeService. Inside the palette builder, HslColor and
 * Blend produce colours, and ChooseReadablePrimaryInk uses RelativeLuminance to pick white or dark
 * text for the primary hover fill, adjusting the fill's lightness until the contrast passes. All
 * members are static and keep no state.
 */
using LORVARA.Core.App;
using LORVARA.Core.UI.Theme;
using System;
using System.Windows;
using System.Windows.Media;
namespace LORVARA.Core.UI;

public static class LiquidGlassMaterial
{
    /// <summary>
    /// A frost radius outside 0–24 is pinned to the nearest end, so 30 becomes 24.
    /// </summary>
    public static int FrostRadius(int configured) => Math.Clamp(configured, 0, 24);
    public static int RefractionSetting(int configured) => Math.Clamp(configured, 0, 10);
    /// <summary>
    /// Maps setting 0–10 to 0.00–0.10, so 7 gives 0.07.
    /// </summary>
    public static double RefractionStrength(int configured) => RefractionSetting(configured) / 100.0;
    /// <summary>
    /// A percent of -1 falls back to the legacy 0–10 setting scaled by 20, so legacy 3 gives 60;
    /// any other percent is clamped to 0–200.
    /// </summary>
    public static int ResolveRefractionPercent(int percent, int legacySetting) =>
        percent == -1 ? RefractionSetting(legacySetting) * 20 : Math.Clamp(percent, 0, 200);
    /// <summary>
    /// Percent 0–200 maps to 0–0.1, which matches RefractionStrength for converted legacy values:
    /// 60 gives 0.03, the same as legacy setting 3.
    /// </summary>
    public static double RefractionFromPercent(int percent) => Math.Clamp(percent, 0, 200) / 2000.0;
    /// <summary>
    /// -1 selects the default of 77 in dark mode or 80 in light mode; other values are clamped to
    /// 0–100.
    /// </summary>
    public static int CardOpacityPercent(int configured, bool dark) =>
        configured == -1 ? dark ? 77 : 80 : Math.Clamp(configured, 0, 100);
    /// <summary>
    /// -1 keeps the original colour; otherwise the percentage replaces only the alpha, so 50 gives
    /// round(127.5) = 128 with RGB unchanged.
    /// </summary>
    public static Color CardTint(Color original, int configured) => configured == -1
        ? original
        : Color.FromArgb((byte)Math.Round(Math.Clamp(configured, 0, 100) * 2.55), original.R, original.G, original.B);
    public static Color AdjustBrightness(Color original, int configured)
    {
        // The setting is clamped to ±50 percent. Positive amounts move each channel toward 255 and
        // negative amounts scale it toward 0, so +20 turns a channel of 100 into 100 + 155 × 0.2 =
        // 131, and -20 turns it into 80. Alpha is kept.
        var amount = Math.Clamp(configured, -50, 50) / 100.0;
        byte Channel(byte value) => (byte)Math.Round(amount > 0 ? value + (255 - value) * amount : value * (1 + amount));
        return amount == 0 ? original : Color.FromArgb(original.A, Channel(original.R), Channel(original.G), Channel(original.B));
    }
    public static Color Tint(bool dark) => dark ? Color.FromRgb(23, 29, 39) : Colors.White;
    /// <summary>
    /// Over a captured desktop the opacity is raised to at least 0.55 in dark mode or 0.65 in light
    /// mode, so 0.4 becomes 0.55; otherwise the value passes through unchanged.
    /// </summary>
    public static double Opacity(bool dark, bool desktop, double original) => desktop ? Math.Max(original, dark ? .55 : .65) : original;
    /// <summary>
    /// The desktop flag chooses which of the two opacities is used, and the result is clamped to
    /// 0–1.
    /// </summary>
    public static double SurfaceWashOpacity(bool dark, bool desktop, double wallpaperOpacity, double desktopOpacity) =>
        Math.Clamp(desktop ? desktopOpacity : wallpaperOpacity, 0, 1);
    public static System.Windows.Media.Brush NavigationPillBorder(bool dark, bool isChecked, bool highContrast)
    {
        // Unchecked pills get no visible border, and high contrast mode uses the system highlight
        // text brush instead of the white gradient.
        if (!isChecked) return System.Windows.Media.Brushes.Transparent;
        if (highContrast) return SystemColors.HighlightTextBrush;
        var brush = new System.Windows.Media.LinearGradientBrush(
            System.Windows.Media.Color.FromArgb(dark ? (byte)46 : (byte)112, 255, 255, 255),
            System.Windows.Media.Color.FromArgb(dark ? (byte)12 : (byte)26, 255, 255, 255),
            new System.Windows.Point(0, 0),
            new System.Windows.Point(0, 1));
        // Freezing makes the new brush immutable, so WPF can share it across threads without
        // change tracking.
        brush.Freeze();
        return brush;
    }
    public static (double Hue, double Saturation, double Light) ResolveCurrentThemeHsl()
    {
        // Custom theme arguments take priority. The named theme table applies only when none are
        // set, and any unlisted theme gets the CatBlue values.
        if (ThemeService.GetCustomThemeArgs() is { } custom)
            return (custom.Hue, custom.Saturation, custom.LightAdjust);
        return ThemeService.CurrentTheme switch
        {
            ColorTheme.SkyBlue => (205d, 78d, 0d),
            ColorTheme.CatBlue => (210d, 80d, 0d),
            ColorTheme.DeathBlue => (226d, 58d, -4d),
            ColorTheme.HmclBlue => (234d, 48d, -4d),
            _ => (210d, 80d, 0d),
        };
    }
    public static LiquidGlassThemePalette ComputePalette(
        double hue,
        double saturation,
        double lightAdjust,
        bool dark,
        bool highContrast = false)
    {
        // High contrast ignores the hue inputs and fills every palette slot from the system
        // colours, so the palette follows the system contrast scheme.
        if (highContrast)
        {
            return new LiquidGlassThemePalette(
                dark,
                true,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowBrush.Color,
                SystemColors.WindowTextColor,
                SystemColors.HotTrackColor,
                SystemColors.WindowTextColor,
                SystemColors.HighlightColor,
                SystemColors.WindowColor,
                SystemColors.HighlightColor,
                SystemColors.HighlightColor,
                SystemColors.HighlightColor,
                SystemColors.HighlightTextColor,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowTextColor,
                SystemColors.WindowTextColor,
                SystemColors.WindowTextColor,
                SystemColors.WindowColor,
                SystemColors.WindowTextColor,
                SystemColors.HotTrackColor,
                SystemColors.HotTrackColor,
                SystemColors.HotTrackColor,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowColor,
                SystemColors.WindowTextColor,
                SystemColors.WindowTextColor,
                SystemColors.WindowTextColor);
        }

        var saturationPercent = Math.Clamp(saturation, 0, 100);
        var lightOffset = Math.Clamp(lightAdjust, -20, 20);
        // Low saturation keeps the primary colour muted, while higher saturation is raised to at
        // least 38. This creates a jump at 18: input 17 gives 28 (31.5 clamped), input 18 gives 38
        // (18.9 raised), and input 50 gives 52.5.
        var primarySaturation = saturationPercent < 18
            ? Math.Clamp(saturationPercent * 1.5 + 6, 10, 28)
            : Math.Clamp(saturationPercent * 1.05, 38, 96);

        // Background surfaces take a fraction of the saturation. In dark mode the light offset
        // shifts lightness by 12 percent of its value within each surface's range, so offset 20
        // puts the page gradient at 14 + 2.4 = 16.4. Light mode uses fixed lightness.
        var pageGradientLeft = HslColor(hue, saturationPercent * 0.35, dark ? Math.Clamp(14 + lightOffset * 0.12, 9, 20) : 95.5);
        var sidebar = HslColor(hue, saturationPercent * 0.42, dark ? Math.Clamp(17 + lightOffset * 0.12, 11, 23) : 94);
        var dialog = HslColor(hue, saturationPercent * 0.35, dark ? Math.Clamp(21 + lightOffset * 0.12, 14, 27) : 97);
        var pageSurface = HslColor(hue, saturationPercent * 0.32, dark ? Math.Clamp(22 + lightOffset * 0.12, 15, 28) : 96.5);
        var topbarBase = HslColor(hue, saturationPercent * 0.16, dark ? 17.5 : 98.5);
        // The top bar keeps its base RGB with alpha 196 in dark mode or 204 in light mode, so part
        // of the layer beneath shows through.
        var topbarQuiet = Color.FromArgb(dark ? (byte)196 : (byte)204, topbarBase.R, topbarBase.G, topbarBase.B);

        var primary = HslColor(hue, primarySaturation, dark ? 60 : 48);
        var primaryDark = HslColor(hue, Math.Min(100, primarySaturation * 1.05), dark ? 86 : 30);
        var selection = dark ? Color.FromArgb(30, 255, 255, 255) : Color.FromArgb(26, primary.R, primary.G, primary.B);
        // Mixes 8 percent of the primary into white; only light mode uses this, as the base of
        // selectedHover.
        var selectedUnderlay = Blend(Colors.White, primary, .08);
        var selectedHover = dark ? Color.FromArgb(84, primary.R, primary.G, primary.B) : Color.FromArgb(206, selectedUnderlay.R, selectedUnderlay.G, selectedUnderlay.B);
        var hover = dark ? Color.FromArgb(26, 255, 255, 255) : Color.FromArgb(118, 255, 255, 255);
        var pressed = dark ? Color.FromArgb(44, 255, 255, 255) : Color.FromArgb(172, 255, 255, 255);
        // Text on the primary colour uses the page gradient colour in dark mode and white in light
        // mode. This value is also the backdrop that the hover fill is composited over below.
        var primaryForeground = dark ? pageGradientLeft : Colors.White;
        // Hover saturation follows the same split at 18 as primarySaturation, kept within 10–92.
        var primaryHoverSatInit = Math.Clamp(saturationPercent < 18 ? saturationPercent * 1.4 + 8 : saturationPercent * .92, 10, 92);
        var primaryHoverLightInit = dark ? 44.0 : 43.0;
        // The starting lightness is passed by reference and comes back adjusted, along with the
        // hover colour, so the pressed colour below is built from the lightness that passed the
        // contrast check.
        var primaryHoverForeground = ChooseReadablePrimaryInk(hue, primaryHoverSatInit, ref primaryHoverLightInit, primaryForeground, dark ? .82 : .89, out var primaryHover);
        // Pressed is five points lighter than the resolved hover and slightly more saturated, kept
        // within 20–78 lightness and 12–96 saturation.
        var primaryPressed = HslColor(hue, Math.Clamp(primaryHoverSatInit * 1.04, 12, 96), Math.Clamp(primaryHoverLightInit + 5, 20, 78));
        var primaryHoverFill = Color.FromArgb(dark ? (byte)208 : (byte)226, primaryHover.R, primaryHover.G, primaryHover.B);
        var primaryPressedFill = Color.FromArgb(dark ? (byte)230 : (byte)242, primaryPressed.R, primaryPressed.G, primaryPressed.B);
        // The tooltip base is always dark (lightness 15.5) but is only used in dark mode; light
        // mode uses translucent white instead.
        var tooltip = HslColor(hue, saturationPercent * .25, 15.5);
        var tooltipBackground = dark ? Color.FromArgb(148, tooltip.R, tooltip.G, tooltip.B) : Color.FromArgb(196, 255, 255, 255);
        var tooltipHover = dark ? Color.FromArgb(182, tooltip.R, tooltip.G, tooltip.B) : Color.FromArgb(232, 255, 255, 255);
        var tooltipBorder = dark ? Color.FromArgb(64, 255, 255, 255) : Color.FromArgb(42, 0, 0, 0);
        var tooltipForeground = dark ? Color.FromRgb(242, 244, 248) : Color.FromRgb(28, 34, 44);
        var mutedForeground = dark ? Color.FromRgb(186, 196, 212) : Color.FromRgb(82, 92, 108);
        var line = dark ? Color.FromArgb(22, 255, 255, 255) : Color.FromArgb(88, 255, 255, 255);
        var accent = HslColor(hue, saturationPercent * .2, dark ? 95 : 22);
        var accentSoft = HslColor(hue, primarySaturation, dark ? 68 : 44);
        var selected = primary;
        var selectedBorder = HslColor(hue, primarySaturation * .92, dark ? 74 : 56);
        var notificationBackground = HslColor(hue, saturationPercent * .45, dark ? 30 : 88);
        var notificationHeader = HslColor(hue, saturationPercent * .38, dark ? 24 : 92);
        var notificationContent = HslColor(hue, saturationPercent * .3, dark ? 20 : 95);
        var notificationTitle = dark ? Color.FromRgb(226, 232, 240) : Color.FromRgb(42, 54, 68);
        var notificationText = dark ? Color.FromRgb(202, 212, 224) : Color.FromRgb(64, 78, 94);
        var notificationProgress = dark ? Color.FromRgb(178, 190, 206) : Color.FromRgb(84, 98, 114);
        // Arguments are positional and, apart from the two flags, all are Color values, so
        // reordering them would silently swap palette slots.
        return new LiquidGlassThemePalette(
            dark, false, pageGradientLeft, sidebar, dialog, pageSurface, topbarQuiet,
            selection, primary, primaryDark, selectedHover, hover, pressed,
            primaryHoverFill, primaryPressedFill,
            primaryHoverForeground,
            tooltipBackground, tooltipHover, tooltipBorder, tooltipForeground, mutedForeground, line,
            accent, accentSoft, selected, selectedBorder,
            notificationBackground, notificationHeader, notificationContent,
            notificationTitle, notificationText, notificationProgress);
    }

    private static Color HslColor(double hue, double saturation, double lightness)
    {
        // Saturation and lightness are clamped to 0–100 before conversion, and each returned
        // channel is rounded to a byte.
        var (red, green, blue) = LorvaraThemeEngine.FromHsl2(hue, Math.Clamp(saturation, 0, 100), Math.Clamp(lightness, 0, 100));
        return Color.FromRgb((byte)Math.Round(red), (byte)Math.Round(green), (byte)Math.Round(blue));
    }
    private static Color Blend(Color a, Color b, double amount)
    {
        // Linear interpolation with the amount clamped to 0–1: 0 returns a and 1 returns b. The
        // result is always opaque because FromRgb is used.
        var t = Math.Clamp(amount, 0, 1);
        return Color.FromRgb((byte)Math.Round(a.R + (b.R - a.R) * t), (byte)Math.Round(a.G + (b.G - a.G) * t), (byte)Math.Round(a.B + (b.B - a.B) * t));
    }
    /// <summary>
    /// Returns white or a fixed dark ink for text over the primary fill, and sets resolvedRgb and
    /// lightness to the fill it was last tested against. Each attempt composites the fill over the
    /// backdrop at the given opacity and measures contrast against white (luminance 1, hence 1.05)
    /// and against the dark ink; the first ratio to reach 4.7 wins. Otherwise lightness moves five
    /// points toward whichever side already contrasts better: darker for white (floor 18) or
    /// lighter for dark ink (cap 78). After eight attempts, a composite luminance at or below 0.18
    /// picks white.
    /// </summary>
    private static Color ChooseReadablePrimaryInk(
        double hue,
        double saturation,
        ref double lightness,
        Color backdrop,
        double opacity,
        out Color resolvedRgb)
    {
        var darkInk = Color.FromRgb(20, 26, 36);
        for (var attempt = 0; attempt < 8; attempt++)
        {
            resolvedRgb = HslColor(hue, saturation, lightness);
            var composite = Blend(backdrop, resolvedRgb, opacity);
            var whiteRatio = (1.05d / (RelativeLuminance(composite) + .05d));
            var darkRatio = (RelativeLuminance(composite) + .05d) / (RelativeLuminance(darkInk) + .05d);
            if (whiteRatio >= 4.7) return Colors.White;
            if (darkRatio >= 4.7) return darkInk;
            lightness = whiteRatio >= darkRatio ? Math.Max(18, lightness - 5) : Math.Min(78, lightness + 5);
        }
        resolvedRgb = HslColor(hue, saturation, lightness);
        return RelativeLuminance(Blend(backdrop, resolvedRgb, opacity)) <= .18 ? Colors.White : darkInk;
    }

    private static double RelativeLuminance(Color c)
    {
        // Converts each sRGB channel to linear light before the weighted sum, giving 0 for black
        // and 1 for white.
        static double Lin(byte channel)
        {
            var value = channel / 255.0;
            return value <= .03928 ? value / 12.92 : Math.Pow((value + .055) / 1.055, 2.4);
        }
        return .2126 * Lin(c.R) + .7152 * Lin(c.G) + .0722 * Lin(c.B);
    }
}

using System;

namespace LORVARA.Core.UI.Theme;

// Session-only random hues for the jester and lucky presets; the configured hue remains untouched.
public static class SessionThemeHue
{
    /// <summary>
    /// These values must equal the preset indices in LorvaraThemePresets.
    /// </summary>
    public const int JesterPreset = 13;
    public const int LuckyPreset = 12;

    /// <summary>
    /// Drawn from 0 to 359 once, on the first use of this type, and fixed for the process lifetime.
    /// </summary>
    private static readonly int JesterHue = System.Random.Shared.Next(360);
    private static readonly int LuckyHue = System.Random.Shared.Next(360);

    // Returns the session hue for the random presets, or the configured hue.
    public static int Resolve(int preset, int configuredHue) => preset switch
    {
        LuckyPreset => LuckyHue,
        JesterPreset => JesterHue,
        _ => configuredHue,
    };
}

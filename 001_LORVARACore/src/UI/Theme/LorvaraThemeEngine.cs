/*
 * Turns a hue, saturation and lightness-adjust setting into a palette of color resources and
 * gradient brushes. Every color goes through FromHsl2, which reshapes lightness per hue from the
 * HueLightnessCorrection table and then calls FromHsl for an HSL conversion to 0–255 sRGB
 * channels. ToScRgb then linearizes those channels, because the resources and WPF brushes take
 * scRGB floats. Generate builds the palette, GenerateSwatches reads it back as colors, and the two
 * brush methods build frozen gradients through the same pipeline.
 */
using System;
using System.Windows.Media;

namespace LORVARA.Core.UI.Theme;

public static class LorvaraThemeEngine
{
    /// <summary>
    /// Wraps vH into 0..1 with a single add or subtract, so vH must lie in -1..2. The channel rises
    /// from v1 to v2 over the first sixth, holds v2 until one half, falls back by two thirds, and
    /// is v1 after that.
    /// </summary>
    private static double HueChannel(double v1, double v2, double vH)
    {
        var vHue = vH;
        if (vHue < 0) vHue += 1.0;
        if (vHue > 1) vHue -= 1.0;
        if (vHue < 0.16667)
            return v1 + (v2 - v1) * 6.0 * vHue;
        if (vHue < 0.5) 
            return v2;
        if (vHue < 0.66667)
            return v1 + (v2 - v1) * (4.0 - vHue * 6.0);
        return v1;
    }

    /// <summary>
    /// h is in degrees, and s and l are in percent; channels come back as unrounded 0–255 doubles.
    /// Example h=0, s=100, l=50: q=1 and p=0; red reads hue 1/3 → 255, green reads 0 → 0, and blue
    /// wraps -1/3 to 2/3 → 0, giving (255,0,0).
    /// </summary>
    public static (double R, double G, double B) FromHsl(double h, double s, double l)
    {
        if (s <= 0) 
        {
            var gray = Math.Clamp(l, 0, 100) * 2.55;
            return (gray, gray, gray);
        }

        s /= 100.0;
        l /= 100.0;
        
        var hue = h / 360.0;
        var q = l < 0.5 ? l * (1.0 + s) : l + s - (l * s);
        var p = 2.0 * l - q;

        var r = Math.Clamp(255.0 * HueChannel(p, q, hue + (1.0 / 3.0)), 0, 255);
        var g = Math.Clamp(255.0 * HueChannel(p, q, hue), 0, 255);
        var b = Math.Clamp(255.0 * HueChannel(p, q, hue - (1.0 / 3.0)), 0, 255);
        return (r, g, b);
    }

    public static (double R, double G, double B) FromHsl2(double h, double s, double l)
    {
        if (s <= 0) return FromHsl(h, 0, l);
        var bHue = (h + 3600000.0) % 360.0;
        var bRat = bHue / 30.0;
        // Hue is split into twelve 30° segments. The segment's table entry is blended linearly
        // with the next entry by the fraction bRat-bIndex.
        var bIndex = (int)Math.Floor(bRat);
        bIndex = Math.Clamp(bIndex, 0, HueLightnessCorrection.Length - 2);
        // The blended correction is scaled by s in percent. Example h=0, s=100: full weight on
        // entry 0.1 gives bLMax=50-10=40.
        var bLMax = 50.0 - (((1.0 - bRat + bIndex) * HueLightnessCorrection[bIndex] + (bRat - bIndex) * HueLightnessCorrection[bIndex + 1]) * s);
        bLMax = Math.Clamp(bLMax, 1.0, 99.0);
        // Piecewise-linear map from 0..bLMax to 0..50 and from bLMax..100 to 50..100. With
        // bLMax=40, l=40 becomes 50 and l=70 becomes (1+30/60)*50=75.
        var bTrueL = (l < bLMax ? l / bLMax : 1.0 + (l - bLMax) / (100.0 - bLMax)) * 50.0;
        return FromHsl(bHue, s, Math.Clamp(bTrueL, 0, 100));
    }

    /// <summary>
    /// sRGB transfer curve from a 0–255 channel to linear 0..1, e.g. 255→1 and 128→about 0.216.
    /// </summary>
    private static double ToScRgb(double srgb)
    {
        var v = Math.Clamp(srgb, 0, 255) / 255.0;
        return v <= 0.04045 ? v / 12.92 : Math.Pow((v + 0.055) / 1.055, 2.4);
    }

    private static CatColorResource Resource((double R, double G, double B) rgb, string suffix, double alpha = 1.0, bool applyToColor = true, bool applyToBrush = true)
    {
        return new CatColorResource
        {
            Red = (float)ToScRgb(rgb.R),
            Green = (float)ToScRgb(rgb.G),
            Blue = (float)ToScRgb(rgb.B),
            Alpha = (float)alpha,
            Suffix = suffix,
            ApplyToColor = applyToColor,
            ApplyToBrush = applyToBrush
        };
    }

    /// <summary>
    /// Returns eleven resources in a fixed order: suffixes "1" to "8" from the tone steps, then
    /// "Bg0", "Bg1" and "SemiTransparent". GenerateSwatches relies on this order.
    /// </summary>
    public static CatColorResource[] Generate(
        LorvaraThemeArgs args,
        bool isDarkMode,
        ToneProfile tone)
    {
        var hue = args.Hue;
        var sat = Math.Clamp((double)args.Saturation, 0, 100);
        var adj = (double)args.LightAdjust;
        var lightness = new[] { tone.L1, tone.L2, tone.L3, tone.L4, tone.L5, tone.L6, tone.L7, tone.L8 };
        var rgbs = new (double R, double G, double B)[8];
        for (var i = 0; i < rgbs.Length; i++)
        {
            // The first step gets a fifth of the saturation, and LightAdjust is weighted by step.
            // With LightAdjust 10, step 0 gains 3, steps 1–3 gain 10, step 4 gains 4, step 5 gains
            // 1 and steps 6–7 gain nothing.
            var s = i == 0 ? sat * 0.2 : sat;
            var l = lightness[i] * 100.0;
            var corr = i switch { 0 => adj * 0.3, >= 1 and <= 3 => adj, 4 => adj * 0.4, 5 => adj * 0.1, _ => 0 };
            l += corr;
            rgbs[i] = FromHsl2(hue, s, Math.Clamp(l, 0, 100));
        }
        // Bg0 mixes 40% each of steps 4 and 5 with 20% gray. Because saturation is 0, FromHsl2
        // returns that gray as L4*255 without the hue remap.
        var bg0Base = FromHsl2(hue, 0, Math.Clamp(tone.L4 * 100.0, 0, 100));
        var bg0 = (rgbs[3].R * 0.4 + rgbs[4].R * 0.4 + bg0Base.R * 0.2,
                     rgbs[3].G * 0.4 + rgbs[4].G * 0.4 + bg0Base.G * 0.2,
                     rgbs[3].B * 0.4 + rgbs[4].B * 0.4 + bg0Base.B * 0.2);

        var resources = new CatColorResource[11];
        for (var i = 0; i < 8; i++)
            resources[i] = Resource(rgbs[i], (i + 1).ToString(), 1.0, true, true);
        resources[8] = Resource(bg0, "Bg0", 1.0, true, true);
        // Bg1 reuses step 7 and SemiTransparent reuses step 8, each with its tone alpha.
        // SemiTransparent is flagged for brushes only.
        resources[9] = Resource(rgbs[6], "Bg1", tone.ASemiWhite, true, true);
        resources[10] = Resource(rgbs[7], "SemiTransparent", tone.ASemiTransparent, false, true);
        return resources;
    }

    /// <summary>
    /// Returns stops as an offset plus 0–255 RGB. TopbarWide gives four stops at hue ±21 and ±7.
    /// Otherwise there are three stops, and their lightness comes from TopbarLightTriple as given,
    /// without LightAdjust, or else 48/54/48 plus LightAdjust.
    /// </summary>
    public static (double Offset, (double R, double G, double B) Rgb)[] GenerateTopbar(LorvaraThemeArgs args, bool isDarkMode)
    {
        var hue = (double)args.Hue;
        var sat = Math.Clamp((double)args.Saturation, 0, 100);
        var adj = (double)args.LightAdjust;
        var delta = args.TopbarDelta;
        if (args.TopbarWide)
        {
            return
            [
                (0.0, FromHsl2(hue - 21, sat, 53 + adj)),
                (0.33, FromHsl2(hue - 7, sat, 47 + adj)),
                (0.67, FromHsl2(hue + 7, sat, 47 + adj)),
                (1.0, FromHsl2(hue + 21, sat, 53 + adj))
            ];
        }
        // An explicit three-item hue triple wins; otherwise delta d gives {-d,0,d}, or zeros when
        // d is 0. Example: preset hue 130 with {5,-5,5} yields hues 135, 125, 135.
        var hueTriple = args.TopbarHueTriple is { Length: 3 } h
            ? h
            : delta == 0 ? new int[3] : new[] { -delta, 0, delta };
        var lightTriple = args.TopbarLightTriple;
        if (lightTriple is { Length: 3 })
        {
            return
            [
                (0.0, FromHsl2(hue + hueTriple[0], sat, lightTriple[0])),
                (0.5, FromHsl2(hue + hueTriple[1], sat, lightTriple[1])),
                (1.0, FromHsl2(hue + hueTriple[2], sat, lightTriple[2]))
            ];
        }
        return
        [
            (0.0, FromHsl2(hue + hueTriple[0], sat, 48 + adj)),
            (0.5, FromHsl2(hue + hueTriple[1], sat, 54 + adj)),
            (1.0, FromHsl2(hue + hueTriple[2], sat, 48 + adj))
        ];
    }

    /// <summary>
    /// Alpha is forced to 1 here, so Bg1 and SemiTransparent show as opaque swatches.
    /// </summary>
    public static Color[] GenerateSwatches(LorvaraThemeArgs args, bool isDarkMode, ToneProfile tone)
    {
        var resources = Generate(args, isDarkMode, tone);
        var colors = new Color[resources.Length];
        for (var i = 0; i < resources.Length; i++)
        {
            var resource = resources[i];
            colors[i] = Color.FromScRgb(1f, resource.Red, resource.Green, resource.Blue);
        }
        return colors;
    }

    public static System.Windows.Media.LinearGradientBrush CreateTopbarBrush(LorvaraThemeArgs args, bool isDarkMode)
    {
        var brush = new System.Windows.Media.LinearGradientBrush
        {
            StartPoint = new System.Windows.Point(0, 0),
            EndPoint = new System.Windows.Point(1, 0)
        };
        foreach (var (offset, rgb) in GenerateTopbar(args, isDarkMode))
            brush.GradientStops.Add(new System.Windows.Media.GradientStop(Color.FromScRgb(1f, (float)ToScRgb(rgb.R), (float)ToScRgb(rgb.G), (float)ToScRgb(rgb.B)), offset));
        // Freezing makes the brush unmodifiable and usable across threads.
        brush.Freeze();
        return brush;
    }

    public static System.Windows.Media.LinearGradientBrush CreateBackgroundBrush(LorvaraThemeArgs args, bool isDarkMode)
    {
        var hue = args.Hue;
        var sat = Math.Clamp(args.Saturation * 0.8, 0, 100);
        var l = isDarkMode ? 9.0 : 91.0;
        var brush = new System.Windows.Media.LinearGradientBrush
        {
            StartPoint = new System.Windows.Point(0.9, 0),
            EndPoint = new System.Windows.Point(0.1, 1)
        };
        // Offsets beyond 0..1 push the hue-15 and hue+15 ends past the visible line, so the
        // corners show blended colors. Lightness is a fixed 9 or 91 depending on the mode.
        var stops = new[] { (-0.1, -15.0), (0.4, 0.0), (1.1, 15.0) };
        foreach (var (offset, dHue) in stops)
            {
                var rgb = FromHsl2(hue + dHue, sat, l);
                brush.GradientStops.Add(new System.Windows.Media.GradientStop(
                    Color.FromScRgb(1f, (float)ToScRgb(rgb.R), (float)ToScRgb(rgb.G), (float)ToScRgb(rgb.B)),
                    offset));
            }
        brush.Freeze();
        return brush;
    }

    /// <summary>
    /// FromHsl2 reads this table in consecutive pairs, one entry per 30° of hue.
    /// </summary>
    private static readonly double[] HueLightnessCorrection =
        [0.1, -0.06, -0.3, -0.19, -0.15, -0.24, -0.32, -0.09, 0.18, 0.05, -0.12, -0.02, 0.1, -0.06];
}

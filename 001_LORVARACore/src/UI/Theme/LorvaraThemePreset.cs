/*
 * Holds the fixed theme presets and looks them up. The static constructor fills Main with indices
 * 0–4 and Hidden with 5–13 in mixed order, then builds All as Main followed by Hidden, so All has
 * to be assigned last. ByIndex and Match scan All linearly and return null when nothing fits.
 * Indices 12 and 13 are the random presets that SessionThemeHue keys on.
 */
using System;
using System.Collections.Generic;

namespace LORVARA.Core.UI.Theme;

public sealed record LorvaraThemePreset(int Index, string Name, LorvaraThemeArgs Args, bool IsRandom = false);

public static class LorvaraThemePresets
{
    public static readonly IReadOnlyList<LorvaraThemePreset> Main;
    public static readonly IReadOnlyList<LorvaraThemePreset> Hidden;
    public static readonly IReadOnlyList<LorvaraThemePreset> All;

    /// <summary>
    /// No preset uses 14, so ByIndex returns null for it.
    /// </summary>
    public const int CustomIndex = 14;

    public static LorvaraThemePreset? ByIndex(int index)
    {
        foreach (var p in All) if (p.Index == index) return p;
        return null;
    }

    /// <summary>
    /// Only Hue, Saturation, LightAdjust and TopbarDelta are compared, so topbar triples and
    /// TopbarWide are ignored. Random presets are skipped, and the first match in All order wins.
    /// </summary>
    public static LorvaraThemePreset? Match(LorvaraThemeArgs args)
    {
        foreach (var p in All)
        {
            if (p.IsRandom) continue;
            var a = p.Args;
            if (a.Hue == args.Hue && a.Saturation == args.Saturation && a.LightAdjust == args.LightAdjust && a.TopbarDelta == args.TopbarDelta)
                return p;
        }

        return null;
    }

    static LorvaraThemePresets()
    {
        Main =
        [
            new LorvaraThemePreset(0, "龙猫蓝", new LorvaraThemeArgs(197, 100, 0, 0)),
            new LorvaraThemePreset(1, "甜柠青", new LorvaraThemeArgs(180, 50, 0, 0)),
            new LorvaraThemePreset(2, "小草绿", new LorvaraThemeArgs(130, 40, 0, 0, TopbarHueTriple: new[] { 5, -5, 5 })),
            new LorvaraThemePreset(3, "菠萝黄", new LorvaraThemeArgs(75, 50, 0, 0)),
            new LorvaraThemePreset(4, "橡木棕", new LorvaraThemeArgs(35, 30, 0, 0)),
        ];
        Hidden =
        [
            new LorvaraThemePreset(5, "玄素黑", new LorvaraThemeArgs(225, 10, -20, 0, TopbarLightTriple: new[] { 25, 15, 25 })),
            new LorvaraThemePreset(13, "滑稽彩", new LorvaraThemeArgs(290, 50, 0, 0, TopbarHueTriple: new[] { -30, 10, 50 }), IsRandom: true),
            new LorvaraThemePreset(6, "铁杆粉", new LorvaraThemeArgs(345, 70, 15, 0)),
            new LorvaraThemePreset(7, "神秘紫", new LorvaraThemeArgs(285, 50, 0, 0)),
            new LorvaraThemePreset(12, "欧皇彩", new LorvaraThemeArgs(0, 45, 0, 0, TopbarWide: true), IsRandom: true),
            new LorvaraThemePreset(8, "秋仪金", new LorvaraThemeArgs(50, 65, 10, 0)),
            new LorvaraThemePreset(9, "活跃橙", new LorvaraThemeArgs(25, 75, 5, 0)),
            new LorvaraThemePreset(10, "跳票红", new LorvaraThemeArgs(5, 70, -5, 0)),
            new LorvaraThemePreset(11, "极客蓝", new LorvaraThemeArgs(230, 60, -5, 0)),
        ];
        All = Concat(Main, Hidden);
    }

    /// <summary>
    /// Counts all items first, then copies each list in argument order into a single array.
    /// </summary>
    private static IReadOnlyList<LorvaraThemePreset> Concat(params IReadOnlyList<LorvaraThemePreset>[] lists)
    {
        var n = 0;
        foreach (var l in lists) n += l.Count;
        var arr = new LorvaraThemePreset[n];
        var i = 0;
        foreach (var l in lists) foreach (var p in l) arr[i++] = p;
        return arr;
    }
}

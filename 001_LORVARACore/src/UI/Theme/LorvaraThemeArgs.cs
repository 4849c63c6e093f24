namespace LORVARA.Core.UI.Theme;

/// <summary>一次主题重写的参数（HSL 色相/饱和/亮度调整 + 顶部栏重载与宽屏）。</summary>
public readonly record struct LorvaraThemeArgs(
    int Hue,
    int Saturation,
    int LightAdjust,
    int TopbarDelta,
    int[]? TopbarHueTriple = null,
    int[]? TopbarLightTriple = null,
    bool TopbarWide = false);

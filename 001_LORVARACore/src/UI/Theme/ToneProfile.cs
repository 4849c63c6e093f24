namespace LORVARA.Core.UI.Theme;

/// <summary>
/// Lightness of shades 1 to 8 as fractions from 0 to 1, and the Bg1 and SemiTransparent opacities.
/// </summary>
public sealed record ToneProfile(
    double L1, double L2, double L3, double L4, double L5, double L6, double L7, double L8,
    double ASemiWhite, double ASemiTransparent);

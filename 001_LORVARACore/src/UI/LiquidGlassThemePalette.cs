/*
 * Holds one immutable set of WPF colors for a theme, with flags for whether the theme is dark and
 * high contrast.
 */
using System.Windows.Media;

namespace LORVARA.Core.UI;

/// <summary>
/// As a positional record, every value is passed to the constructor in declaration order, two
/// palettes are equal when all flags and colors match, and changing a value needs a with-expression
/// copy.
/// </summary>
public sealed record LiquidGlassThemePalette(
        bool Dark,
        bool HighContrast,
        Color WindowTint,
        Color SidebarTint,
        Color ToolbarTint,
        Color ButtonTint,
        Color CardSurface,
        Color CardBorder,
        Color Accent,
        Color ActionText,
        Color NavCheckedFill,
        Color NavHoverFill,
        Color NavPressFill,
        Color PrimaryButtonFill,
        Color PrimaryButtonHoverFill,
        Color PrimaryButtonText,
        Color FieldSurface,
        Color FieldFocusSurface,
        Color FieldBorder,
        Color Text,
        Color SecondaryText,
        Color SidebarSection,
        Color Brush1,
        Color Brush2,
        Color Brush3,
        Color Brush4,
        Color Brush6,
        Color Brush7,
        Color Brush8,
        Color Gray1,
        Color Gray2,
        Color Gray3);

namespace LORVARA.Core.UI.Theme;

/// <summary>
/// One generated theme colour. Channels are linear scRGB from 0 to 1; Suffix names the resource.
/// </summary>
public sealed class CatColorResource
{
    public float Red { get; init; }
    public float Green { get; init; }
    public float Blue { get; init; }
    public float Alpha { get; init; }
    public string Suffix { get; init; } = "";
    public bool ApplyToColor { get; init; }
    public bool ApplyToBrush { get; init; }
}

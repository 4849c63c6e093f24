namespace LORVARA.Core.UI.Theme.Packages;

public sealed partial class ThemePreviewSession
{
    /// <summary>True once MarkPresented has started the countdown.</summary>
    public bool IsPresented => _started is not null;
}

namespace LORVARA.Core.UI.Theme.Packages;

/// <summary>Owns one 15-second UI presentation budget such that cancellation cannot complete a preview as successful.</summary>
public sealed partial class ThemePreviewSession(TimeProvider? timeProvider = null)
{
    readonly TimeProvider _time = timeProvider ?? TimeProvider.System;
    long? _started;
    public bool? Result { get; private set; }
    public void MarkPresented() { _started ??= _time.GetTimestamp(); }
    public int RemainingSeconds => _started is { } started
        ? Math.Max(0, (int)Math.Ceiling((ThemeApi.PreviewDuration - _time.GetElapsedTime(started)).TotalSeconds))
        : (int)ThemeApi.PreviewDuration.TotalSeconds;
    /// <summary>Keep requires a visible 15-second countdown; leaving, chrome failure or reselection is non-persistent.</summary>
    public bool TryFinish(bool keep)
    {
        if (Result is not null) return false;
        Result = keep && IsPresented && RemainingSeconds > 0; return true;
    }
}

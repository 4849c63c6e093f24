using System;
using System.Collections.Generic;

namespace LORVARA.Core.Minecraft.Saves.Backups;

/// <summary>
/// Supplies the backup root, running-game watchers and the UI callbacks through which the service
/// reports.
/// </summary>
public interface IWorldBackupHost {
    string BackupRoot { get; }
    IReadOnlyList<WorldBackupWatcher> Watchers();
    void NotifyChanged();
    void OpenFolder(string path);
    void Hint(string message, bool isError);
    void Warn(Exception ex, string message);
    string WorldLabel(string worldFolder);
    string FormatSize(long bytes);
}

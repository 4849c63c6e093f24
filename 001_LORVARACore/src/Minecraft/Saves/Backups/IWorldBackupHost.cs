using System;
using System.Collections.Generic;

namespace LORVARA.Core.Minecraft.Saves.Backups;

/// <summary>
/// 世界备份对外部依赖的最小集：界面线程调度、存档名、日志与界面提示都由宿主提供，
/// 服务本身只剩文件系统与压缩。
/// </summary>
public interface IWorldBackupHost
{
    /// <summary>备份根目录。</summary>
    string BackupRoot { get; }

    /// <summary>存档在界面上的叫法。</summary>
    string WorldLabel(string worldFolder);

    /// <summary>备份清单里存档大小的展示格式。</summary>
    string FormatSize(long bytes);

    /// <summary>备份失败时的诊断记录。</summary>
    void Warn(Exception exception, string message);

    /// <summary>把一行提示告诉用户，<paramref name="error"/> 为真表示出错。</summary>
    void Hint(string message, bool error);

    /// <summary>切到界面线程执行。</summary>
    void Dispatch(Action action);

    /// <summary>备份清单变了，界面要刷新。</summary>
    void NotifyChanged();

    /// <summary>打开一个文件夹。</summary>
    void OpenFolder(string path);

    /// <summary>存档监视器集合。</summary>
    IReadOnlyList<WorldBackupWatcher> Watchers();
}
